// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.FeatureClass.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A feature class of a folder workspace: a shapefile (.shp, .shx, .dbf, .prj) read and written through
    /// NetTopologySuite.IO.Esri. Its fields are the object ID, the shape and the dBASE fields.</summary>
    public class FeatureClass : Table, IFeatureClass, IGeoDataset, IFeatureClassManage
    {
        internal int ShapeIndex = -1;
        internal esriGeometryType GeomType = esriGeometryType.esriGeometryPolygon;
        internal bool HasZ;
        internal ISpatialReference SR;
        internal esriFeatureType FType = esriFeatureType.esriFTSimple;

        internal FeatureClass(Workspace ws, string folder, string name) : base(ws, folder, name) { }
        internal override string Extension { get { return ".shp"; } }
        internal override string OidName { get { return Ws.IsGdb ? "OBJECTID" : "FID"; } }

        internal override void SetFields(Fields list)
        {
            base.SetFields(list);
            ShapeIndex = Enumerable.Range(0, list.FieldCount).FirstOrDefault(i => list.Field(i).Type == esriFieldType.esriFieldTypeGeometry);
            if (list.FieldCount == 0 || list.Field(ShapeIndex).Type != esriFieldType.esriFieldTypeGeometry)
            {
                list.List.Insert(OidIndex + 1, new Field { Name = "Shape", Type = esriFieldType.esriFieldTypeGeometry, GeometryDef = new GeometryDef { GeometryType = GeomType, SpatialReference = SR } });
                base.SetFields(list);
                ShapeIndex = OidIndex + 1;
            }
            var def = list.Field(ShapeIndex).GeometryDef;
            if (def != null) { GeomType = def.GeometryType; HasZ = def.HasZ; SR = def.SpatialReference ?? SR; }
            // A geodatabase's line and polygon classes carry Shape_Length (polygons also Shape_Area), kept from the shape.
            LengthIndex = AreaIndex = -1;
            if (!Ws.IsGdb || (GeomType != esriGeometryType.esriGeometryPolyline && GeomType != esriGeometryType.esriGeometryPolygon)) return;
            LengthIndex = ShapeMeasure(list, "Shape_Length");
            if (GeomType == esriGeometryType.esriGeometryPolygon) AreaIndex = ShapeMeasure(list, "Shape_Area");
        }
        internal int LengthIndex = -1, AreaIndex = -1;
        private int ShapeMeasure(Fields list, string name)
        {
            int i = list.FindField(name);
            if (i < 0) { list.AddField(new Field { Name = name, Type = esriFieldType.esriFieldTypeDouble, Editable = false }); i = list.FieldCount - 1; }
            return i;
        }
        /// <summary>Shape_Length and Shape_Area are not written to the file: they are taken from the shape on reading and storing.</summary>
        internal override bool Computed(int index) { return index == LengthIndex || index == AreaIndex; }
        private void Measure(object[] v)
        {
            var g = v[ShapeIndex] as IGeometry;
            if (LengthIndex >= 0) v[LengthIndex] = g is ICurve c && !g.IsEmpty ? c.Length : 0.0;
            if (AreaIndex >= 0) v[AreaIndex] = g is IArea a && !g.IsEmpty ? a.Area : 0.0;
        }

        private NetTopologySuite.IO.Esri.ShapeType NtsShapeType
        {
            get
            {
                switch (GeomType)
                {
                    case esriGeometryType.esriGeometryPoint: return HasZ ? NetTopologySuite.IO.Esri.ShapeType.PointZM : NetTopologySuite.IO.Esri.ShapeType.Point;
                    case esriGeometryType.esriGeometryMultipoint: return HasZ ? NetTopologySuite.IO.Esri.ShapeType.MultiPointZM : NetTopologySuite.IO.Esri.ShapeType.MultiPoint;
                    case esriGeometryType.esriGeometryPolyline: return HasZ ? NetTopologySuite.IO.Esri.ShapeType.PolyLineZM : NetTopologySuite.IO.Esri.ShapeType.PolyLine;
                }
                return HasZ ? NetTopologySuite.IO.Esri.ShapeType.PolygonZM : NetTopologySuite.IO.Esri.ShapeType.Polygon;
            }
        }
        private static esriGeometryType FromShapeType(NetTopologySuite.IO.Esri.ShapeType t)
        {
            if (t.IsPoint()) return esriGeometryType.esriGeometryPoint;
            if (t.IsMultiPoint()) return esriGeometryType.esriGeometryMultipoint;
            if (t.IsPolyLine()) return esriGeometryType.esriGeometryPolyline;
            return esriGeometryType.esriGeometryPolygon;
        }
        private string PrjPath { get { return System.IO.Path.Combine(Folder, DatasetName + ".prj"); } }

        internal override void Load()
        {
            if (!File.Exists(FilePath)) throw new COMException("The feature class " + DatasetName + " does not exist in " + Folder + ".", unchecked((int)0x80040351));
            Records.Clear();
            using (var r = Shapefile.OpenRead(FilePath))
            {
                GeomType = FromShapeType(r.ShapeType);
                HasZ = r.ShapeType.HasZ();
                SR = File.Exists(PrjPath) ? SpatialReferenceEnvironment.FromText(File.ReadAllText(PrjPath)) : new UnknownCoordinateSystem();
                var list = new Fields();
                list.AddField(new Field { Name = OidName, Type = esriFieldType.esriFieldTypeOID, IsNullable = false, Editable = false, Required = true });
                list.AddField(new Field { Name = "Shape", Type = esriFieldType.esriFieldTypeGeometry, Required = true, GeometryDef = new GeometryDef { GeometryType = GeomType, HasZ = HasZ, SpatialReference = SR } });
                foreach (var f in r.Fields) list.AddField(FromDbf(f));
                SetFields(list);
                int oid = OidBase;
                while (r.Read(out bool deleted))
                {
                    var v = NewValues();
                    v[OidIndex] = oid++;
                    if (deleted) continue;
                    if (r.Geometry != null && !r.Geometry.IsEmpty)
                    {
                        var g = Nts.FromNts(r.Geometry, GeomType);
                        g.SpatialReference = SR; g.ZAware = HasZ;
                        v[ShapeIndex] = g;
                    }
                    for (int i = 0; i < r.Fields.Count; i++) v[i + 2] = FromDbfValue(list.Field(i + 2), r.Fields[i].Value);
                    Measure(v);
                    Records.Add(v);
                }
                nextOid = oid;
            }
            stamp = Stamp();
        }
        internal override void Save()
        {
            Directory.CreateDirectory(Folder);
            var map = DbfMap(out var dbfFields);
            var options = new ShapefileWriterOptions(NtsShapeType, dbfFields);
            string wkt = SR is SpatialReferenceBase b ? b.Wkt : null;
            if (!string.IsNullOrEmpty(wkt)) options.Projection = wkt;
            using (var w = Shapefile.OpenWrite(FilePath, options))
            {
                foreach (var v in Records)
                {
                    w.Geometry = ToShape(v[ShapeIndex] as IGeometry);
                    SetDbfValues(w.Fields, map, v);
                    w.Write();
                }
            }
            if (string.IsNullOrEmpty(wkt) && File.Exists(PrjPath)) File.Delete(PrjPath);
            stamp = Stamp();
        }
        private NetTopologySuite.Geometries.Geometry ToShape(IGeometry g)
        {
            if (g != null && !g.IsEmpty)
            {
                var n = Nts.ToNts(g);
                if (GeomType == esriGeometryType.esriGeometryPolyline && n is NetTopologySuite.Geometries.LineString ls) return Nts.Factory.CreateMultiLineString(new[] { ls });
                if (GeomType == esriGeometryType.esriGeometryPolygon && n is NetTopologySuite.Geometries.Polygon pg) return Nts.Factory.CreateMultiPolygon(new[] { pg });
                return n;
            }
            switch (GeomType)
            {
                case esriGeometryType.esriGeometryPoint: return Nts.Factory.CreatePoint();
                case esriGeometryType.esriGeometryMultipoint: return Nts.Factory.CreateMultiPoint();
                case esriGeometryType.esriGeometryPolyline: return Nts.Factory.CreateMultiLineString();
            }
            return Nts.Factory.CreateMultiPolygon();
        }
        /// <summary>A shape must be of the class's geometry type before it is stored.</summary>
        internal override void CheckRecord(object[] values)
        {
            Measure(values);
            var g = values[ShapeIndex] as IGeometry;
            if (g == null || g.IsEmpty) return;
            var t = g.GeometryType;
            if (t == esriGeometryType.esriGeometryEnvelope && GeomType == esriGeometryType.esriGeometryPolygon)
            {
                var pg = new Polygon(); object m = System.Reflection.Missing.Value, n = m;
                pg.AddGeometry(g, ref m, ref n); pg.SpatialReference = g.SpatialReference; values[ShapeIndex] = pg; return;
            }
            if (t == esriGeometryType.esriGeometryPoint && GeomType == esriGeometryType.esriGeometryMultipoint)
            {
                var mp = new Multipoint(); object m = System.Reflection.Missing.Value, n = m;
                mp.AddPoint((IPoint)g, ref m, ref n); values[ShapeIndex] = mp; return;
            }
            if (t != GeomType)
                throw new COMException("The geometry (" + t + ") does not fit the feature class " + DatasetName + " (" + GeomType + ").", unchecked((int)0x80040907));
        }
        internal override Row MakeRow(object[] values) { return new Feature(this, values); }

        /// <summary>Whether a record's shape stands in the filter's spatial relation to the filter's geometry.</summary>
        internal bool Relates(object[] v, ISpatialFilter f)
        {
            var g = v[ShapeIndex] as IGeometry;
            if (g == null || g.IsEmpty) return false;
            var q = f.Geometry;
            switch (f.SpatialRel)
            {
                case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects:
                case esriSpatialRelEnum.esriSpatialRelIndexIntersects:
                    var a = g.Envelope; var b = q.Envelope;
                    return !(a.XMin > b.XMax || a.XMax < b.XMin || a.YMin > b.YMax || a.YMax < b.YMin);
            }
            var ng = Nts.ToNts(g); var nq = Nts.ToNts(q);
            switch (f.SpatialRel)
            {
                case esriSpatialRelEnum.esriSpatialRelTouches: return nq.Touches(ng);
                case esriSpatialRelEnum.esriSpatialRelOverlaps: return nq.Overlaps(ng);
                case esriSpatialRelEnum.esriSpatialRelCrosses: return nq.Crosses(ng);
                case esriSpatialRelEnum.esriSpatialRelWithin: return nq.CoveredBy(ng);
                case esriSpatialRelEnum.esriSpatialRelContains: return nq.Covers(ng);
                case esriSpatialRelEnum.esriSpatialRelRelation: return ((IRelationalOperator)q).Relation(g, f.SpatialRelDescription);
            }
            return nq.Intersects(ng);
        }

        // IFeatureClass.
        public esriGeometryType ShapeType { get { Refresh(); return GeomType; } }
        public esriFeatureType FeatureType { get { return FType; } }
        public string ShapeFieldName { get { return FieldList.Field(ShapeIndex).Name; } }
        public IField AreaField { get { Refresh(); return AreaIndex < 0 ? null : FieldList.Field(AreaIndex); } }
        public IField LengthField { get { Refresh(); return LengthIndex < 0 ? null : FieldList.Field(LengthIndex); } }
        public IFeatureDataset FeatureDataset { get { return Dataset; } }
        /// <summary>
        /// This is always -1 here. In ArcGIS only a class not registered with a geodatabase, such
        /// as a shapefile, has -1, and a geodatabase feature class has its own positive ID.
        /// </summary>
        public int FeatureClassID { get { return -1; } }
        public override UID CLSID { get { return new UID { Value = "esriGeoDatabase.Feature" }; } }
        /// <summary>A new feature: its shape an empty geometry of the class's type in the class's spatial reference.</summary>
        public IFeature CreateFeature()
        {
            var f = (Feature)CreateRow();
            IGeometry g = GeomType == esriGeometryType.esriGeometryPoint ? new Point() : GeomType == esriGeometryType.esriGeometryMultipoint ? new Multipoint()
                : GeomType == esriGeometryType.esriGeometryPolyline ? (IGeometry)new Polyline() : new Polygon();
            g.SpatialReference = SR;
            f.Values[ShapeIndex] = g;
            return f;
        }
        public IFeature GetFeature(int ID) { return (IFeature)GetRow(ID); }
        /// <summary>
        /// GetFeatures, Search and Update ignore the recycling flag, so each feature comes back as
        /// its own object. An ArcGIS recycling cursor reuses one feature object on every call, so
        /// code that keeps earlier features from such a cursor can behave differently there.
        /// </summary>
        public IFeatureCursor GetFeatures(object fids, bool recycling) { return new Cursor(this, ByIds(fids), false); }
        public IFeatureBuffer CreateFeatureBuffer() { return (IFeatureBuffer)CreateRowBuffer(); }
        IFeatureCursor IFeatureClass.Search(IQueryFilter filter, bool recycling) { return new Cursor(this, Find(filter), false); }
        IFeatureCursor IFeatureClass.Update(IQueryFilter filter, bool recycling) { return new Cursor(this, Find(filter), true); }
        /// <summary>
        /// The useBuffering flag is ignored here. In ArcGIS it lets an insert cursor keep rows in a
        /// buffer until Flush.
        /// </summary>
        IFeatureCursor IFeatureClass.Insert(bool useBuffering) { Refresh(); return new Cursor(this, null, true); }
        public int FeatureCount(IQueryFilter queryFilter) { return RowCount(queryFilter); }
        /// <summary>
        /// This does nothing in this stub, because Extent below is worked out from the records on
        /// each read. In ArcGIS the extent is stored with the class, can be out of date, and
        /// UpdateExtent recomputes it.
        /// </summary>
        public void UpdateExtent() { }

        // IGeoDataset, IDataset.
        public ISpatialReference SpatialReference { get { Refresh(); return SR; } }
        public IEnvelope Extent
        {
            get
            {
                Refresh();
                var e = new Envelope { SpatialReference = SR };
                foreach (var v in Records) if (v[ShapeIndex] is IGeometry g && !g.IsEmpty) e.Union(g.Envelope);
                return e;
            }
        }
        public override esriDatasetType Type { get { return esriDatasetType.esriDTFeatureClass; } }
        public override string Category { get { return Ws.IsGdb ? "Feature Class" : "Shapefile Feature Class"; } }
        public override IName FullName
        {
            get { return new FeatureClassName { Name = DatasetName, WorkspaceName = (IWorkspaceName)Ws.FullName, ShapeType = GeomType, ShapeFieldName = ShapeFieldName }; }
        }
    }
}
