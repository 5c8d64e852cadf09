// Stand-in for the host's ESRI.ArcGIS.DataSourcesFile.DEFile: a file data element, as a value its path.
namespace ESRI.ArcGIS.DataSourcesFile
{
    public class DEFile : ESRI.ArcGIS.Geoprocessing.GPString
    {
        public override ESRI.ArcGIS.Geodatabase.IGPDataType DataType { get { return new ESRI.ArcGIS.Geodatabase.DEFileType(); } }
    }
}
