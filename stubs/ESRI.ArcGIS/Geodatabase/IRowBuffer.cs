// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IRowBuffer.
using System;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IRowBuffer
    {
        IFields Fields { get; }
        [IndexerName("Value")]
        object this[int index] { get; set; }
    }
}
