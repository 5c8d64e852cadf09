// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPLinearUnitClass: a linear unit value.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GPLinearUnitClass : IGPLinearUnit
    {
        public double Value { get; set; }
        public ESRI.ArcGIS.esriSystem.esriUnits Units { get; set; }
        protected string _text;
        public virtual IGPDataType DataType { get { return new GPLinearUnitTypeClass(); } }
        public bool IsEmpty() { return string.IsNullOrEmpty(_text); }
        public void Empty() { _text = null; }
        /// <summary>
        /// Once SetAsText has stored a text, that text is returned unchanged, so later changes to
        /// Value or Units are not shown. ArcObjects builds the text from the current distance and
        /// unit.
        /// </summary>
        public virtual string GetAsText() { return _text ?? (Value.ToString(System.Globalization.CultureInfo.InvariantCulture) + " " + Units.ToString().Replace("esri", "")); }
        /// <summary>A distance and its unit, as "5 Meters" (no unit or "Unknown": unknown units).</summary>
        public virtual IGPMessage SetAsText(string text)
        {
            string[] parts = (text ?? "").Trim().Split(new[] { ' ' }, 2, System.StringSplitOptions.RemoveEmptyEntries);
            double d;
            ESRI.ArcGIS.esriSystem.esriUnits u = ESRI.ArcGIS.esriSystem.esriUnits.esriUnknownUnits;
            if (parts.Length == 0 || !double.TryParse(parts[0], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out d)
                || (parts.Length == 2 && !string.Equals(parts[1].Trim(), "Unknown", System.StringComparison.OrdinalIgnoreCase)
                    && !System.Enum.TryParse("esri" + parts[1].Trim().Replace(" ", ""), true, out u)))
                return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a valid linear unit: " + text);
            Value = d; Units = u; _text = text;
            return new GPMessage();
        }
    }
}
