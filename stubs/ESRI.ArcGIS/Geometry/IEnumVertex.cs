// Stand-in for the host's type ESRI.ArcGIS.Geometry.IEnumVertex.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IEnumVertex
    {
        void QueryNext(IPoint outVertex, out int partIndex, out int vertexIndex);
        void Reset();
    }
}
