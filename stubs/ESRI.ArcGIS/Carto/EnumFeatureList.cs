// Stand-in helper (no host type of its own): the features IMap.FeatureSelection hands out, in order.
using System.Collections.Generic;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    public class EnumFeatureList : IEnumFeature
    {
        private readonly IList<IFeature> _features;
        private int _pos;
        public EnumFeatureList(IList<IFeature> features) { _features = features; }
        public IFeature Next() { return _pos < _features.Count ? _features[_pos++] : null; }
        public void Reset() { _pos = 0; }
    }
}
