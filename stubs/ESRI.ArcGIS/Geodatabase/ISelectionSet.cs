// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISelectionSet.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISelectionSet
    {
        int Count { get; }
        IEnumIDs IDs { get; }
        ITable Target { get; }
        void Add(int OID);
        void AddList(int count, ref int OIDList);
        void RemoveList(int count, ref int OIDList);
        void Search(IQueryFilter queryFilter, bool recycling, out ICursor cursor);
        void Refresh();
        ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer);
    }
}
