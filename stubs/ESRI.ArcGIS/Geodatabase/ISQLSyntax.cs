// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISQLSyntax.
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISQLSyntax
    {
        IEnumBSTR GetKeywords();
    }
}
