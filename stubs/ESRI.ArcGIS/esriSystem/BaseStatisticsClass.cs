// Stand-in for the host's type ESRI.ArcGIS.esriSystem.BaseStatisticsClass.
namespace ESRI.ArcGIS.esriSystem
{
    public class BaseStatisticsClass : BaseStatistics { }
}
