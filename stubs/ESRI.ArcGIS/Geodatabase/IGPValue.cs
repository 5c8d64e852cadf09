// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPValue: a geoprocessing value with its text form.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPValue
    {
        IGPDataType DataType { get; }
        bool IsEmpty();
        void Empty();
        string GetAsText();
        IGPMessage SetAsText(string text);
    }
}
