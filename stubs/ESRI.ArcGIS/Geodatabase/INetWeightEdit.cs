// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetWeightEdit.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetWeightEdit : INetWeight
    {
        new string WeightName { get; set; }
        new esriWeightFilterType WeightType { get; set; }
    }
}
