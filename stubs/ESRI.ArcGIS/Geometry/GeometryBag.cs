// Stand-in for the host's type ESRI.ArcGIS.Geometry.GeometryBag.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A list of geometries of any kind; also its own IEnumGeometry.</summary>
    [ProgId("esriGeometry.GeometryBag")]
    public class GeometryBag : GeometryBase, IGeometryBag, IGeometryCollection, IEnumGeometry
    {
        internal readonly List<IGeometry> Items = new List<IGeometry>();
        private int position;
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryBag; } }
        public override esriGeometryDimension Dimension
        {
            get { return Items.Count == 0 ? esriGeometryDimension.esriGeometryNoDimension : Items.Max(i => i.Dimension); }
        }
        internal override IEnumerable<Point> AllPoints() { return Items.OfType<GeometryBase>().SelectMany(g => g.AllPoints()); }
        public override bool IsEmpty { get { return Items.Count == 0; } }
        public override void SetEmpty() { Items.Clear(); }
        protected override GeometryBase CopyCore()
        {
            var b = new GeometryBag();
            b.Items.AddRange(Items.Select(i => (IGeometry)((ESRI.ArcGIS.esriSystem.IClone)i).Clone()));
            return b;
        }
        protected override void AssignFrom(GeometryBase copy)
        {
            Items.Clear();
            if (copy is GeometryBag b) Items.AddRange(b.Items); else Items.Add(copy);
        }
        public int GeometryCount { get { return Items.Count; } }
        public IGeometry Geometry(int index) { return Items[index]; }
        public IGeometry get_Geometry(int index) { return Items[index]; }
        public void AddGeometry(IGeometry inGeometry, [Optional] ref object before, [Optional] ref object after)
        {
            Items.Insert(PointListGeometry.Position(before, after, Items.Count), inGeometry);
        }
        public void AddGeometryCollection(IGeometryCollection newGeometries)
        {
            for (int i = 0; i < newGeometries.GeometryCount; i++) Items.Add(newGeometries.Geometry(i));
        }
        /// <summary>
        /// Only the one geometry passed is inserted and count is ignored, while ArcObjects reads
        /// count geometries from the array that starts at newGeometries.
        /// </summary>
        public void InsertGeometries(int index, int count, ref IGeometry newGeometries) { Items.Insert(index, newGeometries); }
        public void RemoveGeometries(int index, int count) { Items.RemoveRange(index, count); }
        public void GeometriesChanged() { }
        public int Count { get { return Items.Count; } }
        public IGeometry Next() { return position < Items.Count ? Items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
