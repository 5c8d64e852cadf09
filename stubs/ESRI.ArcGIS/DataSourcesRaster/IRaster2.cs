// Stand-in for the host's type ESRI.ArcGIS.DataSourcesRaster.IRaster2.
using System;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRaster2
    {
        IRasterDataset RasterDataset { get; }
        ITable AttributeTable { get; }
        IRasterCursor CreateCursorEx(IPnt pixelBlockSize);
        object GetPixelValue(int iBand, int iColumn, int iRow);
        void MapToPixel(double xMap, double yMap, out int pColumn, out int pRow);
        void PixelToMap(int iColumn, int iRow, out double pX, out double pY);
        int ToPixelColumn(double xMap);
        int ToPixelRow(double yMap);
        double ToMapX(int iColumn);
        double ToMapY(int iRow);
    }
}
