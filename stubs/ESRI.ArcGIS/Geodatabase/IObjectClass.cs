// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IObjectClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IObjectClass : IClass
    {
        string AliasName { get; }
        int ObjectClassID { get; }
        IEnumRelationshipClass RelationshipClasses(esriRelRole role);
    }
}
