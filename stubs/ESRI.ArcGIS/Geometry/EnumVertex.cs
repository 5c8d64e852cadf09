// Stand-in for the host's type ESRI.ArcGIS.Geometry.EnumVertex: walks the vertices of a point collection, part by part.
namespace ESRI.ArcGIS.Geometry
{
    public class EnumVertex : IEnumVertex
    {
        private readonly IPointCollection points;
        private int next;
        public EnumVertex(IPointCollection points) { this.points = points; }
        public void Reset() { next = 0; }
        /// <summary>Copies the next vertex into outVertex (emptied past the last one) with its part and vertex index in the part.</summary>
        public void QueryNext(IPoint outVertex, out int partIndex, out int vertexIndex)
        {
            partIndex = -1; vertexIndex = -1;
            if (next >= points.PointCount) { outVertex.SetEmpty(); return; }
            int i = next++;
            partIndex = 0; vertexIndex = i;
            var parts = points as IGeometryCollection;
            if (parts != null)
                for (int k = 0; k < parts.GeometryCount; k++)
                {
                    int n = ((IPointCollection)parts.get_Geometry(k)).PointCount;
                    if (vertexIndex < n) { partIndex = k; break; }
                    vertexIndex -= n;
                }
            points.QueryPoint(i, outVertex);
        }
    }
}
