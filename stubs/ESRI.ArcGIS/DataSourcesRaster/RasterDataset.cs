// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.RasterDataset.
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    /// <summary>A raster dataset: one ESRI ASCII grid file (.asc, one band) and its .prj beside it.</summary>
    [ProgId("esriDataSourcesRaster.RasterDataset")]
    public class RasterDataset : IRasterDataset, IDataset, IGeoDataset, IRasterBandCollection, ISaveAs
    {
        internal readonly Workspace Ws;
        internal readonly string FilePath;
        internal AsciiGrid Grid;
        internal ISpatialReference SR;
        internal RasterDataset(Workspace ws, string path)
        {
            Ws = ws; FilePath = path;
            Grid = AsciiGrid.Load(path);
            var prj = System.IO.Path.ChangeExtension(path, ".prj");
            SR = File.Exists(prj) ? SpatialReferenceEnvironment.FromText(File.ReadAllText(prj)) : new UnknownCoordinateSystem();
        }
        internal static void WritePrj(string path, ISpatialReference sr)
        {
            var prj = System.IO.Path.ChangeExtension(path, ".prj");
            string wkt = sr is SpatialReferenceBase b ? b.Wkt : null;
            if (!string.IsNullOrEmpty(wkt)) File.WriteAllText(prj, wkt);
        }
        internal void Save() { Grid.Save(FilePath); }
        public IRaster CreateDefaultRaster() { return new Raster(this); }
        public string CompleteName { get { return FilePath; } }
        public string Format { get { return "AAIGrid"; } }
        public bool CanCopy() { return true; }
        public string Name { get { return System.IO.Path.GetFileNameWithoutExtension(FilePath); } }
        private string browse;
        public string BrowseName { get { return browse ?? Name; } set { browse = value; } }
        public esriDatasetType Type { get { return esriDatasetType.esriDTRasterDataset; } }
        public string Category { get { return "Raster Dataset"; } }
        public IWorkspace Workspace { get { return Ws; } }
        public IName FullName { get { return new DatasetName { Name = Name, Type = esriDatasetType.esriDTRasterDataset, WorkspaceName = (IWorkspaceName)Ws.FullName }; } }
        public IEnumDataset Subsets { get { return new EnumDataset(new System.Collections.Generic.List<IDataset>()); } }
        public IPropertySet PropertySet { get { return new PropertySet(); } }
        public bool CanDelete() { return true; }
        public bool CanRename() { return true; }
        public void Delete()
        {
            foreach (var ext in new[] { ".asc", ".prj" }) { var f = System.IO.Path.ChangeExtension(FilePath, ext); if (File.Exists(f)) File.Delete(f); }
        }
        public void Rename(string name)
        {
            foreach (var ext in new[] { ".asc", ".prj" })
            {
                var f = System.IO.Path.ChangeExtension(FilePath, ext);
                if (File.Exists(f)) File.Move(f, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(FilePath), name + ext));
            }
        }
        public IDataset Copy(string copyName, IWorkspace copyWorkspace) { return SaveAs(copyName, copyWorkspace, "AAIGrid"); }
        public IDataset SaveAs(string name, IWorkspace workspace, string format)
        {
            var ws = (Workspace)workspace;
            // The format argument is ignored and the output is always an ASCII grid ending in
            // .asc, unlike ArcObjects, which writes the format named, such as TIFF.
            var path = System.IO.Path.IsPathRooted(name) ? name : System.IO.Path.Combine(ws.Root, ESRI.ArcGIS.Geodatabase.Workspace.Clean(name) + ".asc");
            if (!path.EndsWith(".asc", StringComparison.OrdinalIgnoreCase)) path += ".asc";
            Grid.Save(path);
            WritePrj(path, SR);
            return new RasterDataset(ws, path);
        }
        public bool CanSaveAs(string format) { return true; }
        public ISpatialReference SpatialReference { get { return SR; } }
        public IEnvelope Extent
        {
            get { var e = new Envelope { SpatialReference = SR }; e.PutCoords(Grid.XLL, Grid.YLL, Grid.XLL + Grid.Columns * Grid.CellSize, Grid.YLL + Grid.Rows * Grid.CellSize); return e; }
        }
        public int Count { get { return 1; } }
        public IRasterBand Item(int index) { return new RasterBand(this); }
        public IRasterBand get_Item(int index) { return Item(index); }
        public override string ToString() { return FilePath; }
    }
}
