// Stand-in for the host's ESRI.ArcGIS.esriSystem.tagRECT: a rectangle in device pixels.
namespace ESRI.ArcGIS.esriSystem
{
    public struct tagRECT
    {
        public int left;
        public int top;
        public int right;
        public int bottom;
    }
}
