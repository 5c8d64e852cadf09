// Stand-in for the host's type ESRI.ArcGIS.esriSystem.NumericFormat: writes a number rounded to its decimals or
// significant digits, with or without zero padding, plus sign and thousands separator.
using System;
using System.Globalization;

namespace ESRI.ArcGIS.esriSystem
{
    [System.Runtime.InteropServices.ProgId("esriSystem.NumericFormat")]
    public class NumericFormat : INumericFormat, INumberFormat
    {
        public esriNumericAlignmentEnum AlignmentOption { get; set; } = esriNumericAlignmentEnum.esriAlignRight;
        public esriRoundingOptionEnum RoundingOption { get; set; } = esriRoundingOptionEnum.esriRoundNumberOfDecimals;
        public int RoundingValue { get; set; } = 6;
        public bool ShowPlusSign { get; set; }
        public bool UseSeparator { get; set; }
        public bool ZeroPad { get; set; }

        public string ValueToString(double value)
        {
            int digits = RoundingValue;
            if (RoundingOption == esriRoundingOptionEnum.esriRoundNumberOfSignificantDigits && value != 0)
                digits = Math.Max(0, digits - 1 - (int)Math.Floor(Math.Log10(Math.Abs(value))));
            double v = Math.Round(value, Math.Min(15, digits), MidpointRounding.AwayFromZero);
            string fmt = (UseSeparator ? "#,0" : "0") + (digits > 0 ? "." + new string(ZeroPad ? '0' : '#', digits) : "");
            string s = v.ToString(fmt, CultureInfo.InvariantCulture);
            if (ShowPlusSign && v > 0) s = "+" + s;
            // Right alignment pads to a fixed width of 12 here, while the host's NumericFormat
            // takes the width from AlignmentWidth.
            if (AlignmentOption == esriNumericAlignmentEnum.esriAlignRight) s = s.PadLeft(12);
            return s;
        }
    }
}
