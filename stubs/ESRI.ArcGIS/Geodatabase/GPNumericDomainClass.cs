// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPNumericDomainClass: a numeric range domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPNumericDomainClass : IGPNumericDomain
    {
        private double _high = double.MaxValue;
        private bool _highInclusive = true;
        public double LowLimit { get; set; } = double.MinValue;
        public bool LowLimitInclusive { get; set; } = true;
        public void SetHighLimit(bool inclusive, double highLimit) { _highInclusive = inclusive; _high = highLimit; }
        /// <summary>A number within the limits.</summary>
        public IGPMessage ValidateValue(IGPValue value)
        {
            double d;
            if (value == null || !double.TryParse(value.GetAsText(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out d))
                return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Not a number");
            bool ok = (LowLimitInclusive ? d >= LowLimit : d > LowLimit) && (_highInclusive ? d <= _high : d < _high);
            return ok ? new GPMessage() : new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "Value is out of range");
        }
    }
}
