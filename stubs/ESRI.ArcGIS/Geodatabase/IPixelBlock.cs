// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IPixelBlock.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IPixelBlock
    {
        int Width { get; }
        int Height { get; }
        int Planes { get; }
        object GetVal(int plane, int X, int Y);
        /// <summary>
        /// ArcObjects exposes this to C# only as get_SafeArray.
        /// </summary>
        object SafeArray(int plane);
        void set_SafeArray(int plane, object value);
    }
}
