// Stand-in for the host's ESRI.ArcGIS.Geodatabase.IGPDomain: the allowed values of a parameter.
namespace ESRI.ArcGIS.Geodatabase
{
    public interface IGPDomain
    {
        IGPMessage ValidateValue(IGPValue value);
    }
}
