// Stand-in for the host's type ESRI.ArcGIS.Framework.ProgressDialogFactory (the coclass callers create with New).
namespace ESRI.ArcGIS.Framework
{
    public class ProgressDialogFactory : ProgressDialogFactoryClass, IProgressDialogFactory
    {
    }
}
