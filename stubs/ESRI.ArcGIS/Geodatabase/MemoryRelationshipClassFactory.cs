// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.MemoryRelationshipClassFactory.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>Makes relationship classes that join two tables by key fields, kept in memory.</summary>
    [ProgId("esriGeodatabase.MemoryRelationshipClassFactory")]
    public class MemoryRelationshipClassFactory : IMemoryRelationshipClassFactory
    {
        public IRelationshipClass Open(string name, IObjectClass originClass, string originPrimaryKey, IObjectClass destinationClass, string originForeignKey, string forwardLabel, string backwardLabel, esriRelCardinality cardinality)
        {
            return new MemoryRelationshipClass(name, originClass, originPrimaryKey, destinationClass, originForeignKey, forwardLabel, backwardLabel, cardinality);
        }
    }
}
