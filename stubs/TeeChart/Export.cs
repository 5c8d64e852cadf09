// Stands in for Steema TeeChart's export of a chart.
namespace Steema.TeeChart
{
    public class Export
    {
        internal Export(TChart c) { Image = new ImageExport(c); }
        public ImageExport Image { get; }
    }
}
