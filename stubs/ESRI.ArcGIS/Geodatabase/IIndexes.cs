// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IIndexes.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IIndexes
    {
        int IndexCount { get; }
        /// <summary>
        /// ArcObjects exposes this to C# only as get_Index.
        /// </summary>
        IIndex Index(int index);
        bool FindIndex(string name, out int index);
        IEnumIndex FindIndexesByFieldName(string fieldName);
    }
}
