// Stand-in for the host's type ESRI.ArcGIS.GeoDatabaseDistributed.esriDataExtractionType.
namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    public enum esriDataExtractionType
    {
        esriDataExtractionTypeSchemaOnly = 0,
        esriDataExtractionTypeAll = 1,
    }
}
