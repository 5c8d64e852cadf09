// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.rstResamplingTypes.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum rstResamplingTypes
    {
        RSP_NearestNeighbor = 0, RSP_BilinearInterpolation = 1, RSP_CubicConvolution = 2, RSP_Majority = 3
    }
}
