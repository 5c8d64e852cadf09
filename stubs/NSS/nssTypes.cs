// Replacement for the NSS server's state, region, parameter, dependent-variable, units, source and user-region
// classes (libStreamstatsDB.*), with the members part 008 calls. They carry what the NSS database would fill in.
using atcUtility;

namespace libStreamstatsDB
{
    public class nssState
    {
        public string Name { get; set; }
        public string Code { get; set; }
        public atcCollection Regions { get; } = new atcCollection();
    }

    public class nssRegion
    {
        public string Name { get; set; }
        public int ID { get; set; }
        public int DataSourceID { get; set; }
        public atcCollection Parameters { get; } = new atcCollection();
        public atcCollection DepVars { get; } = new atcCollection();
    }

    public class nssUnits
    {
        public string EnglishLabel { get; set; } = "";
        public string EnglishAbbrev { get; set; } = "";
        public string MetricAbbrev { get; set; } = "";
        public string Abbrev(bool aMetric) => aMetric ? MetricAbbrev : EnglishAbbrev;
    }

    public class nssParameter
    {
        public string Name { get; set; }
        public string NSSName { get; set; }
        public int ID { get; set; }
        public double Min { get; set; }
        public double Max { get; set; }
        public nssUnits Units { get; set; } = new nssUnits();
        public double GetMin(bool aMetric) => Min;
        public double GetMax(bool aMetric) => Max;
    }

    public class nssDepVar
    {
        public string Name { get; set; }
        public nssUnits Units { get; set; } = new nssUnits();
    }

    public class ssSource
    {
        public string Name { get; set; }
        public string URL { get; set; }
    }

    /// <summary>A region of a scenario: the database region and the share of the area it covers.</summary>
    public class nssUserRegion
    {
        public nssRegion Region { get; set; }
        public double PercentArea { get; set; }
    }
}
