// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FieldClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldClass : Field { }
}
