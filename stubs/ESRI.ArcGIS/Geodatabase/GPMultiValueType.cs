// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPMultiValueType: the multivalue data type (the class GPMultiValueTypeClass under its coclass name).
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPMultiValueType : GPMultiValueTypeClass { }
}
