// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.GdbExporterClass.
using System;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public class GdbExporterClass : GdbExporter { }
}
