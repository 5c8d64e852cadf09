// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.ReplicaDescriptionClass.
using System;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public class ReplicaDescriptionClass : ReplicaDescription { }
}
