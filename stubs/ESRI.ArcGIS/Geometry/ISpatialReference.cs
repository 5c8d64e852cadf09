// Stand-in for the host's type ESRI.ArcGIS.Geometry.ISpatialReference.
using System;

namespace ESRI.ArcGIS.Geometry
{
    public interface ISpatialReference
    {
        string Name { get; }
        string Alias { get; }
        string Abbreviation { get; }
        string Remarks { get; }
        int FactoryCode { get; }
        ILinearUnit ZCoordinateUnit { get; set; }
        void SetDomain(double XMin, double XMax, double YMin, double YMax);
        void GetDomain(out double XMin, out double XMax, out double YMin, out double YMax);
        void SetZDomain(double outZMin, double outZMax);
        void GetZDomain(out double outZMin, out double outZMax);
        void SetMDomain(double outMMin, double outMMax);
        void GetMDomain(out double outMMin, out double outMMax);
        void SetFalseOriginAndUnits(double falseX, double falseY, double xyUnits);
        void GetFalseOriginAndUnits(out double falseX, out double falseY, out double xyUnits);
        void SetZFalseOriginAndUnits(double falseZ, double zUnits);
        void GetZFalseOriginAndUnits(out double falseZ, out double zUnits);
        void SetMFalseOriginAndUnits(double falseM, double mUnits);
        bool HasXYPrecision();
        bool HasZPrecision();
        bool HasMPrecision();
        void Changed();
    }
}
