// Replacement for the NSS server's scenario class (libStreamstatsDB.nssScenario): one NSSScenario of the project
// XML with its regions. The results come from the regression equations of the NSS database, which cannot be read
// here, so asking for them fails with that reason.
using System;
using System.Xml;
using atcUtility;

namespace libStreamstatsDB
{
    public class nssScenario
    {
        internal nssScenario(nssProject aProject, XmlElement aElement)
        {
            Project = aProject;
            Name = aElement.GetAttribute("name");
            Urban = string.Equals(aElement.GetAttribute("urban"), "True", StringComparison.OrdinalIgnoreCase);
            double.TryParse(aElement.GetAttribute("area"), System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out _area);
            foreach (XmlElement r in aElement.SelectNodes("NSSRegion"))
                UserRegions.Add(new nssUserRegion { Region = new nssRegion { Name = r.GetAttribute("name") } });
        }

        private readonly double _area;

        /// <summary>The drainage area the project XML gives the scenario (square miles; km2 when aMetric).</summary>
        public double GetArea(bool aMetric) => aMetric ? _area * 2.589988110336 : _area;

        public nssProject Project { get; }
        public string Name { get; }
        public bool Urban { get; }
        public atcCollection UserRegions { get; } = new atcCollection();
        public bool UsePredInts => false;
        public atcCollection AllDepVars { get; } = new atcCollection();

        private static Exception NoEquations() =>
            new NotSupportedException("The regression equations of the NSS database are not available here.");

        public Array Discharges(atcCollection aDepVars = null) => throw NoEquations();
        public Array EquivalentYears(atcCollection aDepVars = null) => throw NoEquations();
        public Array StdError(atcCollection aDepVars = null) => throw NoEquations();
        public Array StdErrorPlus => throw NoEquations();
        public Array PredictionError(bool aValidValues, atcCollection aDepVars = null) => throw NoEquations();
        public Array EstimateError(bool aValidValues, atcCollection aDepVars = null) => throw NoEquations();
        public Array Intervals(atcCollection aDepVars = null) => throw NoEquations();
        public Array PredInts(atcCollection aDepVars = null) => throw NoEquations();
    }
}
