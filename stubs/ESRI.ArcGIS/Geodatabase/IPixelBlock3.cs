// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IPixelBlock3.
using System;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IPixelBlock3 : IPixelBlock
    {
        [IndexerName("PixelData")]
        object this[int plane] { get; set; }
        object get_PixelDataByRef(int plane);
        /// <summary>
        /// ArcObjects exposes this to C# only as get_Mask.
        /// </summary>
        object Mask(int plane);
        object get_Mask(int plane);
    }
}
