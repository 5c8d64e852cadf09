// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ITable.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ITable : IClass
    {
        IRow CreateRow();
        IRow GetRow(int OID);
        ICursor GetRows(object oids, bool recycling);
        IRowBuffer CreateRowBuffer();
        ICursor Search(IQueryFilter queryFilter, bool recycling);
        ICursor Update(IQueryFilter queryFilter, bool recycling);
        ICursor Insert(bool useBuffering);
        int RowCount(IQueryFilter queryFilter);
        void DeleteSearchedRows(IQueryFilter queryFilter);
        void UpdateSearchedRows(IQueryFilter queryFilter, IRowBuffer buffer);
        ISelectionSet Select(IQueryFilter queryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer);
    }
}
