// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRasterCursor.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRasterCursor
    {
        bool Next();
        IPixelBlock PixelBlock { get; }
        IPnt TopLeft { get; }
        void Reset();
    }
}
