// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.MemoryRelationshipClass.
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>A join of an origin class (primary key) and a destination class (foreign key): the related objects
    /// of an object are the rows of the other class whose key has the same value.</summary>
    public class MemoryRelationshipClass : IRelationshipClass
    {
        internal MemoryRelationshipClass(string name, IObjectClass origin, string originPrimaryKey, IObjectClass destination, string originForeignKey, string forwardLabel, string backwardLabel, esriRelCardinality cardinality)
        {
            Name = name; OriginClass = origin; OriginPrimaryKey = originPrimaryKey; DestinationClass = destination;
            OriginForeignKey = originForeignKey; ForwardPathLabel = forwardLabel; BackwardPathLabel = backwardLabel; Cardinality = cardinality;
        }
        public string Name { get; private set; }
        public IObjectClass OriginClass { get; private set; }
        public IObjectClass DestinationClass { get; private set; }
        public string OriginPrimaryKey { get; private set; }
        public string OriginForeignKey { get; private set; }
        public string ForwardPathLabel { get; private set; }
        public string BackwardPathLabel { get; private set; }
        public esriRelCardinality Cardinality { get; private set; }
        public ISet GetObjectsRelatedToObject(IObject anObject)
        {
            bool fromOrigin = ReferenceEquals(anObject.Class, OriginClass) || (anObject.Class as IDataset)?.Name == (OriginClass as IDataset)?.Name;
            var key = anObject[anObject.Fields.FindField(fromOrigin ? OriginPrimaryKey : OriginForeignKey)];
            var other = (ITable)(fromOrigin ? DestinationClass : OriginClass);
            var field = fromOrigin ? OriginForeignKey : OriginPrimaryKey;
            var result = new Set();
            int i = other.FindField(field);
            var cursor = other.Search(null, false);
            for (var row = cursor.NextRow(); row != null; row = cursor.NextRow())
                if (Equals(Convert.ToString(row[i]), Convert.ToString(key))) result.Add(row);
            return result;
        }
    }
}
