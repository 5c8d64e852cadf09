// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRasterEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterEdit
    {
        bool CanEdit();
        void Write(IPnt tlc, IPixelBlock block);
        void Refresh();
    }
}
