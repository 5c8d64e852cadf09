// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.GdbImporterClass.
using System;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public class GdbImporterClass : GdbImporter { }
}
