// The start program's "add data": a shapefile becomes a feature layer (through the stand-in's shapefile workspace
// factory), an ESRI ASCII grid (.asc) a raster layer; the layer goes to the top of the focus map. A dBASE table (.dbf)
// becomes a standalone table of the focus map. A shapefile in a .gdb or .mdb folder (or in a feature dataset's folder
// in one) opens through that geodatabase's workspace factory. Once a layer is added, the map's view shows the extent
// of all its layers, as the host's does (a pixel of the map area is then a point of the map).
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
                    var folder = Path.GetDirectoryName(full);
                    var gdb = IsGdb(folder) ? folder : IsGdb(Path.GetDirectoryName(folder)) ? Path.GetDirectoryName(folder) : null;
                    IWorkspaceFactory factory = gdb == null ? new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory()
                        : gdb.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) ? (IWorkspaceFactory)new ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory()
                        : new ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory();
                    var ws = (IFeatureWorkspace)factory.OpenFromFile(gdb ?? folder, 0);
                    var name = Path.GetFileNameWithoutExtension(full);
                    layer = new FeatureLayer { FeatureClass = ws.OpenFeatureClass(name), Name = name };
                    break;
                case ".asc":
                    var raster = new RasterLayer();
                    raster.CreateFromFilePath(full);
                    layer = raster;
                    break;
                case ".dbf":
                    var tables = (IFeatureWorkspace)new ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(Path.GetDirectoryName(full), 0);
                    var table = new StandaloneTable { Table = tables.OpenTable(Path.GetFileNameWithoutExtension(full)) };
                    ((IStandaloneTableCollection)doc.FocusMap).AddStandaloneTable(table);
                    doc.UpdateContents();
                    return null;
                default:
                    throw new NotSupportedException("Only shapefiles (.shp), dBASE tables (.dbf) and ESRI ASCII grids (.asc) are read here: " + full);
            }
            doc.FocusMap.AddLayer(layer);
            doc.UpdateContents();
            ShowAll(doc);
            return layer;
        }

        private static bool IsGdb(string folder)
        {
            return folder != null && (folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) || folder.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The map's view shows the extent of all its layers.</summary>
        private static void ShowAll(IMxDocument doc)
        {
            ESRI.ArcGIS.Geometry.IEnvelope all = null;
            for (int i = 0; i < doc.FocusMap.LayerCount; i++)
            {
                var extent = (doc.FocusMap.Layer(i) as IGeoDataset)?.Extent;
                if (extent == null || extent.IsEmpty) continue;
                if (all == null) { all = new ESRI.ArcGIS.Geometry.Envelope(); all.PutCoords(extent.XMin, extent.YMin, extent.XMax, extent.YMax); all.SpatialReference = extent.SpatialReference; }
                else all.Union(extent);
            }
            if (all == null) return;
            foreach (var view in new[] { (IActiveView)doc.FocusMap, doc.ActiveView })
            {
                view.Extent = all;
                view.ScreenDisplay.DisplayTransformation.VisibleBounds = all;
            }
        }
    }
}
