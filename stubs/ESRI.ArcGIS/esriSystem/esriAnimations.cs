// Stand-in for the host's type ESRI.ArcGIS.esriSystem.esriAnimations.
namespace ESRI.ArcGIS.esriSystem
{
    public enum esriAnimations { esriAnimationOther = 0, esriAnimationPrinting = 1, esriAnimationSearching = 2, esriAnimationDrawing = 3, esriAnimationLoading = 4 }
}
