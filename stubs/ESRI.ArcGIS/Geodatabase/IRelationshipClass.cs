// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRelationshipClass.
using System;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRelationshipClass
    {
        IObjectClass OriginClass { get; }
        IObjectClass DestinationClass { get; }
        string OriginPrimaryKey { get; }
        string OriginForeignKey { get; }
        ISet GetObjectsRelatedToObject(IObject anObject);
    }
}
