// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriFeatureType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriFeatureType
    {
        esriFTSimple = 1, esriFTSimpleJunction = 7, esriFTSimpleEdge = 8, esriFTComplexJunction = 9, esriFTComplexEdge = 10,
        esriFTAnnotation = 11, esriFTCoverageAnnotation = 12, esriFTDimension = 13, esriFTRasterCatalogItem = 14
    }
}
