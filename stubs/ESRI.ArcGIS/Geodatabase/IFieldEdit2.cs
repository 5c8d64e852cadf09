// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFieldEdit2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFieldEdit2 : IFieldEdit
    {
    }
}
