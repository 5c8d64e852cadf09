// Stand-in for the host's ESRI.ArcGIS.Carto.RasterLayer: keeps its raster, file path and name (no drawing).
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    [ProgId("esriCarto.RasterLayer"), Guid("D02371C9-35F7-11D2-B1F2-00C04F8EDEFF")]
    public class RasterLayer : DatasetLayer, IRasterLayer, IIdentify, IGeoDataset
    {
        // IDataset (as the host's raster layer is one): that of its raster's dataset.
        protected override IDataset Dataset { get { return (IDataset)((IRaster2)Raster).RasterDataset; } }
        // IGeoDataset (as the host's raster layer is one): that of its raster.
        ESRI.ArcGIS.Geometry.ISpatialReference IGeoDataset.SpatialReference { get { return ((IGeoDataset)Raster).SpatialReference; } }
        ESRI.ArcGIS.Geometry.IEnvelope IGeoDataset.Extent { get { return ((IGeoDataset)Raster).Extent; } }
        public virtual string Name { get; set; }
        public virtual bool Valid { get { return Raster != null || (FilePath != null && File.Exists(FilePath)); } }
        public virtual bool Visible { get; set; } = true;
        public virtual IRaster Raster { get; private set; }
        public virtual string FilePath { get; private set; }
        public virtual object Renderer { get; set; }

        public virtual void CreateFromRaster(IRaster raster) { Raster = raster; }

        /// <summary>The cell under a point: one identify object whose MapTip is the cell's value; Nothing off the raster or on no data.</summary>
        public virtual ESRI.ArcGIS.esriSystem.IArray Identify(ESRI.ArcGIS.Geometry.IGeometry geom)
        {
            var p = geom as ESRI.ArcGIS.Geometry.IPoint;
            var r = Raster as IRaster2;
            if (p == null || r == null) return null;
            object v = r.GetPixelValue(0, r.ToPixelColumn(p.X), r.ToPixelRow(p.Y));
            if (v == null) return null;
            var a = new ESRI.ArcGIS.esriSystem.Array();
            a.Add(new RasterIdentifyObj(System.Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture), p));
            return a;
        }

        public virtual void CreateFromDataset(IRasterDataset rasterDataset)
        {
            Raster = rasterDataset == null ? null : rasterDataset.CreateDefaultRaster();
            var ds = rasterDataset as IDataset;
            if (ds != null && Name == null) Name = ds.Name;
        }

        /// <summary>Opens the raster file (an ESRI ASCII grid here) through the raster workspace of its folder; the name is the dataset's (the file's without its extension).</summary>
        public virtual void CreateFromFilePath(string filePath)
        {
            FilePath = Path.GetFullPath(filePath);
            if (Name == null) Name = Path.GetFileNameWithoutExtension(filePath);
            Type factoryType = typeof(RasterLayer).Assembly.GetType("ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory");
            var factory = factoryType == null ? null : Activator.CreateInstance(factoryType) as IWorkspaceFactory;
            var ws = factory == null ? null : factory.OpenFromFile(Path.GetDirectoryName(FilePath), 0) as IRasterWorkspace;
            if (ws != null) CreateFromDataset(ws.OpenRasterDataset(Path.GetFileName(FilePath)));
        }
    }
}
