// Stand-in for the host's type ESRI.ArcGIS.Geometry.IESRISpatialReferenceGEN.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IESRISpatialReferenceGEN
    {
        int ESRISpatialReferenceSize { get; }
        void ExportToESRISpatialReference(out string str, out int cBytes);
        void ImportFromESRISpatialReference(string str, out int cBytesRead);
    }
}
