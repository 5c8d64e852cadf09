// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.NetElementDescription: the element it describes.
namespace ESRI.ArcGIS.Geodatabase
{
    public class NetElementDescription : INetElementDescriptionEdit
    {
        public int UserClassID { get; set; }
        public int UserID { get; set; }
        public int UserSubID { get; set; }
        public esriElementType ElementType { get; set; }
    }
}
