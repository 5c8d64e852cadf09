// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriRelRole.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriRelRole
    {
        esriRelRoleAny = 1, esriRelRoleOrigin = 2, esriRelRoleDestination = 3
    }
}
