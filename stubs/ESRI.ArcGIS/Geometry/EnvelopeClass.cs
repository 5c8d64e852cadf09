// Stand-in for the host's type ESRI.ArcGIS.Geometry.EnvelopeClass.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public class EnvelopeClass : Envelope { }
}
