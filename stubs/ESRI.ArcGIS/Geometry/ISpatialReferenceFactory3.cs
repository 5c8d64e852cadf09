// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReferenceFactory3.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReferenceFactory3 : ISpatialReferenceFactory2
    {
        void ExportESRISpatialReferenceInfoToPRJFile(string prjFile, ISpatialReferenceInfo spatialReferenceInfo);
    }
}
