// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.ReplicaDescription.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>The tables of an extraction (from the names given to Init2, a feature dataset's its classes), each with its excluded flag and rows type, and the target XML file.</summary>
    [ProgId("esriGeoDatabaseDistributed.ReplicaDescription")]
    public class ReplicaDescription : IReplicaDescription2, IXMLReplicaDescription, IReplicaFilterDescriptionEdit
    {
        internal readonly List<IName> Tables = new List<IName>();
        internal readonly List<bool> Excluded = new List<bool>();
        internal readonly List<esriRowsType> RowsTypes = new List<esriRowsType>();
        internal string TargetXML = "";
        internal esriDataExtractionType ExtractionType;

        public void Init2(IEnumName sourceEnumName, string targetXML, bool useScopeFilterForInit, bool useAllRelatedObjects, esriDataExtractionType extractionType)
        {
            Tables.Clear(); Excluded.Clear(); RowsTypes.Clear();
            TargetXML = targetXML;
            ExtractionType = extractionType;
            sourceEnumName.Reset();
            for (IName n = sourceEnumName.Next(); n != null; n = sourceEnumName.Next())
            {
                // a feature dataset gives its feature classes
                var dn = n as ESRI.ArcGIS.Geodatabase.IDatasetName;
                if (dn != null && dn.Type == ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset)
                {
                    var subsets = dn.SubsetNames;
                    for (var s = subsets.Next(); s != null; s = subsets.Next()) AddTable((IName)s);
                }
                else AddTable(n);
            }
        }

        private void AddTable(IName n)
        {
            Tables.Add(n);
            Excluded.Add(false);
            RowsTypes.Add(esriRowsType.esriRowsTypeAll);
        }

        public int TableNameCount { get { return Tables.Count; } }
        public IName get_TableName(int index) { return Tables[index]; }

        /// <summary>Index of the table the name stands for (the same object or the same name string), else -1.</summary>
        public int FindTable(IName Name)
        {
            int i = Tables.IndexOf(Name);
            if (i < 0 && Name != null) i = Tables.FindIndex(t => string.Equals(t.NameString, Name.NameString, StringComparison.OrdinalIgnoreCase));
            return i;
        }

        public bool get_TableExcluded(int index) { return Excluded[index]; }
        public void set_TableExcluded(int index, bool excluded) { Excluded[index] = excluded; }
        public esriRowsType get_RowsType(int index) { return RowsTypes[index]; }
        public void set_RowsType(int index, esriRowsType rowsType) { RowsTypes[index] = rowsType; }
    }
}
