Imports System.Runtime.InteropServices

Namespace ESRI.PRIREFEN.ApFramework
' Names under which parts 004, 007, 010 and 013 reach this part as "ApFramework9.X" (those
' parts import the alias ApFramework9 = ESRI.PRIREFEN.ApFramework in their project): the
' ...Class names of ApProgworkMgr, ApUtilsGen and ApLayers, and the enums ApLayerType,
' ApLayerCreation, ApHas and ApFieldMustExist at namespace level. Each enum carries the members
' of its namesake in ApLayer/ApField with the same values, plus the names those parts use, each
' set to the value its name stands for.

<ComVisible(False)>
Public Class ApProgWorkMgrClass
    Inherits ApProgworkMgr
End Class

<ComVisible(False)>
Public Class ApUtilsGenClass
    Inherits ApUtilsGen
End Class

<ComVisible(False)>
Public Class ApLayersClass
    Inherits ApLayers
End Class

Public Enum ApLayerType
    FeatureLayer = ApLayer.ApLayerType.FeatureLayer
    RasterLayer = ApLayer.ApLayerType.RasterLayer
    RasterCatalogLayer = ApLayer.ApLayerType.RasterCatalogLayer
    CoverageAnnotationLayer = ApLayer.ApLayerType.CoverageAnnotationLayer
    TinLayer = ApLayer.ApLayerType.TinLayer
    GraphicsLayer = ApLayer.ApLayerType.GraphicsLayer
    GroupLayer = ApLayer.ApLayerType.GroupLayer
    IMSMapLayer = ApLayer.ApLayerType.IMSMapLayer
    CadFeatureLayer = ApLayer.ApLayerType.CadFeatureLayer
    CadLayer = ApLayer.ApLayerType.CadLayer
    TableLayer = ApLayer.ApLayerType.TableLayer
    FeatureLayerOrTable = ApLayer.ApLayerType.FeatureLayerOrTable
    RasterLayerOrTable = ApLayer.ApLayerType.RasterLayerOrTable
    TerrainLayer = ApLayer.ApLayerType.TerrainLayer
    MapServerLayer = ApLayer.ApLayerType.MapServerLayer
    MapServerSubLayer = ApLayer.ApLayerType.MapServerSubLayer
    ImageServerLayer = ApLayer.ApLayerType.ImageServerLayer
    MosaicLayer = ApLayer.ApLayerType.MosaicLayer
    AnyLayer = ApLayer.ApLayerType.AnyLayer
    Unknown = ApLayer.ApLayerType.Unknown
    apFeatureLayer = FeatureLayer
    apLayerFeatureLayer = FeatureLayer
    apGeoFeatureLayer = FeatureLayer
    apLayerGdbFeatureClass = FeatureLayer
    apLtFeatureClass = FeatureLayer
    ApPGdbFC = FeatureLayer
    MP_FEATURE_LAYER = FeatureLayer
    apPolygonLayer = FeatureLayer
    apPolyline = FeatureLayer
    apRegular = FeatureLayer
    apEntirelyNewLayer = FeatureLayer
    ApFilter = FeatureLayer
    ApCoverage = FeatureLayer
    Dataset = FeatureLayerOrTable
    apRasterLayer = RasterLayer
End Enum

