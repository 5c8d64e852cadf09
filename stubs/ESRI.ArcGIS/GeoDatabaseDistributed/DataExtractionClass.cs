// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.DataExtractionClass.
using System;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public class DataExtractionClass : DataExtraction { }
}
