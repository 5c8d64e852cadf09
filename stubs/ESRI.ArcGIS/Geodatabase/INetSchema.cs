// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetSchema.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetSchema
    {
        int WeightCount { get; }
        object WeightByName(string weightName);
        object Weight(int weightID);
    }
}
