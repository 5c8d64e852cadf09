' Describes one layer or table that a tool configuration needs and ties it to live map objects.
' Each ApLayer holds its names (Name, TagName, AliasName and Desc, which fall back to one
' another), its storage path, its type and creation rules, its ApFields and nested ApLayers, and
' the ILayer or ITable it is bound to. FindCandidateLayersInMap scans a map for tables and layers
' that could fill the slot and gathers them in CandidateLayers; FindpLayerInMap binds directly by
' name instead. There are two XML paths: AsXmlNode and UpdateNode write fixed attribute keys onto
' a cached element, while ToXMLNode and LoadXMLNode move public properties and fields by
' reflection. Several getters store what they compute in their backing fields, so reading a
' property can change what later reads, clones and XML output show.
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Reflection
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.PRIREFEN.ApFramework
''' <summary>
''' An object that represents an ApLayer in the mxwdt or mxddt file
''' </summary>
<Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ApFramework.ApLayer"),
ComClass(ApLayer.ClassId, ApLayer.InterfaceId, ApLayer.EventsId)>
Partial Public Class ApLayer
    ''' <summary>
    ''' These three GUIDs give the COM identity of the class, its default interface and its events
    ''' interface, as used by the ComClass attribute. Registered COM clients depend on them, so they
    ''' must stay fixed once published. ComClass also needs the public parameterless constructor
    ''' declared below.
    ''' </summary>
    Public Const ClassId As String = "51a69d63-cf30-4006-8ac6-078dc61de835"
    Public Const InterfaceId As String = "a6847865-ccb8-4824-862b-ddc3596d83d2"
    Public Const EventsId As String = "fb0ca01e-b499-43ab-9141-c59883ad1f75"

    ''' <summary>
    ''' Numeric layer kinds. The names from 0 to 17, plus AnyLayer (100) and Unknown (-1), are the
    ''' distinct values, and every later name is an alias of one of them. Because aliases share
    ''' values, Enum.Parse in LoadXMLNode accepts any of these names. Turning a value back into a
    ''' name may give any alias with that value. UpdateNode writes the number, so XML round trips go
    ''' by value, not by name.
    ''' </summary>
    Public Enum ApLayerType
        FeatureLayer = 0
        RasterLayer = 1
        RasterCatalogLayer = 2
        CoverageAnnotationLayer = 3
        TinLayer = 4
        GraphicsLayer = 5
        GroupLayer = 6
        IMSMapLayer = 7
        CadFeatureLayer = 8
        CadLayer = 9
        TableLayer = 10
        ''' <summary>
        ''' FeatureLayerOrTable and RasterLayerOrTable, together with TableLayer and AnyLayer, are
        ''' the kinds for which FindCandidateLayersInMap also scans the map's standalone tables.
        ''' </summary>
        FeatureLayerOrTable = 11
        RasterLayerOrTable = 12
        TerrainLayer = 13
        MapServerLayer = 14
        MapServerSubLayer = 15
        ImageServerLayer = 16
        MosaicLayer = 17
        ''' <summary>
        ''' AnyLayer lets both the table scan and the layer scan in FindCandidateLayersInMap run.
        ''' TableLayer is the only kind that turns the layer scan off.
        ''' </summary>
        AnyLayer = 100
        Unknown = -1
        ' Names part 002 uses, each the value its name stands for.
        Features = FeatureLayer
        VectorLayer = FeatureLayer
        OutputLayer = FeatureLayer
        ExportData = FeatureLayer
        EngineLayer = FeatureLayer
        ExistingLayer = FeatureLayer
        ApFeatureLayer = FeatureLayer
        ApFeatureLayerType = FeatureLayer
        EsriFeatureLayer = FeatureLayer
        ApRasterLayer = RasterLayer
        ApRasterLayerType = RasterLayer
        EsriRasterLayer = RasterLayer
        ApAnnoLayer = CoverageAnnotationLayer
        ApTable = TableLayer
        ApStandAloneTable = TableLayer
        TableView = TableLayer
        ' Names part 005 uses, each the value its name stands for.
        AGT_FEATURECLASS = FeatureLayer
        AnyType = AnyLayer
        ApInputRasterLayer = RasterLayer
        ApInputVectorLayer = FeatureLayer
        ApLayerTypePoint = FeatureLayer : ApLayerTypePolygon = FeatureLayer
        ApLayerTypeRaster = RasterLayer
        ApLayerType_FEATURELAY = FeatureLayer
        ApShapefileLayer = FeatureLayer
        ApVectorLayer = FeatureLayer
        Centroid = FeatureLayer
        CentroidPt = FeatureLayer
        Fc = FeatureLayer
        Feature = FeatureLayer
        FeatureClass = FeatureLayer
        FeatureClassLayer = FeatureLayer
        GeoDataset = AnyLayer
        Geodatabase = AnyLayer
        GridLayer = RasterLayer
        IsFeatureLayer = FeatureLayer
        IsTable = TableLayer
        LAYERTYPE_FEATURECLASS = FeatureLayer
        Lyr = AnyLayer
        PointFeatures = FeatureLayer
        PolygonType = FeatureLayer
        Predefined = AnyLayer
        Raster = RasterLayer
        RasterType = RasterLayer
        SetAtRuntime = AnyLayer
        Terrain = TerrainLayer
        TerrainRst = RasterLayer
        alTypeGrid = RasterLayer
        apFCLayerTargrt = FeatureLayer
        apGeoNetEdge = FeatureLayer : apGeoNetJunction = FeatureLayer
        apLayerFeature = FeatureLayer
        apLayerGrid = RasterLayer
        apLayerRaster = RasterLayer
        apLtFeatureLayer = FeatureLayer
        apLtRasterLayer = RasterLayer
        apLyrTypeFeatureClass = FeatureLayer
        cGeneric = AnyLayer
        eATNone = AnyLayer
        eFCBaseAreaLayer = FeatureLayer
        eFCBaseLineLayer = FeatureLayer
        eFCBasePointFeatureLayer = FeatureLayer
        eFCCentroidLayer = FeatureLayer
        eFeatureLayer = FeatureLayer
        eLayerRaster = RasterLayer
        eRasterDEMLayer = RasterLayer
        eRasterLayer = RasterLayer
        eTable = TableLayer
        ehtCentroid = FeatureLayer
        ehtNone = AnyLayer
        ehtTerrain = TerrainLayer
        exRaster = RasterLayer
        hydUnSpecified = AnyLayer
        keyWord_None = AnyLayer
        keyWord_Polygon = TableLayer
        tLayerFeature = FeatureLayer
        ' Names part 004 uses, each the value its name stands for.
        ExistingOptional = FeatureLayer
        ApLayerTypeAny = AnyLayer : ApTableType = TableLayer : ApUnknown = Unknown : eExistingFeatureLayer = FeatureLayer
        eExistingRasterLayer = RasterLayer : eSWMMLinkXLine = FeatureLayer : FileGDBFeatureclass = FeatureLayer : ImageLayer = RasterLayer
        LT_Temporary = FeatureLayer : None = Unknown : Output = FeatureLayer : RasterCatalog = RasterCatalogLayer
        RasterDataset = RasterLayer : TabularData = TableLayer : Vector = FeatureLayer
        Undefined = Unknown : ALTUnknown = Unknown : AS_PASSED_IN = Unknown : AhUnknown = Unknown
        ApLayerTypeNotDefined = Unknown : ApLayerUndefined = Unknown : ApLayerUnknown = Unknown
        ApUnSpecLayerType = Unknown : ApUndefined = Unknown : ApUnknownLayer = Unknown : ApWorkSpace = Unknown
        ApplyType = Unknown : LyrTypeUndefined = Unknown : N_A_Type = Unknown : SpecialFile = Unknown
        TABLE_VIEW_NONE = Unknown : UndefinedLayer = Unknown : apltNotDefined = Unknown : apltUnknown = Unknown
        atUndefined = Unknown : defINCREMENTAL = Unknown : eLayerTypeUnknown = Unknown : ePRIREFEN_LayerType_Unknown = Unknown
        AH_StreamLine = FeatureLayer : ALTFeatureClass = FeatureLayer : APLYR_TYPE_FEATURE = FeatureLayer : APPolygonLayer = FeatureLayer
        AhFc = FeatureLayer : ApAllFeatureClassType = FeatureLayer : ApEnumFeaLayer = FeatureLayer : ApFeatureClass = FeatureLayer
        ApFeatureDatasetLayer = FeatureLayer : ApGeoDataset = FeatureLayer : ApGeoDatasetLayer = FeatureLayer : ApLayerFeatureClass = FeatureLayer
        ApLayerTypeEdit = FeatureLayer : ApLayerTypeFeature = FeatureLayer : ApLayerTypeGDBFeatureClass = FeatureLayer : ApLayerTypeVector = FeatureLayer
        ApShapefile = FeatureLayer : ApTemplateLayer = FeatureLayer : ApVector = FeatureLayer : ApVectorAll = FeatureLayer
        ArcHydroSchemaLayer = FeatureLayer : Drainage = FeatureLayer : DrainageLine = FeatureLayer : EditLayer = FeatureLayer
        EnumVector = FeatureLayer : ExistingMandatory = FeatureLayer : GNAT = FeatureLayer : GPFeatureLayerString = FeatureLayer
        Geodatabase_FeatureClass = FeatureLayer : INPUTLayer = FeatureLayer : ITEMLayer = FeatureLayer : Junction = FeatureLayer
        Line = FeatureLayer : LineLayer = FeatureLayer : NetworkAndMandatoryLayerType = FeatureLayer : Out = FeatureLayer
        PolygonFeatureLayer = FeatureLayer : Polygon_Layer = FeatureLayer : Point_Layer = FeatureLayer : Stream = FeatureLayer : TopologicalLayer = FeatureLayer
        TypeJunction = FeatureLayer : ZLine3D = FeatureLayer : apFeatLayer = FeatureLayer : apFeature = FeatureLayer
        apGDBFeatureClass = FeatureLayer : apPolyFC = FeatureLayer : apSinksPolygon = FeatureLayer : apltCrossSection = FeatureLayer
        apltFeatureClassInDatabase = FeatureLayer : atFeatureclass = FeatureLayer : eLayerFeature = FeatureLayer : eLayerPolyline = FeatureLayer
        eLayerTypePolygon = FeatureLayer : eModelBasinLayer = FeatureLayer : ePRIREFEN_LayerType_Feature = FeatureLayer : eTmSeriesFeatureClass = FeatureLayer
        esriApLayerGdb = FeatureLayer : esriGeodatabasefc = FeatureLayer : shp_Polyline = FeatureLayer : stPolygonLayer = FeatureLayer
        ALTRasterFileWorkspace = RasterLayer : APLYR_TYPE_RASTER = RasterLayer : AhRasterFile = RasterLayer : ApGridLayerType = RasterLayer
        ApLayerRasterDataset = RasterLayer : ApRasterType = RasterLayer : GRID_DT = RasterLayer : LyrTypeRasterD8FDR = RasterLayer
        apGDBRaster = RasterLayer : apGrid = RasterLayer : apSinkRaster = RasterLayer : eLayerTypeGrid = RasterLayer
        ePRIREFEN_LayerType_Raster = RasterLayer : esriApGridLayer = RasterLayer
        ApGDBTableType = TableLayer : ApLayerTypeTable = TableLayer : DomainLayer = TableLayer : apltXSectionTable = TableLayer
        esriArbitraryTable = TableLayer
        ApDataset = FeatureLayerOrTable
        ' The layers part 004's tools offer as parameters before (or without) their configuration: feature layers.
        AH_GenLayer = FeatureLayer : ApOther = FeatureLayer : ApAHTypeUnspecified = FeatureLayer : ApAHTypeAny = FeatureLayer
        APPLAYER = AnyLayer : ApAnyLayer = AnyLayer
        ApDataContainerIn = AnyLayer : ApEnumLayer = AnyLayer : ApLayer = AnyLayer : ApLayerContent = AnyLayer
        ApLayerTypeAll = AnyLayer : BaseApLayer = AnyLayer : DatLayer = AnyLayer : EOT_ANY_LAYER = AnyLayer
        EOT_DATA_LAYER = AnyLayer : JustLayer = AnyLayer : ParentLayer = AnyLayer : apAnyType = AnyLayer
        eDefaultDataLayer = AnyLayer
        ' Names part 010 uses.
        ApLyrFeatCls = FeatureLayer : ArcHydro = FeatureLayer : eVectorLayer = FeatureLayer
        esriApEditLayer = FeatureLayer : esriApFeatureLayer = FeatureLayer
        eTableView = TableLayer : Table = TableLayer
        ' Names part 013 uses.
        ENUM_FEATURE_LAYER = FeatureLayer
        EnumFeatureLayer = FeatureLayer
        apPoint = FeatureLayer
        ENUM_RASTER_LAYER = RasterLayer
        EnumRasterLayer = RasterLayer
        ENUM_ANY_LAYER = AnyLayer
        apTSTable = TableLayer
        AGSMapServiceLayer = MapServerLayer
        ' Names parts 003, 013, 014, 024 and 025 use (as the build before part 005 had them).
        ATTRIBUTETABLE = TableLayer
        apTypeTable = TableLayer
        LT_ALL = AnyLayer
        apltNone = Unknown
        ApLayerTypeUnknown = Unknown
        kApLayerTypeUnknown = Unknown
        Feature_Class = FeatureLayer
        apLtFeature = FeatureLayer
        iTpFeature = FeatureLayer
        Raster_Layer = RasterLayer
        apLtGridFile = RasterLayer
        TableType = TableLayer
        ApGeoTable = TableLayer
        apLtNonSpatialTable = TableLayer
        iTpTable = TableLayer
        FCp = FeatureLayer
        Rasterp = RasterLayer
        RasterCoverage = RasterLayer
        ' Names part 007 uses, each the value its name stands for.
        AP_FEATURE_LAYER = FeatureLayer : AP_RASTER_LAYER = RasterLayer : APANY_LAYER = AnyLayer : ApFolderType = Unknown
        ApGeometricNetworkType = Unknown : ApGridLayer = RasterLayer : ApLayerType_FeatureLayer = FeatureLayer : ApLayerTypeFeatureDataset = FeatureLayer
        ApLayerTypeStandard = FeatureLayer : apLayGeoDBFC = FeatureLayer : apLtHydrographyLine = FeatureLayer : apLtRaster = RasterLayer
        apLtVector = FeatureLayer : ApNetDatasetExtensionType = Unknown : apOtherLayer = AnyLayer : ApPGNetType = Unknown
        ApRaster = RasterLayer : ApRasterCatalogType = RasterCatalogLayer : ApTableLayer = TableLayer : ApTabularDatasetType = TableLayer
        apTemplate = AnyLayer : ApTINLayerType = TinLayer : apTpRasLayer = RasterLayer : apTpVectLayer = FeatureLayer
        ApTypePolygon = FeatureLayer : ApTypeRaster = RasterLayer : ApTypeRasterLayer = RasterLayer : ApVectorType = FeatureLayer
        CanBeFeatureLayer = FeatureLayer : eFcLayer = FeatureLayer : eGridLayer = RasterLayer : ESRI_FEATURE = FeatureLayer
        FeatureClassType = FeatureLayer : GridCellIntersect = FeatureLayer : LAYER_ANY = AnyLayer : SURFACE_GRID = RasterLayer
        ' Names part 017 uses, each the value its name stands for.
        TypeFeatureClass = FeatureLayer : eFeatureClassLayer = FeatureLayer : ApLayerTypeICPR = FeatureLayer
        LayerOrTable = FeatureLayerOrTable : GeoDatabaseTable = TableLayer : ApLtOther = AnyLayer : eTagOnly = AnyLayer
    End Enum
    ''' <summary>
    ''' Creation rule, stored in intCanCreate as a Short and exposed through CanCreate. Values 0 to
    ''' 11 are distinct, and each later name aliases one of them. Most aliases map to E_CanNotCreate
    ''' (0), E_CanCreateOrAppend (2) or E_CanCreateAndClear (3).
    ''' </summary>
    Public Enum ApLayerCreation
        E_CanNotCreate = 0
        E_CreatedByBIF = 1
        E_CanCreateOrAppend = 2
        E_CanCreateAndClear = 3
        E_CannotExist = 4
        E_CanCreateOrAppendSilent = 5
        E_CanCreateAndClearSilent = 6
        E_CanCreateOrAppendVerbose = 7
        E_CanCreateAndClearVerbose = 8
        E_CanCreateOrAppendVerboseNC = 9
        E_CanCreateAndClearVerboseNC = 10
        E_CannotExistNoCheck = 11
        ' Names part 002 uses: the output layers it makes are created or appended to; FeatureLayer
        ' and AsPolygon add nothing to the value they are combined with (the shape is ShapeType's).
        Optional_ = E_CanCreateOrAppend
        ExistOnDisk = E_CanCreateOrAppend
        AsPoint = E_CanCreateOrAppend
        AddPossible = E_CanCreateOrAppend
        FeatureLayer = E_CanNotCreate
        AsPolygon = E_CanNotCreate
        ' Names part 005 uses, each the value its name stands for.
        ACCESSLayer = E_CanNotCreate
        AVT_DYNSOURCE = E_CanNotCreate
        AllowROverride = E_CanNotCreate
        ApCanCreate = E_CanCreateOrAppend
        ApCanCreateIfNotExist = E_CanCreateOrAppend
        ApIsFromMulti = E_CanNotCreate
        ApIsVectorCOPY = E_CanNotCreate
        ApIsVectorFC = E_CanNotCreate
        ApLayerCreateMustExist = E_CanNotCreate
        ApLayerCreationAlways = E_CanCreateOrAppend
        ApLayerCreation_0 = E_CanNotCreate
        ApLayerCreation_1 = E_CreatedByBIF
        ApLayerCreation_ApplyDefinedSchema = E_CanCreateOrAppend
        ApLayerFromBoth = E_CanNotCreate
        ApLayerFromOutAlg = E_CanNotCreate
        CanCreate = E_CanCreateOrAppend
        CanCreateD = E_CanCreateOrAppend
        CanCreateW = E_CanCreateOrAppend
        CanNotCreate = E_CanNotCreate
        CopyType = E_CanCreateOrAppend
        Create = E_CanCreateOrAppend
        CreateFeatureClass = E_CanCreateOrAppend
        CreateInFeatureDataSet = E_CanCreateOrAppend
        CreateOnDemand = E_CanCreateOrAppend
        Existing = E_CanNotCreate
        FeatureWith1DVinZ = E_CanNotCreate
        ForInputOptional = E_CanNotCreate
        LAYER_CAN_CREATE = E_CanCreateOrAppend
        LAYER_VIEW_NEEDED_TO_CREATE = E_CanCreateOrAppend
        NoCreation = E_CanNotCreate
        NoDuplicates = E_CanCreateAndClear
        None = E_CanNotCreate
        alAutoCreate = E_CanCreateOrAppend
        alCanCreate = E_CanCreateOrAppend
        apCanCreateLoadTo = E_CanCreateOrAppend
        apCreate = E_CanCreateOrAppend
        apCreateFeatureClass = E_CanCreateOrAppend
        apCreateIgnoreExisting = E_CanCreateAndClear
        apLayerCanCreate = E_CanCreateOrAppend
        apLayerCanCreateExist = E_CanCreateOrAppend
        apLayerCanCreateFromGX = E_CanCreateOrAppend
        apLayerCreationExist = E_CanNotCreate
        apLayerFromGDBFD = E_CanNotCreate
        apLayerMustCreate = E_CannotExist
        apLayerNotVisible = E_CanNotCreate
        apLyrCreateInDefaultLocation = E_CanCreateOrAppend
        cLayerCreateFeatureClass = E_CanCreateOrAppend
        eCLDefault = E_CanCreateOrAppend
        eCreateAppend = E_CanCreateOrAppend
        eCreateByDefault = E_CanCreateOrAppend
        eCreateCopy = E_CanCreateAndClear
        eCreateNew = E_CanCreateAndClear
        eCreateUnknown = E_CanNotCreate
        eDefaultLayer = E_CanCreateOrAppend
        eEnterLayerName = E_CanCreateOrAppend
        eFindThenCreate = E_CanCreateOrAppend
        eLCTGenerated = E_CanCreateOrAppend
        eUserCreateLayer = E_CanCreateOrAppend
        eUserCreateVariableLayers = E_CanCreateOrAppend
        ehtLayerBrowseFromMap = E_CanNotCreate
        ehtLayerMakeFromTemplate = E_CanCreateOrAppend
        ehtLayerMakeModelClass = E_CanCreateOrAppend
        exAlways = E_CanCreateAndClear
        exIfNotExists = E_CanCreateOrAppend
        hydCreate = E_CanCreateOrAppend
        lyrIfNameExist = E_CanCreateOrAppend
        lyrMustExist = E_CanNotCreate
        other = E_CanCreateOrAppend
        yes = E_CanCreateOrAppend
        yesAddtoMap = E_CanCreateOrAppend
        ' Names part 004 uses, each the value its name stands for.
        CR_CreateAndUse = E_CanCreateOrAppend : DuringProcess = E_CanCreateOrAppend : No = E_CanNotCreate : [Nothing] = E_CanNotCreate
        ApDontCreate = E_CanNotCreate : ApEnum_Required = E_CanNotCreate : ApEsriDataset = E_CanNotCreate : ApFromParent = E_CanNotCreate
        ApFromView = E_CanNotCreate : ApLayerNoCreate = E_CanNotCreate : ApNotCreateDataset = E_CanCreateOrAppend : ApShapefileorraster = E_CanNotCreate
        DoNotCreate = E_CanNotCreate : EnumUseExisting = E_CanNotCreate : GeoDBFc = E_CanCreateOrAppend : LOAD_FROM_GEODATABASE = E_CanNotCreate
        NeverCreate = E_CanNotCreate : RequiredDrawExisting = E_CanNotCreate : ReturnIfExist = E_CanNotCreate : SELECT_FROM_GEODATABASE = E_CanNotCreate
        apRasterRequired = E_CanNotCreate : eLayerZeroModel = E_CanNotCreate : gridLayer = E_CanNotCreate
        ahUserRequired = E_CanCreateOrAppend : ALCCreate = E_CanCreateOrAppend : APCRTN_TYPE_OUTPUT = E_CanCreateOrAppend : APL_CRE_COPY_OF_RASTER = E_CanCreateOrAppend : AccLyr_GP = E_CanCreateOrAppend
        AddToMapAndGDB = E_CanCreateOrAppend : All = E_CanCreateOrAppend : ApCanCreateAndUpdate = E_CanCreateOrAppend : ApCreateByTemplate = E_CanCreateOrAppend
        ApCreateIfMissing = E_CanCreateOrAppend : ApCreateIfNotExist = E_CanCreateOrAppend : ApCreateLayerFromNone = E_CanCreateOrAppend : ApCreateNew = E_CanCreateOrAppend
        ApCreateQueryLater = E_CanCreateOrAppend : ApCreateTable = E_CanCreateOrAppend : ApCreatedLayer = E_CanCreateOrAppend : ApCreatedOrExistingLayer = E_CanCreateOrAppend
        ApInMemory = E_CanCreateOrAppend : ApLayerCanCreateNotEmpty = E_CanCreateOrAppend : ApLayerCreate = E_CanCreateOrAppend : ApLayerCreationDelayed = E_CanCreateOrAppend
        CreateIfNotExist = E_CanCreateOrAppend : CreateNew = E_CanCreateOrAppend : CreateNewWorkspaceElseException = E_CanCreateOrAppend : CreationNew = E_CanCreateOrAppend
        Delayed = E_CanCreateOrAppend : Derived = E_CanCreateOrAppend : Dup = E_CanCreateOrAppend : EOC_CREATE_NEW = E_CanCreateOrAppend
        GeodatabaseCopy = E_CanCreateOrAppend : MustCreate = E_CanCreateOrAppend : NewLayer = E_CanCreateOrAppend : NotExist = E_CanCreateOrAppend
        OnDemand = E_CanCreateOrAppend : OutPut = E_CanCreateOrAppend : Path_NewNameOnly = E_CanCreateOrAppend : SearchThenCreate = E_CanCreateOrAppend
        apGPOutput = E_CanCreateOrAppend : apLayAsNeeded = E_CanCreateOrAppend : canCreateLayer = E_CanCreateOrAppend : eCreateAppendToOutput = E_CanCreateOrAppend
        eCreateNotExist = E_CanCreateOrAppend : eCreateNotMustExist = E_CanCreateOrAppend : ePRIREFEN_LayerCreation_NewDef = E_CanCreateOrAppend : ePRIREFEN_LayerCreation_NewFC = E_CanCreateOrAppend
        esriApLayerCreationCreate = E_CanCreateOrAppend : esriApYesDependOnFlag = E_CanCreateOrAppend : esriApfFromCopy = E_CanCreateOrAppend : NEW_LAYER = E_CanCreateOrAppend
        ApCreateFromScratch = E_CanCreateAndClear : ApCreateOverwrite = E_CanCreateAndClear : ApLayerCreationOverwrite = E_CanCreateAndClear : ForceCopy = E_CanCreateAndClear
        Overwrite = E_CanCreateAndClear : Recreate = E_CanCreateAndClear : Temporary = E_CanCreateAndClear
        ' Names part 010 uses.
        ApLyrNone = E_CanNotCreate : ApMustExist = E_CanNotCreate
        CreateNotAllowedInteractive = E_CanNotCreate : eOpenAlways = E_CanNotCreate
        eUseExistingLayer = E_CanNotCreate : esriApUseExistingLayer = E_CanNotCreate
        eAppendIfExisting = E_CanCreateOrAppend : eCreateTable = E_CanCreateOrAppend
        CreateTemporary = E_CanCreateAndClear
        ' Names part 013 uses.
        mustexist = E_CanNotCreate
        EnumNeverCreate = E_CanNotCreate
        ApSelectExisting = E_CanNotCreate
        createGeodatabase = E_CanCreateOrAppend
        EnumAlwaysCreate = E_CanCreateAndClear
        ' Names parts 003, 013, 014, 024 and 025 use (as the build before part 005 had them).
        Open_Layer = E_CanNotCreate
        PROMPT_ERROR_IF_NOTALREADY_EXISTS = E_CanNotCreate
        iCreateRequired = E_CanCreateOrAppend
        apLcDefault = E_CanCreateOrAppend
        ApLayerCreationAny = E_CanCreateOrAppend
        CREATE_IF_NOTALREADY_EXISTS = E_CanCreateOrAppend
        Create_FeatureClass = E_CanCreateOrAppend
        iCreateVirtual = E_CanCreateOrAppend
        QNF = E_CanNotCreate
        TryGeodatabase = E_CanNotCreate
        ' Names part 007 uses, each the value its name stands for.
        AP_CREATE_NEW = E_CanCreateOrAppend : AP_CREATE_OR_OPEN = E_CanCreateOrAppend : AP_CREATE_OR_REPLACE = E_CanCreateAndClear : ApCreateByCopy = E_CanCreateOrAppend
        ApCreateByUserSchema = E_CanCreateOrAppend : ApExisting = E_CanNotCreate : apLayCreateDynamic = E_CanCreateOrAppend : ApLayerCreation_Optional = E_CanCreateOrAppend
        ApLayerCreationGDB = E_CanCreateOrAppend : ApLayerPreExist = E_CanNotCreate : apLayerPromptWhenCreate = E_CanCreateOrAppend : ApNew = E_CanCreateOrAppend
        ApPreferedCreate = E_CanCreateOrAppend : apTempLayer = E_CanCreateOrAppend : CopyCloneFromTemplate = E_CanCreateOrAppend : CREATE_NEW = E_CanCreateOrAppend
        layerCacheOnly = E_CanNotCreate : NewTempLayer = E_CanCreateOrAppend
        ' Names part 017 uses, each the value its name stands for.
        eCreateNever = E_CanNotCreate : eNoCreate = E_CanNotCreate : eNotSet = E_CanNotCreate
        eNewGDBFClass = E_CanCreateOrAppend : ApLayerCreationCreateNew = E_CanCreateOrAppend
        Always = E_CanCreateAndClear : eCreateAlways = E_CanCreateAndClear : MAKE_SURE_THERE_FILE_GDB_LAYERDATASET_OVERWRITE = E_CanCreateAndClear
    End Enum
    ' The state FindLayer (part 005) reports for a layer looked up in the map.
    Public Enum ApFindStatus
        ''' <summary>
        ''' NotSet is 0, so a field of this type that was never assigned reads as NotSet.
        ''' </summary>
        NotSet = 0
        Found = 1
        NotFound = 2
    End Enum
    Public Enum ApLocationType
        VectorLocation = 0
        RasterLocation = 1
    End Enum
    Public Enum OtherUnit
        Inch = 0
        Foot = 1
        Mile = 2
        Millimeter = 3
        Centimeter = 4
        Kilometer = 5
        Meter = 6
    End Enum
    ' Name part 007 uses: the kind of default workspace GetLocationType reports for a geodatabase
    ' (ApConfigWork.LocationTypes: 1, a file geodatabase).
    Public Enum ApWorkspaceType
        ApGeodatabaseType = ApConfigWork.LocationTypes.E_FGDB
    End Enum
    ''' <summary>
    ''' Three-state flag used by HasZ and HasM: E_HasNot (0), E_Has (1) and UnDefined (-1). Every
    ''' other name is an alias of one of these three values.
    ''' </summary>
    Public Enum ApHas
        E_HasNot = 0
        E_Has = 1
        ' Names part 004 uses, each the value its name stands for.
        ApHasNo = E_HasNot : apHasNone = E_HasNot : ApNo = E_HasNot : ApNone = E_HasNot
        apUnknown = UnDefined : Disabled = E_HasNot : [Nothing] = E_HasNot : Yes = E_Has
        UnDefined = -1
        ApHas_Off = E_HasNot : ApHas_nothing = E_HasNot : False_ = E_HasNot : HAS_NONE = E_HasNot
        HasNone = E_HasNot : NONE = E_HasNot : No = E_HasNot : eHasNo = E_HasNot
        eNone = E_HasNot : non = E_HasNot
        ApHasTrue = E_Has : ApHasYes = E_Has : ApHas_On = E_Has : ApHas_Yes = E_Has
        Defined = E_Has : eHasYes = E_Has
        AHUnknown = UnDefined : ApDontCare = UnDefined : ApHasAny = UnDefined : ApHasDontCare = UnDefined
        ApHasTypeDoNotCare = UnDefined : ApHasUndefined = UnDefined : ApNotCare = UnDefined : DontCare = UnDefined
        HasNotDefined = UnDefined : NotConstrainedByHas = UnDefined : Unknown = UnDefined : ahDontCare = UnDefined
        apNotSet = UnDefined : eDontCare = UnDefined : eHasNotSpecified = UnDefined : ePRIREFEN_Has_Unknown = UnDefined
        hasUnknown = UnDefined
        ' Names part 013 uses.
        mustexist = E_Has
        EnumHasTrue = E_Has
        notrequired = E_HasNot
        EnumHasDontCare = E_HasNot
        ' Names parts 003, 013, 014, 024 and 025 use (as the build before part 005 had them).
        kApHasNone = E_HasNot
        AH_NONE = E_HasNot
        ' Names part 007 uses, each the value its name stands for.
        AP_FEAT_NO = E_HasNot : APHAS_NONE = E_HasNot : ApHasNothing = E_HasNot : apHasOptional = E_HasNot
        Geometry = E_Has
        ' Name part 017 uses.
        ApHNo = E_HasNot
    End Enum

    ''' <summary>
    ''' Maps a live ILayer to an ApLayerType by testing its interfaces. The Short result converts to
    ''' the enum on return. Values 8, 10, 11, 12 and 16 are never produced by this mapping. An error
    ''' is written to the log only when bit 1 of ProgDebugLevel is set, and the result then stays -1
    ''' (Unknown).
    ''' </summary>
    Private Function GetLayerType(ByVal pLayer As ESRI.ArcGIS.Carto.ILayer) As ApLayerType
        Dim keyType As Short

        keyType = -1
        Try

            ' Select Case True takes the first branch whose test is true, so the order of cases
            ' decides the result for a layer that implements several interfaces. A terrain layer
            ' is kept out of the feature and raster branches so that it reaches case 13.
            Select Case True
                Case TypeOf pLayer Is IFeatureLayer And TypeOf pLayer Is ITerrainLayer = False ' Feature Layer
                    keyType = 0

                Case TypeOf pLayer Is IRasterLayer And TypeOf pLayer Is ITerrainLayer = False ' Raster Layer
                    keyType = 1

                Case TypeOf pLayer Is IRasterCatalogLayer ' Raster Catalog Layer
                    keyType = 2

                Case TypeOf pLayer Is ICoverageAnnotationLayer ' Coverage Annotation Layer
                    keyType = 3

                Case TypeOf pLayer Is ITinLayer ' Tin Layer
                    keyType = 4

                Case TypeOf pLayer Is IGraphicsLayer ' Graphics Layer
                    keyType = 5

                Case TypeOf pLayer Is IGroupLayer ' GroupLayer
                    keyType = 6

                Case TypeOf pLayer Is IMSMapLayer ' IMS Map Layer
                    keyType = 7

                Case TypeOf pLayer Is ICadLayer ' CadLayer
                    keyType = 9

                Case TypeOf pLayer Is ITerrainLayer
                    keyType = 13
                Case TypeOf pLayer Is IMapServerLayer
                    keyType = 14

                Case TypeOf pLayer Is IMapServerSublayer
                    keyType = 15

                Case TypeOf pLayer Is IMosaicLayer
                    keyType = 17

                Case Else
                    keyType = -1

            End Select
        Catch ex As Exception
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log("ApLayer.GetLayerType,-206 " & ex.Message, False)

        End Try
        Return keyType
    End Function

    ''' <summary>
    ''' Sets the defaults every instance starts with: empty field and nested layer collections, an
    ''' empty candidate list, no bound layer or table, any geometry, and no Z or M. It also sets
    ''' AllowNull to False and AllowNullWhenExist to True, and ';' and '=' as the separators that
    ''' ParamSep and KeyValueSep report.
    ''' </summary>
    Public Sub New()
        Try
            cApLayers = New ApLayers
            cFields = New ApFields


            cCandidateLayers = New ApLayers
            mpTable = Nothing
            mpLayer = Nothing
            intShapeType = esriGeometryType.esriGeometryAny
            intHasZ = ApHas.E_HasNot
            intHasM = ApHas.E_HasNot
            ' Because AllowNullWhenExist starts as True, a layer later marked AllowNull gets the
            ' null candidate from FindCandidateLayersInMap even when a layer or table is already
            ' bound.
            Me.AllowNullWhenExist = True
            bAllowNull = False
            mParamSep = ";"

            mKeyValueSep = "="
        Catch ex As Exception
            ApConfigBasic.write2Log("Class_Initialized_Renamed,-234 " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 without touching oXMLMgr. XML output goes through AsXmlNode, UpdateNode or
    ''' ToXMLNode.
    ''' </summary>
    Public Function Save2XML(ByRef oXMLMgr As ApXmlMgr) As Short

        Return 0

    End Function

    ''' <summary>
    ''' UpdateNode and toString_Renamed read the Count of this collection directly, so it is
    ''' expected to hold a collection rather than Nothing.
    ''' </summary>
    Private cFields As ApFields


    Private sName As String
    Private sTagName As String
    Private sAlias As String
    Private sDesc As String


    Private sSubtypeName As String

    ''' <summary>
    ''' Raw storage path. For raster layers the TargetLocation getter may append a trailing
    ''' backslash to this field in place.
    ''' </summary>
    Private sTargetLocation As String
    ''' <summary>
    ''' Feature dataset name. For outputs, the TargetDataset accessors store it after mapping it
    ''' through ApConfigWork.GetXMLMapName.
    ''' </summary>
    Private sTargetDataset As String
    ''' <summary>
    ''' Kept as a Short while LayerType exposes it as ApLayerType. Every ApLayerType value,
    ''' including 100 and -1, fits in a Short.
    ''' </summary>
    Private intLayerType As Short
    Private intShapeType As esriGeometryType

    Private intFeatureType As esriFeatureType
    Private bForInput As Boolean
    ''' <summary>
    ''' Holds an ApLayerCreation value as a Short. It starts at E_CanCreateOrAppend (2), so a layer
    ''' may be created or appended to unless its configuration says otherwise.
    ''' </summary>
    Private intCanCreate As Short = ApLayerCreation.E_CanCreateOrAppend
    Private bAllowNull As Boolean
    Private intHasM As ApHas
    Private intHasZ As ApHas
    Private sLayerKey As String
    ''' <summary>
    ''' Cached XML element. Once it is set, AsXmlNode and ToXMLNode return it instead of building a
    ''' new one.
    ''' </summary>
    Private oXMLNode As XmlNode
    ''' <summary>
    ''' Live bindings. FindCandidateLayersInMap fills the table from a matching map table only while
    ''' it is still Nothing, and pWorkSpace derives its workspace from these two.
    ''' </summary>
    Private mpLayer As ILayer
    Private mpTable As ITable
    ''' <summary>
    ''' FindCandidateLayersInMap adds to this list but never clears it, so repeated scans add onto
    ''' earlier candidates unless CandidateLayers is replaced first.
    ''' </summary>
    Private cCandidateLayers As ApLayers


    Public Property Index() As Integer
        Get
            Return intIndex
        End Get
        Set(value As Integer)
            intIndex = value
        End Set
    End Property
    Private intIndex As Integer = 0

    ''' <summary>
    ''' Name of the layer
    ''' </summary>
    Public Property Name() As String

        Get
            Dim sTemp As String
            sTemp = sName
            ' In VB, comparing Nothing with "" gives True, so an unset sName also falls back to
            ' TagName. TagName is read only when sTagName is set, so TagName's own fallback to
            ' sName cannot loop back into this getter.
            If sTemp = "" Then
                If sTagName IsNot Nothing Then
                    sTemp = TagName
                End If
            End If

            Return sTemp

        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    ''' <summary>
    ''' The location that the layer is stored in
    ''' </summary>
    Public Property TargetLocation() As String

        Get

            ' For raster layers the getter appends a missing trailing backslash and writes it back
            ' into the field. For example, "C:\data\grids" becomes "C:\data\grids\", and later
            ' reads, UpdateNode and Clone all see the slashed form. The default-location marker
            ' and an empty string are left unchanged.
            If Me.LayerType = ApLayerType.RasterLayer Then
                If sTargetLocation <> ApConfigWork.K_DefaultLocation AndAlso sTargetLocation <> "" Then
                    If Not sTargetLocation.EndsWith("\") Then sTargetLocation = sTargetLocation & "\"
                End If
            End If
            Return sTargetLocation


        End Get
        Set(ByVal Value As String)
            sTargetLocation = Value

        End Set
    End Property
    ''' <summary>
    ''' The feature dataset of the layer
    ''' </summary>
    Public Property TargetDataset() As String
        Get
            ' Table layers never keep a feature dataset. The getter blanks the field and returns
            ' "", and the setter drops the value, so LayerType must be set before TargetDataset
            ' for this rule to apply on assignment.
            If Me.LayerType = ApLayerType.TableLayer Then
                sTargetDataset = ""
                Return ""
            End If

            ' For outputs, the stored name goes through ApConfigWork.GetXMLMapName on every read
            ' and is written back, so the mapping is applied again to its own earlier result.
            ' Inputs keep the name exactly as given.
            If sTargetDataset <> "" AndAlso Me.bForInput = False Then
                sTargetDataset = ApConfigWork.GetXMLMapName(sTargetDataset)
            End If
            Return sTargetDataset
        End Get
        Set(ByVal Value As String)
            If Me.LayerType = ApLayerType.TableLayer Then
                sTargetDataset = ""
                Exit Property
            End If

            ' ForInput must already be set when this setter runs for an input's name to stay
            ' unmapped. Clone assigns bForInput before TargetDataset.
            If Me.bForInput = False Then
                sTargetDataset = ApConfigWork.GetXMLMapName(Value)

            Else
                sTargetDataset = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Layer tag name as defined in the mxwdt file
    ''' </summary>
    Public Property TagName() As String

        Get
            ' With no tag set, the getter adopts a non-empty sName and caches it as the tag, so
            ' later changes to Name no longer affect TagName.
            If sTagName Is Nothing Then
                If (sName <> "") Then
                    sTagName = sName
                End If
            End If

            Return sTagName
        End Get
        Set(ByVal Value As String)
            sTagName = Value
        End Set
    End Property
    ''' <summary>
    ''' Alias name of the layer
    ''' </summary>
    Public Property AliasName() As String
        Get
            ' The alias falls back to Name and then to TagName, and the first non-empty result is
            ' stored in sAlias. After one read, the alias stays fixed even if Name changes later.
            ' Name already falls back to TagName, so the second test matters only when Name gives
            ' nothing.
            If sAlias Is Nothing OrElse sAlias = "" Then
                sAlias = Name
            End If
            If sAlias Is Nothing OrElse sAlias = "" Then sAlias = TagName

            Return sAlias
        End Get
        Set(ByVal Value As String)
            sAlias = Value
        End Set
    End Property

    ''' <summary>
    ''' Description of the layer
    ''' </summary>
    Public Property Desc() As String
        Get
            ' The description falls back to AliasName, and through it to Name and TagName. The
            ' result is cached in sDesc, so it too stops following later name changes.
            If sDesc Is Nothing OrElse sDesc = "" Then
                sDesc = AliasName
            End If

            Return sDesc
        End Get
        Set(ByVal Value As String)
            sDesc = Value
        End Set
    End Property


    ''' <summary>
    ''' Type of the layer
    ''' </summary>
    Public Property LayerType() As ApLayerType
        Get
            Return intLayerType
        End Get
        Set(ByVal Value As ApLayerType)
            intLayerType = Value
        End Set
    End Property
    ''' <summary>
    ''' Geometry type of the feature layer
    ''' </summary>
    Public Property ShapeType() As esriGeometryType

        Get
            Return intShapeType
        End Get
        Set(ByVal Value As esriGeometryType)
            intShapeType = Value
        End Set
    End Property

    Public Property FeatureType() As esriFeatureType
        Get
            Return intFeatureType
        End Get
        Set(ByVal Value As esriFeatureType)
            intFeatureType = Value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set collection of fields that the layer contains
    ''' </summary>
    Public Property Fields() As ApFields
        Get
            Return cFields
        End Get
        Set(ByVal Value As ApFields)
            cFields = Value
        End Set

    End Property

    ''' <summary>
    ''' The XMLNode of this layer in the mxddt file
    ''' </summary>
    Public Property XMLNode() As XmlNode
        Get
            Return oXMLNode
        End Get
        Set(ByVal Value As XmlNode)
            oXMLNode = Value
        End Set
    End Property
    ''' <summary>
    '''  Local reference to the actual ILayer object in ArcMap
    ''' </summary>
    Public Property pLayer() As ILayer

        Get
            Return mpLayer
        End Get
        Set(ByVal Value As ILayer)
            mpLayer = Value
        End Set
    End Property
    ''' <summary>
    '''  Local reference to the actual ITable object in ArcMap
    ''' </summary>
    Public Property pTable() As ITable
        Get
            Return mpTable
        End Get
        Set(ByVal Value As ITable)
            mpTable = Value
        End Set

    End Property

    Private mpWorkSpace As IWorkspace
    Public Property pWorkSpace() As IWorkspace
        Get
            Try
                ' The workspace is resolved lazily: from the bound layer when it is valid,
                ' otherwise from the bound table, by reading either one as an IDataset. The result
                ' is cached, so rebinding pLayer or pTable later does not change it unless
                ' pWorkSpace is set again. Any failure is swallowed and leaves Nothing.
                If mpWorkSpace Is Nothing Then
                    If pLayer IsNot Nothing Then
                        ' A layer that is not Valid has no usable data source and is not queried.
                        ' In that case the table branch is not tried either, because pLayer is not
                        ' Nothing.
                        If pLayer.Valid Then
                            Dim pd As IDataset = pLayer
                            mpWorkSpace = pd.Workspace
                        End If
                    ElseIf pTable IsNot Nothing Then
                        Dim pd As IDataset = pTable
                        mpWorkSpace = pd.Workspace
                    End If
                End If
            Catch ex As Exception
            End Try


            Return mpWorkSpace
        End Get
        Set(value As IWorkspace)
            mpWorkSpace = value
        End Set
    End Property
    ''' <summary>
    ''' For inputs use
    ''' </summary>
    Public Property ForInput() As Boolean
        Get
            Return bForInput
        End Get
        Set(ByVal Value As Boolean)
            bForInput = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether BIF can create output
    ''' </summary>
    Public Property CanCreate() As ApLayerCreation

        Get


            Return intCanCreate
        End Get

        Set(ByVal Value As ApLayerCreation)

            intCanCreate = Value


        End Set
    End Property
    ''' <summary>
    ''' A list of possible layers that matches this one
    ''' </summary>
    Public Property CandidateLayers() As ApLayers
        Get
            Return cCandidateLayers
        End Get
        Set(ByVal Value As ApLayers)
            cCandidateLayers = Value

        End Set
    End Property

    ''' <summary>
    ''' Indicates whether this layer is a required layer or is it can be null
    ''' </summary>
    Public Property AllowNull() As Boolean
        Get
            Return bAllowNull
        End Get
        Set(ByVal Value As Boolean)
            bAllowNull = Value
        End Set
    End Property

    ''' <summary>
    ''' Sub type of the feature class
    ''' </summary>
    Public Property SubTypeName() As String
        Get
            Return sSubtypeName
        End Get
        Set(ByVal Value As String)
            sSubtypeName = Value
        End Set
    End Property
    ''' <summary>
    ''' Indication of the data has Z 
    ''' </summary>
    Public Property HasZ() As ApHas
        Get
            Return intHasZ
        End Get
        Set(ByVal Value As ApHas)
            intHasZ = Value
        End Set
    End Property
    ''' <summary>
    ''' Indication of the data has M which is measure
    ''' </summary>
    Public Property HasM() As ApHas
        Get
            Return intHasM
        End Get
        Set(ByVal Value As ApHas)
            intHasM = Value
        End Set
    End Property

    Public Property LayerKey() As String
        Get
            Return sLayerKey
        End Get
        Set(ByVal Value As String)
            sLayerKey = Value
        End Set
    End Property
    Private bAllowNullWhenExist As Boolean
    Public Property AllowNullWhenExist() As Boolean
        Get
            Return bAllowNullWhenExist
        End Get
        Set(ByVal Value As Boolean)
            bAllowNullWhenExist = Value

        End Set
    End Property

    Private cApLayers As ApLayers
    Public Property ApLayers() As ApLayers
        Get
            Return cApLayers
        End Get
        Set(ByVal Value As ApLayers)
            cApLayers = Value
        End Set
    End Property

    ''' <summary>
    ''' Free-form parameter text that GetAdditionalParams parses into key/value pairs, by default
    ''' written as key=value items separated by ';'.
    ''' </summary>
    Private mAdditionalParams As String
    Public Property AdditionalParams() As String
        Get
            Return mAdditionalParams
        End Get
        Set(ByVal value As String)
            mAdditionalParams = value

        End Set
    End Property
    Private mCurrentApLayer As ApLayer
    Public Property CurrentApLayer() As ApLayer
        Get
            Return mCurrentApLayer
        End Get
        Set(ByVal value As ApLayer)
            mCurrentApLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Separators that ParamSep and KeyValueSep report and that Clone copies. GetAdditionalParams
    ''' takes its separators as arguments instead of reading these.
    ''' </summary>
    Private mParamSep As String
    Private mKeyValueSep As String

    Public Property ParamSep() As String
        Get
            Return mParamSep
        End Get
        Set(ByVal value As String)
            mParamSep = value
        End Set
    End Property

    Public Property KeyValueSep() As String
        Get
            Return mKeyValueSep
        End Get
        Set(ByVal value As String)
            mKeyValueSep = value
        End Set
    End Property

    ''' <summary>
    ''' Member names looked up by reflection: ToXMLNode and LoadXMLNode call these methods on nested
    ''' objects by name, and CLSName is read from loaded children. Renaming those members breaks the
    ''' XML round trip.
    ''' </summary>
    Private Const _Name As String = "Name"
    Private Const _CLSNAME As String = "CLSName"
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Public ReadOnly Property FullDataPath() As String
        Get
            Dim sPath As String
            sPath = Me.TargetLocation
            ' Joins location and dataset with exactly one backslash. For example,
            ' "C:\work\out.gdb" and "Hydro" give "C:\work\out.gdb\Hydro". When either part is
            ' blank, the location alone is returned, and it may be Nothing. Both parts come from
            ' getters, so the raster backslash and the output name mapping apply here too.
            If Not sPath Is Nothing AndAlso Trim(sPath) <> "" AndAlso Not Me.TargetDataset Is Nothing AndAlso Trim(Me.TargetDataset) <> "" Then
                sPath = IIf(sPath.EndsWith("\"), sPath & Me.TargetDataset, sPath & "\" & Me.TargetDataset)
            End If
            Return sPath
        End Get
    End Property
    Public ReadOnly Property FullDataPathFC() As String
        Get
            Dim sPath As String
            sPath = Me.FullDataPath
            ' Adds Name to FullDataPath. For example, "C:\shp" and "rivers" give "C:\shp\rivers",
            ' and a feature layer whose DataSourceType is "Shapefile Feature Class" also gets
            ' ".shp", giving "C:\shp\rivers.shp". With no usable location, only the bare Name is
            ' returned.
            If Not sPath Is Nothing AndAlso Trim(sPath) <> "" Then
                sPath = IIf(sPath.EndsWith("\"), sPath & Me.Name, sPath & "\" & Me.Name)
                If Me.pLayer IsNot Nothing Then
                    ' A failure while reading the data source type is ignored, and the path is
                    ' returned without an extension.
                    Try
                        If TypeOf Me.pLayer Is IFeatureLayer Then
                            If CType(Me.pLayer, IFeatureLayer).DataSourceType = "Shapefile Feature Class" Then
                                sPath = sPath & ".shp" 'shp file
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                End If
            Else
                sPath = Me.Name
            End If

            Return sPath
        End Get

    End Property
    ''' <summary>
    ''' Builds a new ApLayer and copies the configuration through the property getters, so fallback
    ''' values such as AliasName, Desc and Name, and a slashed TargetLocation, become stored values
    ''' on the copy. Nested ApLayers and Fields are copied with their own Clone, while pLayer and
    ''' pTable are shared references. XMLNode, CandidateLayers, CurrentApLayer, the cached workspace
    ''' and the parsed parameters are not copied. The copy therefore starts with no XML node and an
    ''' empty candidate list.
    ''' </summary>
    Public Function Clone() As ApLayer
        Dim ApLayer As New ApLayer
        With ApLayer
            .AdditionalParams = Me.AdditionalParams
            .AliasName = Me.AliasName
            .AllowNull = Me.AllowNull
            .AllowNullWhenExist = Me.AllowNullWhenExist
            .ApLayers = Me.ApLayers.Clone
            ' bForInput and LayerType are both set before TargetDataset further down, so the
            ' copy's TargetDataset setter applies the same input flag and table rule as the
            ' source.
            .bForInput = bForInput
            .CanCreate = Me.CanCreate

            .Fields = Me.Fields.Clone()
            .HasM = Me.HasM
            .HasZ = Me.HasZ
            .SubTypeName = Me.SubTypeName
            .LayerKey = Me.LayerKey
            .Index = Me.Index
            .KeyValueSep = Me.KeyValueSep
            .Name = Me.Name
            .ParamSep = Me.ParamSep
            .Desc = Me.Desc
            .LayerType = Me.LayerType
            .FeatureType = Me.FeatureType
            .ShapeType = Me.ShapeType
            .TagName = Me.TagName
            .TargetLocation = Me.TargetLocation
            .TargetDataset = Me.TargetDataset
            .pLayer = Me.pLayer
            .pTable = Me.pTable

        End With

        Clone = ApLayer


    End Function

    ''' <summary>
    ''' Builds a multi-line key=value dump for logs, with each line prefixed by LeadingSpaces. Tag,
    ''' location, dataset, name, alias and description come from the raw fields, so a getter's
    ''' fallback or mapping shows only after that getter has stored it. Under On Error Resume Next,
    ''' a failing statement is skipped and the remaining lines are still appended.
    ''' </summary>
    Public Function toString_Renamed(Optional ByVal LeadingSpaces As String = "") As String
        On Error Resume Next

        toString_Renamed = LeadingSpaces & ApConfigWork.K_TagName & "=" & Me.sTagName & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_TargetLocation & "=" & Me.sTargetLocation & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_TargetDataset & "=" & Me.sTargetDataset & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_Name & "=" & Me.sName & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_Alias & "=" & Me.sAlias & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_Desc & "=" & Me.sDesc & vbCrLf

        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_LayerType & "=" & Me.intLayerType & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_ShapeType & "=" & Me.intShapeType & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_FeatureType & "=" & Me.intFeatureType & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_CanCreate & "=" & Me.intCanCreate & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & "ForInput=" & Me.bForInput & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_SubtypeName & "=" & Me.SubTypeName & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_HasZ & "=" & Me.HasZ & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & ApConfigWork.K_HasM & "=" & Me.HasM & vbCrLf

        toString_Renamed = toString_Renamed & LeadingSpaces & "AllowNullWhenExist=" & Me.AllowNullWhenExist & vbCrLf

        toString_Renamed = toString_Renamed & LeadingSpaces & "pLayer is Nothing=" & (Me.pLayer Is Nothing) & vbCrLf
        toString_Renamed = toString_Renamed & LeadingSpaces & "pTable is Nothing=" & (Me.pTable Is Nothing) & vbCrLf

        toString_Renamed = toString_Renamed & LeadingSpaces & "AdditionalParams=" & Me.AdditionalParams
        ' Fields are numbered from 1 in enumeration order, and each is followed by its own dump
        ' indented two more spaces. Nested ApLayers are dumped last.
        If Me.cFields.Count > 0 Then

            Dim i As Short
            Dim sTemp As String

            For Each oField As ApField In cFields.Values
                i = i + 1
                sTemp = oField.toString_Renamed(LeadingSpaces & "  ")
                toString_Renamed = toString_Renamed & vbCrLf & "  Field" & i & "=" & oField.TagName
                toString_Renamed = toString_Renamed & vbCrLf & sTemp
            Next

        End If


        If Me.ApLayers IsNot Nothing Then
            If Me.ApLayers.Count > 0 Then
                toString_Renamed = toString_Renamed & vbCrLf & Me.ApLayers.toString_Renamed(LeadingSpaces & "  ")
            End If

        End If
    End Function
    ''' <summary>
    ''' Returns the same text as toString_Renamed, using sTab as the indent.
    ''' </summary>
    Public Function ApToString(ByVal sTab As String) As String
        ApToString = Me.toString_Renamed(sTab)
    End Function

    ''' <summary>
    ''' Compares the tagname from the list with the layer name available in ArcMap and returns the pLayer and the type of layer
    ''' </summary>
    Public Function FindCandidateLayersInMap(ByRef pMap As IMap) As ApLayers

        ' Collects candidates in this order: the already bound table, the already bound layer, the
        ' map's standalone tables when the layer type allows tables, the map's layers unless the
        ' type is TableLayer, and a null entry when the layer is optional. Table candidates copy
        ' ForInput and TagName from this object and take their name, alias and workspace path from
        ' the dataset. Any exception is logged, and the candidates gathered up to that point are
        ' still returned.
        Try
            Dim pEnumLayer As IEnumLayer

            Dim pLayerT As ILayer
            Dim pDS As IDataset
            Dim pTableCol As ITableCollection
            Dim pTbl As ITable
            Dim oApLayer As ApLayer


            ' A bound table is offered as a candidate keyed by its dataset name, and its
            ' TargetDataset is set to "".
            If Not (pTable Is Nothing) Then


                pTbl = pTable
                pDS = CType(pTbl, IDataset)
                oApLayer = New ApLayer
                oApLayer.ForInput = Me.ForInput
                oApLayer.AliasName = pDS.Name

                oApLayer.TagName = TagName
                oApLayer.Name = pDS.Name
                oApLayer.TargetLocation = ApConfigWork.GetWorkspacePath(pDS.Workspace, Nothing, "")
                oApLayer.TargetDataset = ""
                oApLayer.pTable = pTbl
                oApLayer.pWorkSpace = pDS.Workspace


                cCandidateLayers.Add(oApLayer, oApLayer.AliasName)

            End If
            If Not pLayer Is Nothing Then
                ' A layer that is already bound goes through Try2AddThisLayer just like each map
                ' layer below.
                Try2AddThisLayer(pLayer)
            End If


            ' Tables are scanned for TableLayer, AnyLayer, FeatureLayerOrTable and
            ' RasterLayerOrTable. For example, a FeatureLayer (0) skips this block, and a
            ' TableLayer (10) skips the layer scan that follows.
            If intLayerType = ApLayerType.TableLayer Or intLayerType = ApLayerType.AnyLayer Or intLayerType = ApLayerType.FeatureLayerOrTable Or intLayerType = ApLayerType.RasterLayerOrTable Then
                pTableCol = pMap
                If pTableCol.TableCount > 0 Then
                    Dim i As Short
                    For i = 0 To pTableCol.TableCount - 1
                        pTbl = pTableCol.Table(i)
                        pDS = CType(pTbl, IDataset)


                        If Not pDS Is Nothing Then
                            oApLayer = New ApLayer
                            oApLayer.ForInput = Me.ForInput
                            oApLayer.AliasName = pDS.Name

                            oApLayer.TagName = TagName
                            oApLayer.Name = pDS.Name
                            oApLayer.TargetLocation = ApConfigWork.GetWorkspacePath(pDS.Workspace, Nothing, "")
                            oApLayer.TargetDataset = ""
                            oApLayer.pTable = pTbl
                            oApLayer.pWorkSpace = pDS.Workspace
                            cCandidateLayers.Add(oApLayer, oApLayer.AliasName)
                            ' A table whose base name matches sName, and whose workspace path
                            ' equals sTargetLocation ignoring case, becomes the bound table. This
                            ' happens only while none is bound yet, so the first match in table
                            ' order wins.
                            If ApConfigWork.HasSameBaseName(pDS.Name, sName) Then ' Compare for old models which used the full name with extension
                                If UCase(oApLayer.TargetLocation) = UCase(Me.sTargetLocation) Then
                                    If Me.pTable Is Nothing Then Me.pTable = pTbl
                                End If
                            End If
                        End If


                    Next


                End If
            End If

            ' Layers(Nothing, True) asks for the map's layers recursively, with no interface
            ' filter, and each layer it returns is handed to Try2AddThisLayer.
            If intLayerType <> ApLayerType.TableLayer AndAlso pMap.LayerCount > 0 Then
                pEnumLayer = pMap.Layers(Nothing, True)

                Dim pGrpLayer As ICompositeLayer

                pLayerT = pEnumLayer.Next
                Dim pSubLayer As ILayer
                While Not pLayerT Is Nothing
                    If TypeOf pLayerT Is IGroupLayer Then 'if the layer is GroupLayer need to check the sub layers
                        pGrpLayer = CType(pLayerT, ICompositeLayer)
                        Dim i As Short
                        ' For a group layer, only its direct children are passed on, and the group
                        ' itself is not.
                        For i = 0 To pGrpLayer.Count - 1
                            pSubLayer = pGrpLayer.Layer(i)

                            Try2AddThisLayer(pSubLayer)

                        Next i
                    Else 'This it the normal flow

                        Try2AddThisLayer(pLayerT)

                    End If

                    pLayerT = pEnumLayer.Next
                End While

            End If

            'Add Nul to candidates if the layer is not a required layer
            If Me.bAllowNull Then
                Dim bTry As Boolean
                ' With AllowNullWhenExist False, the null entry is offered only while neither a
                ' table nor a layer is bound. With it True, which is the constructor default, an
                ' optional layer always gets the null entry.
                If Me.AllowNullWhenExist = False Then
                    If pTable Is Nothing And pLayer Is Nothing Then
                        bTry = True
                    Else
                        bTry = False
                    End If

                Else
                    bTry = True
                End If

                If bTry = True Then

                    ' The null candidate uses ApConfigWork.K_Null as its tag, name, alias and
                    ' collection key, and it carries no layer or table.
                    oApLayer = New ApLayer
                    With oApLayer
                        .TagName = ApConfigWork.K_Null
                        .Name = ApConfigWork.K_Null
                        .AliasName = ApConfigWork.K_Null
                        .ForInput = Me.ForInput
                    End With
                    oApLayer.pLayer = Nothing
                    oApLayer.pTable = Nothing

                    cCandidateLayers.Add(oApLayer, ApConfigWork.K_Null)
                End If
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("FindCandidateLayersInMap,-681 " & ex.ToString)
        End Try

        FindCandidateLayersInMap = Me.cCandidateLayers

    End Function

    ''' <summary>
    ''' Drops the references to the candidate, field and nested layer collections. Any error is
    ''' ignored.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Try
            cCandidateLayers = Nothing
            cFields = Nothing

            cApLayers = Nothing
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Builds this layer's element once. It is a K_LayerNode element whose attributes UpdateNode
    ''' fills, with a K_Fields child holding one element per field and a K_LayersNode child holding
    ''' each nested layer's own AsXmlNode output, built recursively. The element is created in pDoc
    ''' but not attached to it here. Once oXMLNode is set, later calls return it unchanged, so later
    ''' edits reach the XML only through UpdateNode.
    ''' </summary>
    Public Function AsXmlNode(pDoc As XmlDocument) As XmlNode
        Try
            If oXMLNode Is Nothing Then
                Dim pXMLDoc As XmlDocument
                Dim oNewRoot As XmlElement
                pXMLDoc = pDoc
                oNewRoot = pXMLDoc.CreateElement(ApConfigWork.K_LayerNode)
                oXMLNode = oNewRoot
                ' oXMLNode has to be set before UpdateNode runs, because UpdateNode writes onto
                ' that field and returns Nothing when it is empty.
                oXMLNode = UpdateNode()
                ' Fields and nested layers are written only when Fields is not Nothing, because
                ' the nested-layer block sits inside this same test.
                If Not (Fields Is Nothing) Then

                    If Me.Fields.Count > 0 Then
                        Dim oFieldsNode As XmlNode
                        Dim FieldNode2Add As XmlNode
                        oFieldsNode = pXMLDoc.CreateElement(ApConfigWork.K_Fields)
                        oFieldsNode = oNewRoot.AppendChild(oFieldsNode)
                        For Each oField As ApField In Fields.Values
                            FieldNode2Add = oField.XMLNode(pDoc)
                            oFieldsNode.AppendChild(FieldNode2Add)
                        Next oField
                    End If

                    ' Each nested layer builds or reuses its own cached node. AppendChild moves a
                    ' node that already has a parent to this new position.
                    If Not cApLayers Is Nothing AndAlso cApLayers.Count > 0 Then
                        Dim oLayersNode As XmlNode
                        Dim LayerNode2Add As XmlNode
                        oLayersNode = pXMLDoc.CreateElement(ApConfigWork.K_LayersNode)
                        oLayersNode = oNewRoot.AppendChild(oLayersNode)
                        For Each oApLayer As ApLayer In cApLayers.Values
                            LayerNode2Add = oApLayer.AsXmlNode(pDoc)
                            oLayersNode.AppendChild(LayerNode2Add)
                        Next

                    End If

                    If Trim(Me.AdditionalParams) <> "" Then
                        Dim AdditionalParams As XmlElement = pXMLDoc.CreateElement(ApConfigWork.K_AdditionalParams)
                        AdditionalParams.Value = Me.AdditionalParams
                    End If

                End If

            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("AsXmlNode, -966 " & ex.ToString)
        End Try

        AsXmlNode = Me.oXMLNode

        Exit Function


    End Function

    ''' <summary>
    ''' Writes the current settings onto the cached element as attributes named by the ApConfigWork
    ''' keys, then asks each field and nested layer to refresh its own node. Name, tag, alias,
    ''' description and subtype come from the raw fields, without getter fallbacks. Location,
    ''' dataset, HasM, HasZ and AdditionalParams go through getters, with their side effects. Enum
    ''' and Short values reach a String parameter as numbers; for example, a RasterLayer type is
    ''' written as "1".
    ''' </summary>
    Public Function UpdateNode() As XmlNode
        ' oXMLNode must be an XmlElement or Nothing, because this conversion runs before the Try.
        ' With Nothing, no attribute is written and Nothing is returned.
        Dim oNode As XmlElement = oXMLNode
        Try
            If Not oNode Is Nothing Then
                UpdateAttribute(oNode, ApConfigWork.K_Name, Me.sName)


                UpdateAttribute(oNode, ApConfigWork.K_TagName, Me.sTagName)

                UpdateAttribute(oNode, ApConfigWork.K_Alias, Me.sAlias)

                UpdateAttribute(oNode, ApConfigWork.K_Desc, Me.sDesc)

                UpdateAttribute(oNode, ApConfigWork.K_FeatureType, Me.intFeatureType)

                UpdateAttribute(oNode, ApConfigWork.K_ShapeType, Me.intShapeType)
                UpdateAttribute(oNode, ApConfigWork.K_CanCreate, Me.intCanCreate)

                UpdateAttribute(oNode, ApConfigWork.K_LayerType, Me.intLayerType)

                UpdateAttribute(oNode, ApConfigWork.K_TargetLocation, Me.TargetLocation)
                UpdateAttribute(oNode, ApConfigWork.K_TargetDataset, Me.TargetDataset)
                UpdateAttribute(oNode, ApConfigWork.K_SubtypeName, Me.sSubtypeName)
                UpdateAttribute(oNode, ApConfigWork.K_HasM, Me.HasM)
                UpdateAttribute(oNode, ApConfigWork.K_HasZ, Me.HasZ)
                UpdateAttribute(oNode, ApConfigWork.K_AdditionalParams, Me.AdditionalParams)

                ' If cFields is Nothing, the exception is logged and the nested-layer refresh
                ' below is skipped as well.
                If Me.cFields.Count > 0 Then
                    For Each oField As ApField In Me.cFields.Values
                        oField.UpdateNode()
                    Next
                End If

                If Not cApLayers Is Nothing AndAlso cApLayers.Count > 0 Then
                    For Each oApLayer As ApLayer In Me.cApLayers.Values
                        oApLayer.UpdateNode()
                    Next

                End If
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("UpdateNode,-1025 " & ex.Message)
        End Try
        UpdateNode = oNode
    End Function
    ''' <summary>
    ''' Overwrites an existing attribute's value or adds the attribute. Errors are swallowed and
    ''' True is returned either way, so callers cannot tell a failed write from a successful one.
    ''' </summary>
    Private Function UpdateAttribute(pHostingNode As XmlNode, AttributeName As String, AttributeValue As String) As Boolean
        Try
            Dim pAttributeNode As XmlNode = pHostingNode.Attributes().GetNamedItem(AttributeName)
            If pAttributeNode Is Nothing Then
                CType(pHostingNode, XmlElement).SetAttribute(AttributeName, AttributeValue)
            Else
                pAttributeNode.Value = AttributeValue
            End If

        Catch ex As Exception

        End Try
        UpdateAttribute = True

    End Function

    ''' <summary>
    ''' Writes any attribute onto the cached node. It returns True even when there is no node and
    ''' nothing was written, and returns False only when SetAttribute throws.
    ''' </summary>
    Public Function SetTagValue(ByVal sKey As String, ByVal sValue As String) As Boolean
        SetTagValue = True
        Try
            If oXMLNode IsNot Nothing Then

                CType(oXMLNode, XmlElement).SetAttribute(sKey, sValue)
            End If
        Catch ex As Exception
            SetTagValue = False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when there is no node, no such attribute, or an error, so an empty attribute and
    ''' a missing one read the same.
    ''' </summary>
    Public Function GetTagValue(ByVal sKey As String) As String
        GetTagValue = ""
        Try


            If oXMLNode IsNot Nothing Then
                Dim oAtt As XmlAttribute = oXMLNode.Attributes.GetNamedItem(sKey)
                If oAtt IsNot Nothing Then
                    GetTagValue = oAtt.Value
                    If GetTagValue = "" Then
                        GetTagValue = oAtt.Value
                    End If
                End If
            End If
        Catch ex As Exception
            GetTagValue = ""
        End Try
    End Function

    ''' <summary>
    ''' Binds directly through ApUtilsGen instead of building candidates. With bTable it looks up a
    ''' standalone table named Name; otherwise it looks up a layer whose dataset name is Name, or
    ''' AliasName when Name is empty. Name already falls back to TagName, so AliasName is used only
    ''' when both are empty. The result overwrites pTable or pLayer even when nothing is found, and
    ''' the return value says whether the binding is now set.
    ''' </summary>
    Public Function FindpLayerInMap(pMap As IMap, pUtils As ApUtilsGen, Optional ByVal ByName As String = "Name", Optional ByVal bTable As Boolean = False) As Boolean

        If bTable = True Then
            pTable = pUtils.GetpTable(pMap, Me.Name, esriDatasetType.esriDTTable, "")
            FindpLayerInMap = Not pTable Is Nothing
        Else

            If Name <> "" Then
                pLayer = pUtils.GetpLayerByDatasetName(pMap, Me.Name, "")
            Else
                pLayer = pUtils.GetpLayerByDatasetName(pMap, Me.AliasName, "")
            End If

            FindpLayerInMap = Not pLayer Is Nothing
        End If
    End Function


    ''' <summary>
    ''' Cache of the parsed AdditionalParams, built by GetAdditionalParams. Changing
    ''' AdditionalParams does not reset it.
    ''' </summary>
    Dim mdParams As dCollection
    ''' <summary>
    ''' Parses a parameter string into key/value pairs; for example, "Cell=30;Units=m" gives Cell →
    ''' "30" and Units → "m". The parse runs on the first call or when bRecalculate is True. Any
    ''' other call returns the cached collection and ignores its arguments. sParams defaults to
    ''' AdditionalParams, and empty separators fall back to ';' and '='.
    ''' </summary>
    Public Function GetAdditionalParams(Optional ByVal sParams As String = "", Optional ByVal ParameterSep As String = ";", Optional ByVal KeyValueSep As String = "=", Optional ByVal bRecalculate As Boolean = False) As dCollection
        On Error Resume Next

        If mdParams Is Nothing OrElse bRecalculate Then
            mdParams = New dCollection
            If sParams = "" Then sParams = Me.AdditionalParams
            If Trim(sParams) <> "" Then
                If ParameterSep = "" Then ParameterSep = ";"
                If KeyValueSep = "" Then KeyValueSep = "="
                Dim sArray() As String
                ' Split treats each character of the separator string as a separator of its own,
                ' so passing ";," splits on both semicolons and commas.
                sArray = sParams.Split(ParameterSep.ToCharArray)
                If Not sArray Is Nothing AndAlso sArray.Length > 0 Then

                    Dim i As Short
                    Dim aParamSet() As String, sTemp As String
                    For i = 0 To sArray.Length - 1
                        sTemp = sArray(i)
                        If Trim(sTemp) <> "" Then
                            ' Only items that split into exactly two parts are kept, so "a=b=c"
                            ' and "flag" are dropped. Keys and values are not trimmed, so " Cell =
                            ' 30" stores the key " Cell " with the value " 30".
                            aParamSet = sTemp.Split(KeyValueSep.ToCharArray)

                            If Not aParamSet Is Nothing Then
                                ' Add takes the value first and the key second. Any error raised
                                ' while adding is passed over by On Error Resume Next, and parsing
                                ' goes on with the next item.
                                If aParamSet.Length = 2 Then mdParams.Add(aParamSet(1), aParamSet(0))

                            End If

                        End If


                    Next

                End If


            End If

        End If

        GetAdditionalParams = mdParams

    End Function

    ''' <summary>
    ''' Bits of ToXMLSaveTypeIn choose what is written: 1 for public properties, 2 for public fields
    ''' and 4 for nested objects. For example, 3 writes only scalar values. Scalar members become
    ''' attributes named after the member. A non-empty nested object with its own ToXMLNode method
    ''' is asked to add itself under this element, using the same flags. Reading properties runs
    ''' their getters, so name fallbacks, path slashes and the workspace lookup get cached as a side
    ''' effect.
    ''' </summary>
    Public Function ToXMLNode(ByRef pXMLDoc As System.Xml.XmlDocument, pNodeParent As XmlNode, Optional ByVal ToXMLSaveTypeIn As Integer = 7) As XmlNode
        'Turns this object into an XML node; pXMLDoc will then have a complete structure of the object
        'The saving method depends on ToXMLSaveTypeIn, by default saving is a full implementation


        Dim sDataSet As String = ""
        Dim oValue As Object = Nothing

        Try
            ' A cached node is returned at once and is not attached to pNodeParent.
            If Not oXMLNode Is Nothing Then Return oXMLNode


            'create node of each object
            Dim pChildNodeObject As XmlElement = pXMLDoc.CreateElement(Me.GetType.Name)
            Try


                '-> Get the myClassType not the Generic one
                Dim mMemberList() As MemberInfo
                Dim mMember As MemberInfo
                Dim sName As String
                Dim mMemberType As MemberTypes
                ' GetMembers without binding flags lists only public members, so private fields
                ' such as sName are never written. A member whose reading throws is skipped by the
                ' inner Try.
                mMemberList = Me.GetType.GetMembers()
                Me.GetType()
                Dim bIsAttribute As Boolean
                For Each mMember In mMemberList

                    sName = mMember.Name
                    mMemberType = mMember.MemberType
                    If mMemberType = MemberTypes.Property Or mMemberType = MemberTypes.Field Then
                        sDataSet = ""
                        oValue = Nothing
                        bIsAttribute = False

                        Try
                            If mMemberType = MemberTypes.Property Then
                                If (ToXMLSaveTypeIn And 1) = 1 Then
                                    oValue = Me.GetType.GetProperty(sName).GetValue(Me, Nothing)
                                    bIsAttribute = True
                                End If

                            ElseIf mMemberType = MemberTypes.Field Then
                                If (ToXMLSaveTypeIn And 2) = 2 Then
                                    oValue = Me.GetType.GetField(sName).GetValue(Me)
                                    bIsAttribute = True
                                End If
                            End If

                            ' sDataSet is reset to "" for each member, and whatever it holds after
                            ' IsTypeObject has seen the value is what gets written as the
                            ' attribute text.
                            If ApConfigBasic.IsTypeObject(oValue, sDataSet) Then
                                'the type is an object so 
                                If (ToXMLSaveTypeIn And 4) = 4 Then
                                    'Only if save all objects or only objects included in the XMLField
                                    'Check if the object is empty and do not save to xml 
                                    If oValue IsNot Nothing Then
                                        Dim bSaveNode As Boolean = True
                                        ' An object exposing a Count property that reads 0, such
                                        ' as an empty field collection, is left out of the XML.
                                        Dim iCount As PropertyInfo = oValue.GetType().GetProperty("Count")
                                        If Not iCount Is Nothing Then
                                            If CInt(iCount.GetValue(oValue, Nothing)) = 0 Then bSaveNode = False


                                        End If
                                        If bSaveNode = True Then
                                            Dim ObjectMemberGetInfo As MethodInfo
                                            Dim objectMemberParameters() As Object = {Nothing, Nothing, Nothing}

                                            ToXMLNode = pChildNodeObject
                                            ObjectMemberGetInfo = oValue.GetType().GetMethod(_ToXMLNode)
                                            If Not ObjectMemberGetInfo Is Nothing Then
                                                objectMemberParameters(0) = pXMLDoc
                                                objectMemberParameters(1) = ToXMLNode
                                                objectMemberParameters(2) = ToXMLSaveTypeIn

                                                ' The nested object receives the document, this
                                                ' element as its parent, and the same flags.
                                                ObjectMemberGetInfo.Invoke(oValue, BindingFlags.Instance, Nothing, objectMemberParameters, Nothing)

                                            End If

                                        End If

                                    End If

                                End If

                            Else
                                If bIsAttribute = True Then
                                    'The type is anything but an object
                                    Dim atNode As XmlAttribute = pXMLDoc.CreateAttribute(sName)
                                    atNode.Value = sDataSet
                                    pChildNodeObject.Attributes.Append(atNode)
                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    End If

                Next

            Catch ex As Exception
                ApConfigBasic.write2Log("ToXMLNode,-1251 " & ex.ToString, False)
            End Try
            'or for normal entities use the return
            ToXMLNode = pChildNodeObject
            ' Without a parent, the element becomes the document's root. XmlDocument allows only
            ' one root element, so on a document that already has one, AppendChild throws, and the
            ' outer Catch logs it and returns Nothing.
            If pNodeParent IsNot Nothing Then
                pNodeParent.AppendChild(pChildNodeObject)
            Else
                pXMLDoc.AppendChild(pChildNodeObject)
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("ToXMLNode,-1263 " & ex.ToString, False)
            ToXMLNode = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reverses ToXMLNode. Each attribute is matched by name to a writable public property, or to a
    ''' public field when no property of that name exists, and its text is converted according to
    ''' the target type's name. Each child element becomes an object of the type it names, is loaded
    ''' recursively, and is assigned to the property named by its CLSName. Conversion errors are
    ''' swallowed per attribute and per child, so a bad value leaves the current one in place. Only
    ''' a failure outside the loops, such as a Nothing pNode, makes the method return False.
    ''' </summary>
    Public Function LoadXMLNode(pNode As XmlNode) As Boolean
        Dim oattribute As XmlAttribute
        Dim AplayerProperty As PropertyInfo
        Dim AplayerField As FieldInfo
        Dim z(0) As Object
        Dim aa(0) As Integer
        Dim x As Type
        Dim oChildNode As XmlNode
        Try
            x = Me.GetType()
            For Each oattribute In pNode.Attributes
                Try
                    ' GetProperty without flags is case-sensitive, so an attribute named "name"
                    ' does not reach the Name property.
                    AplayerProperty = Me.GetType().GetProperty(oattribute.Name)
                    z(0) = oattribute.Value
                    If Not AplayerProperty Is Nothing Then
                        If AplayerProperty.CanWrite = True Then
                            Try
                                Select Case AplayerProperty.PropertyType.Name
                                    Case "Object"
                                        x.InvokeMember(oattribute.Name, BindingFlags.SetProperty, Nothing, Me, z, Nothing)
                                    Case "String"
                                        AplayerProperty.SetValue(Me, oattribute.Value, Nothing)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        ' CInt rounds decimal text to the nearest even integer, so
                                        ' "2.5" gives 2 and "3.5" gives 4. Non-numeric text
                                        ' throws, and the property keeps its value.
                                        AplayerProperty.SetValue(Me, CInt(oattribute.Value), Nothing)
                                    Case "Single"
                                        AplayerProperty.SetValue(Me, CSng(oattribute.Value), Nothing)
                                    Case "Double", "Decimal"
                                        AplayerProperty.SetValue(Me, CDbl(oattribute.Value), Nothing)
                                    Case "DateTime"
                                        AplayerProperty.SetValue(Me, CDate(oattribute.Value), Nothing)
                                    Case "Boolean"
                                        AplayerProperty.SetValue(Me, CBool(oattribute.Value), Nothing)
                                    Case Else
                                        ' Enum.Parse accepts a member name or its number,
                                        ' case-sensitively. "RasterLayer", any alias with the same
                                        ' value, or "1" all set LayerType to 1.
                                        If AplayerProperty.PropertyType.IsEnum Then
                                            AplayerProperty.SetValue(Me, [Enum].Parse(AplayerProperty.PropertyType, oattribute.Value), Nothing)
                                        Else
                                            AplayerProperty.SetValue(Me, oattribute.Value, Nothing)
                                        End If
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                        ' Once a property of that name exists, writable or not, the attribute is
                        ' finished. Read-only properties that ToXMLNode writes, such as
                        ' FullDataPath, are therefore passed over on load.
                        Continue For
                    End If

                    ' GetField without flags finds only public fields, so the private backing
                    ' fields are never filled from XML.
                    AplayerField = Me.GetType().GetField(oattribute.Name)
                    If Not AplayerField Is Nothing Then
                        Try
                            Select Case AplayerField.FieldType.Name
                                Case "Object"
                                    x.InvokeMember(oattribute.Name, BindingFlags.SetField, Nothing, Me, z, Nothing)
                                Case "String"
                                    AplayerField.SetValue(Me, oattribute.Value)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    AplayerField.SetValue(Me, CInt(oattribute.Value))
                                Case "Single"
                                    AplayerField.SetValue(Me, CSng(oattribute.Value))
                                Case "Double", "Decimal"
                                    AplayerField.SetValue(Me, CDbl(oattribute.Value))
                                Case "DateTime"
                                    AplayerField.SetValue(Me, CDate(oattribute.Value))
                                Case "Boolean"
                                    AplayerField.SetValue(Me, CBool(oattribute.Value))
                                Case Else
                                    AplayerField.SetValue(Me, oattribute.Value)
                            End Select
                        Catch ex As Exception

                        End Try

                    End If

                Catch ex As Exception
                End Try

            Next
            If pNode.HasChildNodes = True Then
                Dim obj As Object
                Dim oMethodInfo As MethodInfo
                For Each oChildNode In pNode.ChildNodes
                    Try

                        Try
                            ' The element name is first tried as a type name exactly as written,
                            ' then with ApConfigBasic.GetAppNameBase and a dot in front.
                            ' Type.GetType returns Nothing for an unknown name, CreateInstance
                            ' then throws, and that moves the lookup on to the prefixed form.
                            obj = System.Activator.CreateInstance(System.Type.GetType(oChildNode.Name))
                        Catch ex As Exception
                            obj = System.Activator.CreateInstance(System.Type.GetType(ApConfigBasic.GetAppNameBase & "." & oChildNode.Name))
                        End Try
                        If Not obj Is Nothing Then
                            ' An object without a public LoadXMLNode method is created and then
                            ' dropped.
                            oMethodInfo = obj.GetType().GetMethod(_LoadXMLNode)
                            If Not oMethodInfo Is Nothing Then
                                z(0) = oChildNode
                                oMethodInfo.Invoke(obj, BindingFlags.Instance, Nothing, z, Nothing)
                                Dim pProp As PropertyInfo
                                ' CLSName names the property of this ApLayer that receives the
                                ' loaded object. Without it, or without a matching property, the
                                ' object is discarded.
                                pProp = obj.GetType().GetProperty(_CLSNAME)
                                If Not pProp Is Nothing Then
                                    Dim sClsName As String
                                    sClsName = CStr(pProp.GetValue(obj, Nothing))
                                    pProp = Me.GetType().GetProperty(sClsName)
                                    If Not pProp Is Nothing Then
                                        z(0) = obj
                                        ' InvokeMember with SetProperty assigns through the
                                        ' property setter; for example, if CLSName returns
                                        ' "Fields", the loaded object replaces the Fields
                                        ' collection.
                                        x.InvokeMember(sClsName, BindingFlags.SetProperty, Nothing, Me, z, Nothing)

                                    End If

                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                Next

            End If

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
End Namespace
