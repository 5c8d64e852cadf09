// Stand-in for the host's type ESRI.ArcGIS.Carto.IDisplayRelationshipClass.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Carto
{
    public interface IDisplayRelationshipClass
    {
        void DisplayRelationshipClass(IRelationshipClass relClass, esriJoinType JoinType);
        IRelationshipClass RelationshipClass { get; }
        esriJoinType JoinType { get; }
    }
}
