// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetElementDescription.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetElementDescription
    {
        int UserClassID { get; }
        int UserID { get; }
        int UserSubID { get; }
        esriElementType ElementType { get; }
    }
}
