// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetElements.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetElements
    {
        int GetEID(int userClassID, int userID, int userSubID, esriElementType elementType);
        IEnumNetEID GetEIDs(int userClassID, int userID, esriElementType elementType);
        void QueryIDs(int eid, esriElementType elementType, out int userClassID, out int userID, out int userSubID);
    }
}
