// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IMemoryRelationshipClassFactory.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IMemoryRelationshipClassFactory
    {
        IRelationshipClass Open(string name, IObjectClass originClass, string originPrimaryKey, IObjectClass destinationClass, string originForeignKey, string forwardLabel, string backwardLabel, esriRelCardinality cardinality);
    }
}
