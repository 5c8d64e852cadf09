// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriRelNotification.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriRelNotification
    {
        esriRelNotificationNone = 1, esriRelNotificationForward = 2, esriRelNotificationBackward = 3, esriRelNotificationBoth = 4
    }
}
