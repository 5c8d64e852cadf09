// Stand-in for the host's type ESRI.ArcGIS.Carto.IAnnotateLayerPropertiesCollection.
using System;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>
    /// The host interface also has Add, Clear, Remove and Sort, which are not declared here.
    /// </summary>
    public interface IAnnotateLayerPropertiesCollection
    {
        int Count { get; }
        void QueryItem(int index, out IAnnotateLayerProperties properties, out object placedElements, out object unplacedElements);
        void QueryItem(int index, out IAnnotateLayerProperties properties);
    }
}
