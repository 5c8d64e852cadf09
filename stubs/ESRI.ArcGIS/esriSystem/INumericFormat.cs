// Stand-in for the host's type ESRI.ArcGIS.esriSystem.INumericFormat.
namespace ESRI.ArcGIS.esriSystem
{
    public interface INumericFormat
    {
        /// <summary>
        /// The host's interface also has AlignmentWidth.
        /// </summary>
        esriNumericAlignmentEnum AlignmentOption { get; set; }
        esriRoundingOptionEnum RoundingOption { get; set; }
        int RoundingValue { get; set; }
        bool ShowPlusSign { get; set; }
        bool UseSeparator { get; set; }
        bool ZeroPad { get; set; }
    }
}
