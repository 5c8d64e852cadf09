// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IEnumRelationshipClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IEnumRelationshipClass
    {
        IRelationshipClass Next();
        void Reset();
    }
}
