// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPDataType: the type of a parameter; makes a value from text.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPDataType
    {
        string Name { get; }
        string DisplayName { get; }
        IGPValue CreateValue(string text);
    }
}
