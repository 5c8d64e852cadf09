// The start program's "add data": a shapefile becomes a feature layer (through the stand-in's shapefile workspace
// factory), an ESRI ASCII grid (.asc) a raster layer; the layer goes to the top of the focus map. A dBASE table (.dbf)
// becomes a standalone table of the focus map.
using System;
using System.IO;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace Host
{
    public static class LayerLoader
    {
        /// <summary>Adds the file to the focus map; gives its layer (null for a table).</summary>
        public static ILayer Add(IApplication app, string path)
        {
            var full = Path.GetFullPath(path);
            if (!File.Exists(full)) throw new FileNotFoundException("No such file", full);
            ILayer layer;
            var doc = (IMxDocument)app.Document;
            switch (Path.GetExtension(full).ToLowerInvariant())
            {
                case ".shp":
                    var factoryType = typeof(FeatureLayer).Assembly.GetType("ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory");
                    if (factoryType == null) throw new NotSupportedException("The stand-in has no shapefile workspace factory yet.");
                    var factory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
                    var ws = (IFeatureWorkspace)factory.OpenFromFile(Path.GetDirectoryName(full), 0);
                    var name = Path.GetFileNameWithoutExtension(full);
                    layer = new FeatureLayer { FeatureClass = ws.OpenFeatureClass(name), Name = name };
                    break;
                case ".asc":
                    var raster = new RasterLayer();
                    raster.CreateFromFilePath(full);
                    layer = raster;
                    break;
                case ".dbf":
                    var folder = (IFeatureWorkspace)new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(Path.GetDirectoryName(full), 0);
                    var table = new StandaloneTable { Table = folder.OpenTable(Path.GetFileNameWithoutExtension(full)) };
                    ((IStandaloneTableCollection)doc.FocusMap).AddStandaloneTable(table);
                    doc.UpdateContents();
                    return null;
                default:
                    throw new NotSupportedException("Only shapefiles (.shp), dBASE tables (.dbf) and ESRI ASCII grids (.asc) are read here: " + full);
            }
            doc.FocusMap.AddLayer(layer);
            doc.UpdateContents();
            return layer;
        }
    }
}
