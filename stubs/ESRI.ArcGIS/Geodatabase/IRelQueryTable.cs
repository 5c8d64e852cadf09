// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRelQueryTable.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRelQueryTable
    {
        ITable SourceTable { get; }
        ITable DestinationTable { get; }
    }
}
