// Stand-in for the host's GxLayer reading its layer file. A layer file X.lyr here is a blank placeholder beside the
// feature class X (a shapefile): its layer is a layer of that class with a simple renderer (a layer file's layer
// holds a renderer; nothing is drawn).
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Catalog
{
    public partial class GxLayer
    {
        private ILayer layer;

        /// <summary>The layer a caller set, else that of the layer file at Path (null without a path).</summary>
        public ILayer Layer
        {
            get { return layer ?? (layer = Open((Path ?? "").Replace('\\', '/'))); }
            set { layer = value; }
        }

        private static ILayer Open(string path)
        {
            if (path.Length == 0) return null;
            string name = System.IO.Path.GetFileNameWithoutExtension(path);
            var ws = (IFeatureWorkspace)new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(System.IO.Path.GetDirectoryName(path), 0);
            return new FeatureLayer { FeatureClass = ws.OpenFeatureClass(name), Name = name, Renderer = new SimpleRenderer() };
        }
    }
}
