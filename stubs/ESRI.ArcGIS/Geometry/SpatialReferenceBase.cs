// Helper of the stand-in (not a host type): the shared base of the spatial reference classes.
using System;
using System.Text.RegularExpressions;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>A spatial reference kept as its name, factory code and text (.prj form), with the domain,
    /// false origin and resolution values a caller sets. It projects nothing.</summary>
    public abstract class SpatialReferenceBase : ISpatialReference, ISpatialReference3, ISpatialReferenceResolution, ISpatialReferenceTolerance, IESRISpatialReferenceGEN, ESRI.ArcGIS.esriSystem.IClone, ISpatialReferenceInfo
    {
        public string Name { get; set; } = "Unknown";
        public string Alias { get; set; } = "";
        public string Abbreviation { get; set; } = "";
        public string Remarks { get; set; } = "";
        public int FactoryCode { get; set; }
        /// <summary>The .prj text (may be empty when the reference was made from a code without a known text).</summary>
        public string Wkt { get; set; } = "";
        public ILinearUnit ZCoordinateUnit { get; set; }
        /// <summary>The VERTCS[...] part of the text with its unit, or null when the text has none.</summary>
        public IVerticalCoordinateSystem VerticalCoordinateSystem
        {
            get
            {
                int i = (Wkt ?? "").IndexOf("VERTCS[", StringComparison.OrdinalIgnoreCase);
                if (i < 0) return null;
                double f = UnitFactor(out var n, Wkt.Substring(i));
                return new VerticalCoordinateSystem { CoordinateUnit = n != "" ? new LinearUnit { Name = n, MetersPerUnit = f } : null };
            }
        }
        private double xmin = -1e9, xmax = 1e9, ymin = -1e9, ymax = 1e9, zmin = -1e9, zmax = 1e9, mmin = -1e9, mmax = 1e9;
        private double falseX = -1e9, falseY = -1e9, xyUnits = 1e4, falseZ = -1e5, zUnits = 1e4, falseM = -1e5, mUnits = 1e4;
        private bool xyPrecision;
        public void SetDomain(double XMin, double XMax, double YMin, double YMax) { xmin = XMin; xmax = XMax; ymin = YMin; ymax = YMax; xyPrecision = true; }
        public void GetDomain(out double XMin, out double XMax, out double YMin, out double YMax) { XMin = xmin; XMax = xmax; YMin = ymin; YMax = ymax; }
        public void SetZDomain(double outZMin, double outZMax) { zmin = outZMin; zmax = outZMax; }
        public void GetZDomain(out double outZMin, out double outZMax) { outZMin = zmin; outZMax = zmax; }
        public void SetMDomain(double outMMin, double outMMax) { mmin = outMMin; mmax = outMMax; }
        public void GetMDomain(out double outMMin, out double outMMax) { outMMin = mmin; outMMax = mmax; }
        public void SetFalseOriginAndUnits(double falseX, double falseY, double xyUnits) { this.falseX = falseX; this.falseY = falseY; this.xyUnits = xyUnits; xyPrecision = true; }
        public void GetFalseOriginAndUnits(out double falseX, out double falseY, out double xyUnits) { falseX = this.falseX; falseY = this.falseY; xyUnits = this.xyUnits; }
        public void SetZFalseOriginAndUnits(double falseZ, double zUnits) { this.falseZ = falseZ; this.zUnits = zUnits; }
        public void GetZFalseOriginAndUnits(out double falseZ, out double zUnits) { falseZ = this.falseZ; zUnits = this.zUnits; }
        public void SetMFalseOriginAndUnits(double falseM, double mUnits) { this.falseM = falseM; this.mUnits = mUnits; }
        public bool HasXYPrecision() { return xyPrecision; }
        /// <summary>
        /// Always true here, even before any Z resolution is set; ArcObjects reports whether Z
        /// precision has been defined.
        /// </summary>
        public bool HasZPrecision() { return true; }
        public bool HasMPrecision() { return true; }
        /// <summary>
        /// Does nothing here; in ArcObjects it is called after a parameter changes so the object
        /// updates itself.
        /// </summary>
        public void Changed() { }
        public void SetDefaultXYResolution() { xyPrecision = true; }
        public void SetDefaultZResolution() { }
        public void SetDefaultMResolution() { }
        /// <summary>
        /// Ignores standardUnits and always gives 1 / xyUnits in the reference's own units (the
        /// default 1e4 gives 0.0001); ArcObjects converts to standard units when the flag is true.
        /// </summary>
        public double get_XYResolution(bool standardUnits) { return 1 / xyUnits; }
        public void set_XYResolution(bool standardUnits, double xyResolution) { if (xyResolution > 0) xyUnits = 1 / xyResolution; }
        public double XYTolerance { get; set; } = 0.001;
        public double ZTolerance { get; set; } = 0.001;
        public double MTolerance { get; set; } = 0.001;
        /// <summary>
        /// Fixed at 0.001 in whatever unit the reference uses; ArcObjects derives the default from
        /// 1 mm in the reference's units, which is far smaller in degrees.
        /// </summary>
        public void SetDefaultXYTolerance() { XYTolerance = 0.001; }
        public void SetDefaultZTolerance() { ZTolerance = 0.001; }
        public void SetDefaultMTolerance() { MTolerance = 0.001; }
        public int ESRISpatialReferenceSize { get { return (Wkt ?? "").Length; } }
        public void ExportToESRISpatialReference(out string str, out int cBytes) { str = Wkt ?? ""; cBytes = str.Length; }
        public void ImportFromESRISpatialReference(string str, out int cBytesRead)
        {
            Wkt = str ?? ""; cBytesRead = Wkt.Length;
            var m = Regex.Match(Wkt, "^\\s*\\w+\\[\"([^\"]*)\"");
            if (m.Success) Name = m.Groups[1].Value;
        }
        public ESRI.ArcGIS.esriSystem.IClone Clone() { return (ESRI.ArcGIS.esriSystem.IClone)MemberwiseClone(); }
        public void Assign(ESRI.ArcGIS.esriSystem.IClone src) { var s = (SpatialReferenceBase)src; Name = s.Name; FactoryCode = s.FactoryCode; Wkt = s.Wkt; }
        public bool IsEqual(ESRI.ArcGIS.esriSystem.IClone other)
        {
            var s = other as SpatialReferenceBase;
            return s != null && s.GetType() == GetType() && s.Name == Name && s.FactoryCode == FactoryCode;
        }
        public bool IsIdentical(ESRI.ArcGIS.esriSystem.IClone other) { return ReferenceEquals(this, other); }
        /// <summary>The number given with a UNIT[...] of the text (the last one; by default the whole .prj text), or 0.</summary>
        internal double UnitFactor(out string unitName, string text = null)
        {
            var ms = Regex.Matches(text ?? Wkt ?? "", "UNIT\\[\"([^\"]*)\"\\s*,\\s*([0-9.eE+-]+)");
            unitName = "";
            if (ms.Count == 0) return 0;
            var m = ms[ms.Count - 1];
            unitName = m.Groups[1].Value;
            return double.Parse(m.Groups[2].Value, System.Globalization.CultureInfo.InvariantCulture);
        }
        public override string ToString() { return Name; }
    }
}
