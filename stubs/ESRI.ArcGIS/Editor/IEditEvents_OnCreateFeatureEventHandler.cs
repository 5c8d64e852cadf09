// Stand-in for the host's type ESRI.ArcGIS.Editor.IEditEvents_OnCreateFeatureEventHandler.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Editor
{
    public delegate void IEditEvents_OnCreateFeatureEventHandler(IObject obj);
}
