// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.esriDatasetType.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriDatasetType
    {
        esriDTAny = 1, esriDTContainer = 2, esriDTGeo = 3, esriDTFeatureDataset = 4, esriDTFeatureClass = 5,
        esriDTGeometricNetwork = 6, esriDTText = 9, esriDTTable = 10, esriDTRelationshipClass = 11, esriDTRasterDataset = 12,
        esriDTRasterBand = 13, esriDTTin = 14, esriDTCadDrawing = 15, esriDTRasterCatalog = 16, esriDTTopology = 17,
        esriDTToolbox = 18, esriDTTool = 19, esriDTNetworkDataset = 20, esriDTTerrain = 21, esriDTRepresentationClass = 22,
        esriDTCadastralFabric = 23, esriDTSchematicDataset = 24, esriDTLocator = 25, esriDTMap = 27, esriDTLayer = 28,
        esriDTStyle = 29, esriDTMosaicDataset = 30, esriDTLasDataset = 31
    }
}
