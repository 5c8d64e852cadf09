// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRawPixels.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRawPixels
    {
        IPixelBlock CreatePixelBlock(IPnt size);
        void Read(IPnt tlc, IPixelBlock block);
        void Write(IPnt tlc, IPixelBlock block);
        object AcquireCache();
        void ReturnCache(object cache);
    }
}
