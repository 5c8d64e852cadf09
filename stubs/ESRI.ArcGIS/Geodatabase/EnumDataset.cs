// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.EnumDataset.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A list of datasets read one by one.</summary>
    public class EnumDataset : IEnumDataset
    {
        private readonly List<IDataset> items; private int position;
        public EnumDataset(List<IDataset> items) { this.items = items; }
        public IDataset Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }
}