Public Enum ApLayerCreation
    E_CanNotCreate = ApLayer.ApLayerCreation.E_CanNotCreate
    E_CreatedByBIF = ApLayer.ApLayerCreation.E_CreatedByBIF
    E_CanCreateOrAppend = ApLayer.ApLayerCreation.E_CanCreateOrAppend
    E_CanCreateAndClear = ApLayer.ApLayerCreation.E_CanCreateAndClear
    E_CannotExist = ApLayer.ApLayerCreation.E_CannotExist
    E_CanCreateOrAppendSilent = ApLayer.ApLayerCreation.E_CanCreateOrAppendSilent
    E_CanCreateAndClearSilent = ApLayer.ApLayerCreation.E_CanCreateAndClearSilent
    E_CanCreateOrAppendVerbose = ApLayer.ApLayerCreation.E_CanCreateOrAppendVerbose
    E_CanCreateAndClearVerbose = ApLayer.ApLayerCreation.E_CanCreateAndClearVerbose
    E_CanCreateOrAppendVerboseNC = ApLayer.ApLayerCreation.E_CanCreateOrAppendVerboseNC
    E_CanCreateAndClearVerboseNC = ApLayer.ApLayerCreation.E_CanCreateAndClearVerboseNC
    E_CannotExistNoCheck = ApLayer.ApLayerCreation.E_CannotExistNoCheck
    ' an existing layer, not created
    T_GetExisting = E_CanNotCreate
    apExisting = E_CanNotCreate
    apcreateExisting = E_CanNotCreate
    apLayerLoadExisting = E_CanNotCreate
    ApUseExisting = E_CanNotCreate
    NotCreated = E_CanNotCreate
    apLcNone = E_CanNotCreate
    ApNone = E_CanNotCreate
    ' created (or appended to) when missing: the framework's default
    apCreated = E_CanCreateOrAppend
    apcreateNew = E_CanCreateOrAppend
    apNew = E_CanCreateOrAppend
    apLcNew = E_CanCreateOrAppend
    newLayer = E_CanCreateOrAppend
    apLCFeatureCreate = E_CanCreateOrAppend
    apCreateWithFieldsInLayer = E_CanCreateOrAppend
    defaultLayer = E_CanCreateOrAppend
    ApCreateFromDefault = E_CanCreateOrAppend
    ApUseTargetSystem = E_CanCreateOrAppend
    ApLayerTemp = E_CanCreateOrAppend
End Enum

' The debug-level bits part 005 reads as ApFramework.ProgDebugLevels (ApConfigBasic.ProgDebugLevel).
Public Enum ProgDebugLevels
    Debug_1_Flow = 1
    Debug_2_Verbose = 2
    Debug_4_Forms = 4
End Enum

Public Enum ApHas
    E_HasNot = ApLayer.ApHas.E_HasNot
    E_Has = ApLayer.ApHas.E_Has
    apHasNone = E_HasNot
    apHasNO = E_HasNot
    ApDefault = E_HasNot
    apHasDefaultGeodatabase = E_HasNot
    T_HasHISTO = E_HasNot
    ApHasBoth = E_Has
End Enum

Public Enum ApFieldMustExist
    E_NOT = ApField.ApFieldMustExist.E_NOT
    E_Yes = ApField.ApFieldMustExist.E_Yes
    E_Check = ApField.ApFieldMustExist.E_Check
    E_CheckOrCreate = ApField.ApFieldMustExist.E_CheckOrCreate
    ' need not exist
    F_DoesNotHaveToExist = E_NOT
    MustNotExist = E_NOT
    apFmNotUsed = E_NOT
    apFldExistNo = E_NOT
    ' must exist
    F_MustExist = E_Yes
    apFieldMustExist = E_Yes
    apfldMustExist = E_Yes
    Mandatory = E_Yes
    Must = E_Yes
    Must_NotCreated = E_Yes
    ApYes = E_Yes
    apFmeYES = E_Yes
    apFMEField = E_Yes
    apFMEUseOld = E_Yes
    apFldExists = E_Yes
    apFieldMustExistMultiple = E_Yes
    ApFieldMustExistYes = E_Yes
    ApFieldMustExistCopy = E_Yes
    apLyr_Static = E_Yes
    apLyr_PrimaryKey = E_Yes
    ' checked, skipped when missing
    apFieldCanExist = E_Check
    ApFieldIsOptional = E_Check
    apfldOptional = E_Check
    ' checked, added when missing
    apFieldMustCreate = E_CheckOrCreate
    apFmMustCreate = E_CheckOrCreate
    apFMECreate = E_CheckOrCreate
    apAddIfNotExist = E_CheckOrCreate
End Enum

' Names part 010 uses: the positions of GetApLayersByCollection's result (the layers, the error)
' and the debug level that means no debugging.
Public Enum ApDictionaryKeyConstants
    RETURN_APLAYERS = ApConfigWork.FrameWorkReturns.ApLayers
    RETURN_APERROR = ApConfigWork.FrameWorkReturns.ApErrorObj
End Enum

Public Enum eProgDebugLevel
    K_NoDebug = 0
End Enum

' Name part 007 uses as the first argument of ApUtilsGen.GetDatasetByName, the parent window's
' handle: 0, no window.
Public Enum enumDataSetOpenType
    FeatureDataset = 0
End Enum

End Namespace
