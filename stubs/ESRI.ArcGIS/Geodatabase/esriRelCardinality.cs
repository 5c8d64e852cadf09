// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriRelCardinality.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriRelCardinality
    {
        esriRelCardinalityOneToOne = 1, esriRelCardinalityOneToMany = 2, esriRelCardinalityManyToMany = 3
    }
}
