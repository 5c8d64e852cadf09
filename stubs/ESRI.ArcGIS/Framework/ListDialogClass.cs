// Stand-in for the host's type ESRI.ArcGIS.Framework.ListDialogClass.
namespace ESRI.ArcGIS.Framework
{
    public class ListDialogClass : ListDialog { }
}
