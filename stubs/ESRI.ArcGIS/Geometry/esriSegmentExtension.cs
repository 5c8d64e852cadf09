// Stand-in for the host's type ESRI.ArcGIS.Geometry.esriSegmentExtension.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriSegmentExtension
    {
        esriNoExtension = 0, esriExtendTangentAtFrom = 1, esriExtendEmbeddedAtFrom = 2, esriExtendAtFrom = 3,
        esriExtendTangentAtTo = 4, esriExtendEmbeddedAtTo = 8, esriExtendAtTo = 12, esriExtendTangents = 5,
        esriExtendEmbedded = 10
    }
}
