// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.MemoryRelationshipClassFactoryClass.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public class MemoryRelationshipClassFactoryClass : MemoryRelationshipClassFactory { }
}
