// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetElementDescriptionEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetElementDescriptionEdit : INetElementDescription
    {
        new int UserClassID { get; set; }
        new int UserID { get; set; }
        new int UserSubID { get; set; }
        new esriElementType ElementType { get; set; }
    }
}
