// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetWeight.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetWeight
    {
        string WeightName { get; }
        esriWeightFilterType WeightType { get; }
    }
}
