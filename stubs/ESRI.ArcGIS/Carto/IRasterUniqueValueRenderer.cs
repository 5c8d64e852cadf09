// Stand-in for the host's type ESRI.ArcGIS.Carto.IRasterUniqueValueRenderer: classes of values under headings.
namespace ESRI.ArcGIS.Carto
{
    public interface IRasterUniqueValueRenderer
    {
        string ColorScheme { get; set; }
        int HeadingCount { get; set; }
        string Field { get; set; }
        void AddValue(int iHeading, int iClass, object Value);
    }
}
