// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRelationshipClassContainer.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRelationshipClassContainer
    {
        IRelationshipClass CreateRelationshipClass(string relClassName, IObjectClass originClass, IObjectClass destinationClass, string forwardLabel, string backwardLabel, esriRelCardinality cardinality, esriRelNotification notification, bool isComposite, bool isAttributed, IFields relAttrFields, string originPrimaryKey, string destPrimaryKey, string originForeignKey, string destForeignKey);
    }
}
