// Stand-in for the host's type ESRI.ArcGIS.Geometry.IPolycurve.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPolycurve : ICurve
    {
        void Generalize(double maxAllowableOffset);
        void Densify(double maxSegmentLength, double maxDeviation);
        void SplitAtDistance(double distance, bool asRatio, bool createPart, out bool splitHappened, out int newPartIndex, out int newSegmentIndex);
    }
}
