// Stand-in for the host's type ESRI.ArcGIS.Carto.IStandaloneTableCollection.
using System;

namespace ESRI.ArcGIS.Carto
{
    public interface IStandaloneTableCollection
    {
        int StandaloneTableCount { get; }
        IStandaloneTable StandaloneTable(int index);
        void AddStandaloneTable(IStandaloneTable table);
        void RemoveStandaloneTable(IStandaloneTable table);
    }
}
