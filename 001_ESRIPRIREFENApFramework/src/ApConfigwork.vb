' Holds the framework's shared settings and the helpers built on them. These include enum keys,
' XML tag names, default names for the unique-ID table, lazily resolved references to the program
' manager, application, editor and map document folder, and small geodatabase routines for
' workspace paths, qualified dataset names, attribute indexes and feature extents. Every member
' declared in ApConfigWork is Shared, so each value exists once per process and every caller sees
' the same one. pApp, pApUtilsGen and MXDPath read through pApProgMgr, so pApProgMgr must be set
' before any of them is first read. The extent helpers form a chain: the feature class overload
' opens a cursor, the cursor overload drains it into a list, and the list overload computes the
' box. ApError is a COM-visible Exception that carries the framework's error messages.
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices



Namespace ESRI.PRIREFEN.ApFramework
    ''' AP Framework Specific Config Definitions ''' 
    Public Class ApConfigWork
        Inherits ApConfigG



#Region "Defintions"
        '*****************************************************


        ''' Constants ''' 
        '*****************************************************
        Public Enum FrameWorkReturns
            ''' <summary>
            ''' Numbers the two items a layer lookup hands back: the layer collection (0) and the
            ''' error object (1). ApFunctionsResults takes its values from these members, so
            ''' renumbering one enum renumbers both.
            ''' </summary>
            ApLayers = 0
            ApErrorObj = 1
        End Enum

        ' Names part 007 uses: the keys of GetApLayersByCollection's result (the layers, the error).
        Public Enum ApFunctionsResults
            apFunctionsResultsApLayers = FrameWorkReturns.ApLayers
            apFunctionsResultsApError = FrameWorkReturns.ApErrorObj
        End Enum

        ''' <summary>
        ''' Each member matches by name a C_ field or constant declared further down
        ''' (C_HYDROIDTABLENAME, C_LAYERKEYTABLENAME, C_QT, C_OTHERS, C_DATAPATH), numbered 0 to 4
        ''' in that order.
        ''' </summary>
        Public Enum ApProgConstants
            E_HYDROIDTABLENAME = 0
            E_LAYERKEYTABLENAME = 1

            ''' <summary>
            ''' E_QT pairs with C_QT, the single-quote constant, and E_DATAPATH pairs with the
            ''' "DATAPATH" constant.
            ''' </summary>
            E_QT = 2
            E_OTHERS = 3
            E_DATAPATH = 4
            ' Names part 004 uses.
            LookupKey = E_LAYERKEYTABLENAME : IdfMapUniqueID = E_HYDROIDTABLENAME
        End Enum

        ''' <summary>
        ''' Numbering starts at 20000 and the unlisted members count up from it:
        ''' E_IncorrectArguments is 20001, E_IncorrectFieldDefinition 20002, E_GeneralFailure 20003
        ''' and E_OtherInputFormError 20004. Inserting a member in the middle shifts every number
        ''' after it.
        ''' </summary>
        Public Enum ApErrors
            E_OperationCancelled = 20000
            E_IncorrectArguments
            E_IncorrectFieldDefinition
            E_GeneralFailure

            E_OtherInputFormError
        End Enum
        ' Part 025's names: the number a cancelled form's error carries, and the verify setting
        ' of a layer form (0 checks the layers and shows the form only when one is missing; 1
        ' shows the form, filled with the defaults).
        Public Enum ApErrorNumber
            K_ERROR_CANCEL = ApErrors.E_OperationCancelled
        End Enum
        Public Enum ApVerify
            VerifyOnly = 0
            StartWithDefaults = 1
        End Enum
        ' Kinds of default workspace read from ProgParams/LocationType (VECTOR, RASTER): 0 a
        ' personal geodatabase (.mdb), 1 a file geodatabase (.gdb).
        Public Enum LocationTypes
            E_PGDB = 0
            E_FGDB = 1
        End Enum
        ' The Boolean values part 005 writes as numbers (ApField.AllowNull).
        Public Enum ApInt2bool
            no = 0
            yes = 1
        End Enum
        ''' <summary>
        ''' E_Version is 0 and the E_ keys run from 101 to 157 with no gaps. K_VectorCatalog_NotDef,
        ''' E_UniqueIdTable, E_LayerKeyTable and E_DebugLevel are set by hand to 158 to 161. Every
        ''' other member equals one of these, so most values here are shared by many names.
        ''' </summary>
        Enum ApKeyConstants
            E_Version = 0

            ''' <summary>
            ''' From here the values are implicit, so E_HelpTopic is 102, E_MapName 103 and so on up
            ''' to E_ForInput at 151. Inserting a member shifts all of them and, with them, every
            ''' alias defined from them.
            ''' </summary>
            E_Title = 101
            E_HelpTopic = 102
            E_MapName = 103
            E_DefaultLocation = 104
            E_Verify = 105
            E_VectorLocation = 106
            E_RasterLocation = 107
            E_RootNodeName = 108
            E_TemplateView = 109
            E_ProgParams = 110
            E_MapViews = 111
            E_LayersNode = 112
            E_LayerNode = 113
            E_Fields = 114
            E_Field = 115
            E_TargetLocation = 116
            E_TargetDataset = 117

            E_TagName = 118
            E_Name = 119
            E_Alias = 120
            E_Desc = 121
            E_LayerType = 122
            E_FeatureType = 123
            E_ShapeType = 124
            E_CanCreate = 125
            E_Type = 126
            E_FieldWidth = 127
            E_Decimals = 128
            E_AllowNull = 129
            E_Null = 130

            E_ConfigNodeName = 131
            E_DefaultNodeName = 132
            E_ApFunctions = 133
            E_ApFunction = 134
            E_HelpFileName = 135
            E_SchemaDatabaseLocation = 136
            E_DllPath = 137

            E_DomainName = 138
            E_SubtypeName = 139
            E_HasZ = 140
            E_HasM = 141
            E_LayerKeys = 142
            E_LayerKey = 143
            E_Value = 144

            E_UserForm = 145
            E_UserFormdParams = 146
            E_FORMICON = 147
            E_FORMBGCOLOR = 148
            E_ADDITONALPARAMS = 149
            E_Required = 150
            E_ForInput = 151

            '' on parforms ''
            E_Char2Pixel = 152
            E_Gap = 153
            E_MinLabelWidth = 154
            E_MinInputWidth = 155
            E_nCols = 156
            E_UseDesc = 157
            ' Names part 002 uses: the dialog keys of its generic input form, the root and
            ' default node names, and the unique ID table names (E_UniqueIdTable, E_LayerKeyTable).
            K_GenericName = E_UseDesc
            ''' <summary>
            ''' Because many names share one value, Enum.ToString or Enum.GetName on such a value
            ''' may return any of the names that share it. Code should compare values, not names.
            ''' For example, K_GenericTitle, SCB_TOOLNAME and kTitle are all 101.
            ''' </summary>
            K_GenericTitle = E_Title
            K_GenericHelpFile = E_HelpFileName
            K_GenericHelpTopic = E_HelpTopic
            K_GenericVerify = E_Verify
            K_GenericMapName = E_MapName
            K_GenericConfigNodeName = E_ConfigNodeName
            K_GenericNumberColumns = E_nCols
            K_GenericGapSize = E_Gap
            K_GenericMinLabelWidth = E_MinLabelWidth
            K_GenericMinInputWidth = E_MinInputWidth
            K_GenericCharacter2Width = E_Char2Pixel
            PROJECTNAMES = E_RootNodeName
            key_ResN_DefaultConfig1 = E_DefaultNodeName
            ''' <summary>
            ''' These fixed numbers (158, 159, 160, and 161 for E_DebugLevel below) sit just above
            ''' E_UseDesc (157). A new independent key needs a number not yet used in this enum;
            ''' otherwise it becomes an alias of an existing key without any warning.
            ''' </summary>
            K_VectorCatalog_NotDef = 158
            E_UniqueIdTable = 159
            E_LayerKeyTable = 160
            ''' <summary>
            ''' ApPath_Key through K_StrLayersKey all equal 159, and the four names after them all
            ''' equal 160. Each group is interchangeable wherever the enum value is passed or
            ''' compared.
            ''' </summary>
            ApPath_Key = E_UniqueIdTable
            ProgworkKeyword = E_UniqueIdTable
            cnstAppUniqueIdTableKey = E_UniqueIdTable
            K_StrLayersKey = E_UniqueIdTable
            ApUidConfig_Key = E_LayerKeyTable
            UniqueidKeyword = E_LayerKeyTable
            cnstAppUniqueIdTableHydroidTrackerName = E_LayerKeyTable
            K_StrLayersValue = E_LayerKeyTable


            ' Names part 005 uses, each the key its name stands for.
            AP_KEY_HELPDIR = E_DllPath
            ''' <summary>
            ''' All eight names in this run equal E_DllPath (137), whatever their names suggest, so
            ''' a value stored under any of them is read back under all of them.
            ''' </summary>
            C_APK_HELPFILEINIDIR = E_DllPath
            K_HelpPath = E_DllPath
            ParamsRootFolder = E_DllPath
            ap_ProgParam_HelpPath = E_DllPath
            kAhKeyFolderHelp = E_DllPath
            ApProgramConfig_ProgramPath = E_DllPath
            ApToolboxDocPath = E_DllPath
            EN_CONFIGNODE = E_ConfigNodeName
            apKeyConstantsXMLFile = E_ConfigNodeName
            eXMLSubname = E_ConfigNodeName
            resKeyXMLPath = E_ConfigNodeName
            EN_HELPFILE = E_HelpFileName
            EN_HELPFILE_GLOBAL = E_HelpFileName
            apKeyConstantsHelpFile = E_HelpFileName
            eHelpFileName = E_HelpFileName
            resKeyHelpFile = E_HelpFileName
            ''' <summary>
            ''' EN_INPUTLAYER and resKeySbElement are the tag-name key (118). EN_MODE and the three
            ''' names after it are the verify key (105).
            ''' </summary>
            EN_INPUTLAYER = E_TagName
            resKeySbElement = E_TagName
            EN_MODE = E_Verify
            resKeyHelpContext = E_Verify
            apKeyConstantsWPPort = E_Verify
            eInputCollection = E_Verify
            EN_TITLE = E_Title
            apKeyConstantsFunctionDesc = E_Title
            eBannerTitle = E_Title
            resFormCaptionParamNote = E_Title
            apKeyConstantsWPSMap = E_MapName
            eMapName = E_MapName
            eHelpTopic = E_HelpTopic
            resKeySbProgram = E_HelpTopic
            ' Names part 010 uses: the keys of the layer form's parameters (title, help file, help topic, verify, map, configuration node) and the message of a cancelled operation's error.
            SCB_TOOLNAME = E_Title : ap_KeyCaption = E_Title : cApKey_Caption = E_Title
            eGRESREQCALLER_TITLE = E_Title : ApLayersTitle = E_Title : apSwMdiCaption = E_Title
            titleString = E_Title : FORM_CAPTION = E_Title : eKeyFormTitle = E_Title
            SCB_HELPTOOL = E_HelpFileName : ap_KeyHelpFile = E_HelpFileName
            cApKey_HelpFile = E_HelpFileName : eGRESREQHELPFILELOCATION = E_HelpFileName
            HelpFilename = E_HelpFileName : apHelpFile = E_HelpFileName
            helpFilePath = E_HelpFileName : FORM_HELP_FILE = E_HelpFileName
            eKeyFormhelpFile = E_HelpFileName : SCB_HELPTOOLTOPIC = E_HelpTopic
            ap_KeyHelpTopic = E_HelpTopic : cApKey_HelpTopic = E_HelpTopic
            eGRESREQHELPTOPIC = E_HelpTopic : HelpTopic = E_HelpTopic : apHelpTopic = E_HelpTopic
            FORM_HELP_TOPIC = E_HelpTopic : eKeyFormhelpTopic = E_HelpTopic
            SCB_USEXMLNAME = E_Verify : ap_KeyNumberOfFeaturesAllowed = E_Verify
            cApKey_NumberOfLayers = E_Verify : eGRESREQSILENT = E_Verify
            SelectMultipleApLayers = E_Verify : apHelpContext = E_Verify : minLayers = E_Verify
            FORM_MULTI_LAYER_SELECT = E_Verify : eKeyFormhelpCommand = E_Verify
            SCB_WORKINGMAP = E_MapName : ap_KeyTitle = E_MapName : cApKey_Map = E_MapName
            eGRESREQDOCUMENT = E_MapName : MapName = E_MapName : apGroupName = E_MapName
            obuName = E_MapName : FORM_MAP_NAME = E_MapName : eKeyFormMapName = E_MapName
            SCB_ACTIVEXMLFILE = E_ConfigNodeName : ap_KeyXMLFile = E_ConfigNodeName
            cApKey_NodeXmlSettings = E_ConfigNodeName
            eGRESREQFRAMEWORKCONFIG = E_ConfigNodeName : UsedToFindConfigNode = E_ConfigNodeName
            apActiveNode = E_ConfigNodeName : configXml = E_ConfigNodeName
            FORM_XML_CONFIG_NAME = E_ConfigNodeName : eKeyFormConfigFileName = E_ConfigNodeName
            ''' <summary>
            ''' This member takes 20000 from ApErrors rather than a key number. It is the only value
            ''' in this enum outside 0 to 161, so it cannot collide with a key.
            ''' </summary>
            defaultOperationCancelledMsg = ApErrors.E_OperationCancelled
            ' Names part 004 uses (the keys the shared ApConfig/ApConfigGP pieces it compiles read).
            UNIQUEIDTABLE = E_UniqueIdTable : UNIQUEIDKEYSTABLE = E_LayerKeyTable : LAYERKEYTABLE = E_LayerKeyTable
            ''' <summary>
            ''' ApUniqueIDTableLoc and K_BadFileName equal 158, K_VectorCatalog_NotDef's value.
            ''' conFeatureName is the layer key table key (160) and conLayerDesc the unique ID table
            ''' key (159).
            ''' </summary>
            ApUniqueIDTableLoc = K_VectorCatalog_NotDef : conDefault_Save_Location = E_DefaultLocation : conFeatureName = E_LayerKeyTable : conLayerDesc = E_UniqueIdTable
            K_AdditionalParams = E_ADDITONALPARAMS : K_BadFileName = K_VectorCatalog_NotDef : K_ForInput = E_ForInput : K_PopAlias = E_Alias
            K_PopAllownull = E_AllowNull : K_PopApFunction = E_ApFunction : K_PopApFunctions = E_ApFunctions : K_PopCanCreate = E_CanCreate
            K_PopConfigNodeName = E_ConfigNodeName : K_PopDecimals = E_Decimals : K_PopDefaultLocation = E_DefaultLocation : K_PopDefaultNodeName = E_DefaultNodeName
            K_PopDesc = E_Desc : K_PopDllPath = E_DllPath : K_PopDomainName = E_DomainName : K_PopFeatureType = E_FeatureType
            K_PopField = E_Field : K_PopFields = E_Fields : K_PopFieldWidth = E_FieldWidth : K_PopHasM = E_HasM
            K_PopHasZ = E_HasZ : K_PopHelpFileName = E_HelpFileName : K_PopHelpTopic = E_HelpTopic : K_PopLayerNode = E_LayerNode
            K_PopLayersNode = E_LayersNode : K_PopLayerType = E_LayerType : K_PopMapName = E_MapName : K_PopMapViews = E_MapViews
            K_PopName = E_Name : K_PopNull = E_Null : K_PopProgParams = E_ProgParams : K_PopRootNodeName = E_RootNodeName
            K_PopSchemaDatabase = E_SchemaDatabaseLocation : K_PopShapeType = E_ShapeType : K_PopSubtypeName = E_SubtypeName : K_PopTagName = E_TagName
            K_PopTargetDataset = E_TargetDataset : K_PopTargetLocation = E_TargetLocation : K_PopTemplateView = E_TemplateView : K_PopTitle = E_Title
            K_PopType = E_Type : K_PopUserForm = E_UserForm : K_PopValue = E_Value : K_PopVerify = E_Verify
            ''' <summary>
            ''' The K_Pop names repeat, one to one, the plain E_ keys from E_Alias to E_Value, plus
            ''' the two location keys. K_PopWorkspaceRaster is 107 and K_PopWorkspaceVector is 106.
            ''' </summary>
            K_PopWorkspaceRaster = E_RasterLocation : K_PopWorkspaceVector = E_VectorLocation : K_Required = E_Required : K_UserFormdParams = E_UserFormdParams
            kCfgNodeName = E_ConfigNodeName : kFormChar2Width = E_Char2Pixel : kFormCols = E_nCols : kFormgap = E_Gap
            kFormMinInputwidth = E_MinInputWidth : kFormMinLblWidth = E_MinLabelWidth : kHelpFileName = E_HelpFileName : kHelpTopic = E_HelpTopic
            KMapName = E_MapName : kTitle = E_Title : kUseDescName = E_UseDesc : kVerify = E_Verify
            ' Names parts 003, 013, 014, 024 and 025 use (as the build before part 005 had them).
            K_HelpTopic = E_HelpTopic
            ProgramId = E_Title
            key_panelCaption = E_Title
            Help = E_HelpTopic
            key_HelpTopic = E_HelpTopic
            sXMLHelpTopic = E_HelpTopic
            conTopic = E_HelpTopic
            Verbose = E_Verify
            key_EL_VERBOSE = E_Verify
            Map = E_MapName
            key_mapName = E_MapName
            ConfigName = E_ConfigNodeName
            key_ConfigXMLFileName = E_ConfigNodeName
            ' Names part 007 uses: each key is that of the value 007 adds or reads under it (title, help file,
            ' help topic, map, configuration node, verify, layers, form layout). E_DebugLevel is the key of the
            ' debug level 007 passes along: GetResString has no case for it, so that item goes in without a key.
            E_DebugLevel = 161
            ''' <summary>
            ''' Several names here equal a key unlike their name. aApConfigName is the help topic
            ''' key (102), ApKey_WorkspacePath the map name key (103), and ApCppModuleExtensionName
            ''' the layer key table key (160). Code using them gets the value of the key they equal.
            ''' </summary>
            aApConfigHelpFile = E_HelpFileName : aApConfigName = E_HelpTopic : aApMapDocMapNameID = E_MapName : aCommandName = E_Title
            aDebugLevelID = E_DebugLevel : AP_KEY_FUNCTION_NAME = E_Title : AP_KEY_HELP_FILEPATH = E_HelpFileName : AP_KEY_HELP_TOPIC = E_HelpTopic
            AP_KEY_MAINNODE = E_ConfigNodeName : AP_KEY_MAP_NAME = E_MapName : AP_KEY_OUTPUTS_OVERWRITE = E_Verify : apCaption = E_Title
            ApCatalogNameKey = E_ConfigNodeName : apcCalcProps = E_Verify : apcCaption = E_Title : apcConfigFileNode = E_ConfigNodeName
            apcHelpFileWT = E_HelpFileName : apcHelpTopicID = E_HelpTopic : apcMapName = E_MapName : apConfigNodeName = E_ConfigNodeName
            ApCppModuleExtensionName = E_LayerKeyTable : ApCPPModuleName = E_UniqueIdTable : apCurrentMap = E_MapName : apDebugLevel = E_DebugLevel
            apDefaultsXMLTag = E_ConfigNodeName : apDialogType = E_Verify : apExtensionName = E_ConfigNodeName : apFullHelpTopic = E_HelpFileName
            ApFuncDebugKey = E_DebugLevel : apFuncDesc = E_Title : ApFuncHelpFileKey = E_HelpFileName : apFuncHelpFileName = E_HelpFileName
            ApFuncHelpKey = E_HelpTopic : apFuncInputMap = E_MapName : ApFuncMapKey = E_MapName : ApFuncNameKey = E_Title
            ApFuncParamHydroConfigNode = E_ConfigNodeName : ApFuncParamTargetView = E_MapName : ApFuncTableKey = E_LayersNode : apFunctionConfigNode = E_ConfigNodeName
            apFunctionInfoSearchkeyFunctionName = E_HelpTopic : ApFunctionsCaption = E_Title : ApFunctionsHelpFile = E_HelpFileName : ApFunctionsHelpTopic = E_HelpTopic
            apFuncTitle = E_Title : ApGeoAnalysisTitleKey = E_Title : ApHelpTopicKey = E_HelpTopic : ApHelpTopicURLKey = E_HelpFileName
            apHydroConfigNode = E_ConfigNodeName : ApKey_ConfigInSection = E_ConfigNodeName : ApKey_DebugFlag = E_DebugLevel : apKey_Function = E_HelpTopic
            ApKey_HelpFileTitle = E_Title : ApKey_HelpFileTopic = E_HelpFileName : ApKey_ToolTipDef = E_HelpTopic : ApKey_WorkspacePath = E_MapName
            ApKeyActiveDataFrame = E_MapName : ApKeyDefaultMap = E_MapName : ApKeyFunctionLibrary = E_ConfigNodeName : ApKeyFunctionName = E_HelpTopic
            ApKeyHelpFile = E_HelpFileName : ApKeyHelpTopic = E_HelpTopic : ApKeyMaxThemes = E_Verify : ApKeyMinNumberInput = E_Verify
            ApKeyMnuName = E_ConfigNodeName : ApKeyProgHelpTopic = E_HelpFileName : ApKeyProgName = E_Title : ApKeyTitle = E_Title
            ApMapKey = E_MapName : apMapName = E_MapName : ApModuleNameXpath = E_TagName : apMsgCodeActiveMapName = E_MapName
            apMsgCodeAppFunctionHelpFile = E_HelpFileName : apMSgCodeAppFunctionHelpPage = E_HelpTopic : apMsgCodeAppFunctionName = E_Title : apMsgCodeProgDebugLevel = E_DebugLevel
            apMsgCodeTaskName = E_ConfigNodeName : ApOperationsKey = E_ConfigNodeName : appAPMapDocument = E_MapName : appConfigNodeName = E_ConfigNodeName
            appDebugLevel = E_DebugLevel : appDebugLevelKey = E_DebugLevel : apProgDebugLevel = E_DebugLevel : ApProgParamDebugLevel = E_DebugLevel
            appUIHelpFile = E_HelpFileName : appUIHelpTopic = E_HelpTopic : appUITitle = E_Title : ApToolCaptionKey = E_Title
            apToolTitle = E_Title : apVerbose = E_Verify : aXMLTag = E_ConfigNodeName : C_APLAYERS = E_LayersNode
            C_Key_HelpTopic = E_HelpTopic : C_Key_LAYERS = E_LayersNode : Caption = E_Title : char2widthScale = E_Char2Pixel
            ciMsg_Caption = E_Title : ciMsg_CommandName = E_ConfigNodeName : ciMsg_DebugLevel = E_DebugLevel : ciMsg_HelpTopic = E_HelpFileName
            ciMsg_ProgressParentName = E_MapName : ciMsg_TagName = E_HelpTopic : Config_AppName = E_ConfigNodeName : Config_FormCaption = E_Title
            Config_HelpTopicID = E_HelpTopic : Config_InputLayerCaption = E_MapName : Config_InputLayerForm = E_Verify : Config_Node_Name_Label = E_ConfigNodeName
            Config_ToolHelpFile = E_HelpFileName : ConfigNameST = E_ConfigNodeName : ConfigNodeName = E_ConfigNodeName : DebugLevelST = E_DebugLevel
            ''' <summary>
            ''' DIR_VECTOR is the vector location key (106), and eLayers is the layers node key
            ''' (112), the same as C_APLAYERS and PROG_LAYERS.
            ''' </summary>
            DIR_VECTOR = E_VectorLocation : eLayers = E_LayersNode : Error_Level = E_DebugLevel : fmtTitle = E_HelpTopic
            FuncNameST = E_Title : Gap = E_Gap : Help_File_Label = E_Title : Help_Topic = E_HelpTopic
            Help_URL = E_HelpFileName : helpFileContents = E_HelpTopic : HelpTopicIdST = E_HelpTopic : HelpUrlST = E_HelpFileName
            hlpDebugLevel = E_DebugLevel : hlpDescription = E_ConfigNodeName : hlpFoundInFile = E_Title : hlpFunctionParam = E_HelpTopic
            hlpFunctionTitle = E_Title : hlpHandleHTML = E_HelpFileName : hlpHelpFileUrl = E_HelpFileName : hlpHelpTopic = E_HelpTopic
            hlpLayername = E_ConfigNodeName : hlpMapName = E_MapName : hlpProgressBarParameters = E_Verify : HTML_Help_File = E_HelpFileName
            InputMapKey = E_MapName : K_Alias = E_Alias : K_AllowNull = E_AllowNull : K_ApFunction = E_ApFunction
            K_ApFunctions = E_ApFunctions : K_CanCreate = E_CanCreate : K_ConfigNodeName = E_ConfigNodeName : K_Decimals = E_Decimals
            K_DefaultLocation = E_DefaultLocation : K_DefaultNodeName = E_DefaultNodeName : K_Desc = E_Desc : K_DllPath = E_DllPath
            K_DomainName = E_DomainName : K_FeatureType = E_FeatureType : K_Field = E_Field : K_Fields = E_Fields
            ''' <summary>
            ''' K_GRIDKEYS equals the unique ID table key (159) and K_VECTORKEYS the layer key table
            ''' key (160).
            ''' </summary>
            K_FieldWidth = E_FieldWidth : K_GRIDKEYS = E_UniqueIdTable : K_HasM = E_HasM : K_HasZ = E_HasZ
            K_HelpFileName = E_HelpFileName : K_LayerNode = E_LayerNode : K_LayersNode = E_LayersNode : K_LayerType = E_LayerType
            K_MapName = E_MapName : K_MapViews = E_MapViews : K_Name = E_Name : K_Null = E_Null
            K_ProgParams = E_ProgParams : K_RasterLocation = E_RasterLocation : K_RootNodeName = E_RootNodeName : K_SchemaDatabaseLocation = E_SchemaDatabaseLocation
            K_ShapeType = E_ShapeType : K_SubtypeName = E_SubtypeName : K_TagName = E_TagName : K_TargetDataset = E_TargetDataset
            K_TargetLocation = E_TargetLocation : K_TemplateView = E_TemplateView : K_Title = E_Title : K_Type = E_Type
            K_UserForm = E_UserForm : K_Value = E_Value : K_VECTORKEYS = E_LayerKeyTable : K_VectorLocation = E_VectorLocation
            K_Verify = E_Verify : Key_Config_FunctionGroup = E_ConfigNodeName : Key_Function_DebugLevel = E_DebugLevel : Key_Function_HelpLink = E_HelpTopic
            Key_Generic_Caption = E_Title : Key_Generic_Driver = E_MapName : Key_Generic_Help = E_HelpFileName : KEY_GetLayersFormApLayers = E_LayersNode
            KEY_GetLayersFormConfigNode = E_ConfigNodeName : KEY_GetLayersFormDefaultDataFrame = E_MapName : KEY_GetLayersFormNumControlLayers = E_Verify : KEY_HelpCaption = E_Title
            KEY_HelpFile = E_HelpFileName : KEY_HelpSubTopic = E_HelpTopic : keyDlgCaption = E_Title : keyFuncParamHelpFile = E_HelpFileName
            keyFuncParamHelpTopic = E_HelpTopic : keyFuncParamXmlNode = E_ConfigNodeName : keyFunctionConfigNode = E_ConfigNodeName : keyFunctionScratchWS = E_MapName
            keyhelpFile = E_HelpFileName : keyHelpFileAndTopic = E_HelpFileName : keyHelpFunctionName = E_Title : keyHelpTargetPage = E_HelpTopic
            keyHelpTopic = E_HelpTopic : keyHelpUsage = E_Title : keyInputMapName = E_MapName : keyLayerNumRequired = E_Verify
            keyMapName = E_MapName : keyprogDebugLevel = E_DebugLevel : keyRegistryKey = E_ConfigNodeName : lblCurrentDataset = E_MapName
            lblDialogCaption = E_Title : lblHelpTopic = E_HelpTopic : lblHtmlHelpPage = E_HelpFileName : lblMinInputLayers = E_Verify
            lblSuggestedDatasetName = E_ConfigNodeName : lFuncParamConfigNodeName = E_ConfigNodeName : lFuncParamDebugLevel = E_DebugLevel : lFuncParamHelpFile = E_HelpFileName
            lFuncParamHelpTopic = E_HelpTopic : lFuncParamMapName = E_MapName : lFuncParamToolname = E_Title : Map_Name_Label = E_MapName
            Map_View = E_MapName : MapNameST = E_MapName : MinInputWidth = E_MinInputWidth : MinlabelWidth = E_MinLabelWidth
            NumberOfFormCols = E_nCols : OBJECT_Geo_Conf = E_RootNodeName : OBJECT_MAPVIEW_Conf = E_MapViews : OptionDebugKey = E_DebugLevel
            PROG_LAYERS = E_LayersNode : ResString_GPParam_ActiveMapName = E_MapName : ResString_GPParam_ShowDialog = E_Verify : ResString_GPParam_XMLFileName = E_ConfigNodeName
            ResString_MetadataCaption = E_HelpTopic : ResString_MetadataHelpLink_URL = E_HelpFileName : ResString_MetadataTitle = E_Title : RKEY_ECC_HelpTopic = E_HelpTopic
            Select_Label_Base = E_Verify : strDefaultHelpTopic = E_HelpTopic : TagName_ApLayers = E_LayersNode : Tags_ApLayer = E_LayerNode
            tlHelpFileKey = E_HelpFileName : tlHelpTopicKey = E_HelpTopic : tlToolConfigNodeKey = E_ConfigNodeName : tlToolNameKey = E_Title
            UseNames = E_UseDesc : User2VerifyData = E_Verify : UserFormCaption = E_Title : UserFormHelpCaption = E_HelpFileName
            UserFormHelpTopicCaption = E_HelpTopic : XML_Config_Node = E_ConfigNodeName
            ' Names part 017 uses: the keys of the layer form's and the progressor's title, help file, help topic, mode, map and configuration node.
            key_PromptFormCaption = E_Title : key_PromptFormHelpFile = E_HelpFileName : key_PromptFormHelpTopic = E_HelpTopic
            key_PromptFormSilentMode = E_Verify : key_PromptFormCurrentMapName = E_MapName : key_PromptFormConfigNodeName = E_ConfigNodeName
            apKeyProgressorLabel = E_Title : apKeyProgressorHelpFile = E_HelpFileName : apKeyProgressorHelpTopic = E_HelpTopic
            apKeyProgressorMin = E_Verify : apKeyProgressorMap = E_MapName : apKeyProgressorConfigXML = E_ConfigNodeName
        End Enum


        ''' <summary>
        ''' A dotted ProgID-style string naming the program manager class in this namespace. It has
        ''' no As clause, so its type comes from the string literal.
        ''' </summary>
        Public Const K_ApFrameworkPROGID = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
        ''' <summary>
        ''' The relative folder names end in a backslash so a file name can be joined directly. For
        ''' example, lyrFilePathWBS &amp; "roads" &amp; lyrFileExt gives "lyrfiles\roads.lyr".
        ''' </summary>
        Public Const lyrFilePathWBS As String = "lyrfiles\"
        Public Const xlsFilePathWBS As String = "xlsFiles\"
        Public Const lyrFileExt As String = ".lyr"

        ''' <summary>
        ''' Tag strings, HANDLEDERR and RETURNMSG, kept as constants so every comparison uses the
        ''' same spelling.
        ''' </summary>
        Public Const C_HandledErr As String = "HANDLEDERR"
        '*****************************************************
        Public Const C_RETURNMSG = "RETURNMSG"

        ''' <summary>
        ''' Upper-case keys with the names of the connection properties of an ArcSDE geodatabase
        ''' (server, instance, database, user, password, version).
        ''' </summary>
        Public Const SDE_SERVER As String = "SERVER"
        Public Const SDE_INSTANCE As String = "INSTANCE"
        Public Const SDE_DATABASE As String = "DATABASE"
        Public Const SDE_USER As String = "USER"
        Public Const SDE_PASSWORD As String = "PASSWORD"
        Public Const SDE_VERSION = "VERSION"

        ''' <summary>
        ''' Tag strings for upper and lower bounds, MAX and MIN.
        ''' </summary>
        Public Const K_MAX As String = "MAX"
        Public Const K_MIN As String = "MIN"

        ''' <summary>
        ''' Public Shared scratch values. Every caller in the process reads and writes the same
        ''' three fields.
        ''' </summary>
        Public Shared s As String
        Public Shared i As Integer
        Public Shared j As Integer
#End Region

#Region "TShoot/Debug"
        '+++++++++++++++++++++++++++++
        Private Shared m_apProgMgr As ApProgworkMgr
        ''' <summary>
        ''' pApProgMgr and apProgMgr both read and write m_apProgMgr, so setting either one changes
        ''' what both return.
        ''' </summary>
        Public Shared Property pApProgMgr() As ApProgworkMgr
            Get
                Return m_apProgMgr
            End Get
            Set(ByVal value As ApProgworkMgr)
                m_apProgMgr = value
            End Set
        End Property

        Private Shared m_utilsGen As ApUtilsGen
        ''' <summary>
        ''' On first read this caches pApProgMgr.pUtils. If pApProgMgr is still Nothing at that
        ''' moment, the read throws a NullReferenceException. Once cached, the value is not
        ''' refreshed when pApProgMgr later changes.
        ''' </summary>
        Public Shared ReadOnly Property pApUtilsGen As ApUtilsGen
            Get
                If m_utilsGen Is Nothing Then
                    m_utilsGen = ApConfigWork.pApProgMgr.pUtils
                End If
                Return m_utilsGen
            End Get
        End Property

        Private Shared m_App As IApplication
        Private Shared m_Doc As IMxDocument
        ''' <summary>
        ''' When no application has been set, the getter borrows pApProgMgr.pApp. If the manager is
        ''' also unset, it returns Nothing and tries again on the next read.
        ''' </summary>
        Public Shared Property pApp() As IApplication
            Get
                If m_App Is Nothing Then
                    If pApProgMgr IsNot Nothing Then
                        m_App = pApProgMgr.pApp
                    End If
                End If
                Return m_App
            End Get
            Set(ByVal value As IApplication)
                ' Only the plain field assignment runs inside the Try, so the setter stores
                ' whatever it is given, Nothing included.
                Try
                    m_App = value
                Catch ex As Exception

                End Try

            End Set
        End Property

        Public Shared Property apProgMgr() As ApProgworkMgr
            Get
                Return pApProgMgr
            End Get
            Set(ByVal value As ApProgworkMgr)
                m_apProgMgr = value
            End Set
        End Property

        Private Shared m_editor As IEditor
        ''' <summary>
        ''' Lazily finds the ArcMap editor extension through pApp by its ProgID.
        ''' </summary>
        Public Shared Property Editor() As IEditor
            Get
                ' Any failure in the lookup, such as pApp being Nothing, is swallowed. The field
                ' then stays Nothing and the lookup is retried on the next read.
                If m_editor Is Nothing Then
                    Try
                        Dim pUID As UID
                        pUID = New UIDClass
                        ' A UID's Value accepts either a ProgID or a GUID string; the ProgID form
                        ' is used here.
                        pUID.Value = "esriEditor.Editor"
                        m_editor = pApp.FindExtensionByCLSID(pUID)
                        pUID = Nothing
                    Catch ex As Exception

                    End Try
                End If
                Return m_editor
            End Get
            Set(ByVal value As IEditor)
                m_editor = value
            End Set
        End Property


#End Region



        ''' <summary>
        ''' Shared flags with default values 0 and False until assigned.
        ''' </summary>
        Public Shared iDebug As Integer
        Public Shared iVerifyUIDTable As Integer
        Public Shared bNoXmlNode As Boolean
        ''' <summary>
        ''' K_RootNodeName has no initializer, so it holds Nothing until some code assigns it.
        ''' </summary>
        Public Shared K_RootNodeName As String
        ''' <summary>
        ''' String counterparts, by name, of the form-layout keys E_Gap, E_MinLabelWidth,
        ''' E_MinInputWidth, E_nCols, E_Char2Pixel and E_UseDesc (153 to 157 and 152).
        ''' </summary>
        Public Const K_GAP As String = "GAP"
        Public Const K_MinLabelWidth As String = "MinLabelWidth"
        Public Const K_MinInputWidth As String = "MinInputWidth"
        Public Const K_nCOLS As String = "nCols"
        Public Const K_Char2Pixel As String = "Char2Pixel"
        Public Const K_UseDESC As String = "USEDESC"


        ''' <summary>
        ''' Separator for joining names into a path. For example, K_ApFramework &amp; K_S &amp;
        ''' K_XMLLocation gives "ApFramework/XmlLocation".
        ''' </summary>
        Public Const K_S As String = "/"
        Public Const K_ApFramework = "ApFramework"

        Public Const K_XMLLocation = "XmlLocation"

        Public Const K_LocationPath = "LocationPath"

        ''' <summary>
        ''' Backing field for MXDPath. It is empty until the first read or a non-empty set.
        ''' </summary>
        Private Shared mg_MxdPath As String

        Public Shared g_iFileHd As Integer
        Public Shared g_debug As Integer
        ''' <summary>
        ''' These C_ names start as Nothing and hold table and field names only after some code
        ''' assigns them. Their E_ counterparts in ApProgConstants are only index numbers.
        ''' </summary>
        Public Shared C_HYDROIDTABLENAME As String
        Public Shared C_LAYERKEYTABLENAME As String
        Public Shared C_UNIQUEIDFIELD As String
        Public Shared C_LAYERNAMEFIELD As String
        Public Shared C_LAYERKEYFIELD As String
        Public Shared C_IDNAMEFIELD As String
        Public Shared C_IDFLDNAME As String
        Public Shared C_UIDRECS As String
        ''' <summary>
        ''' A single apostrophe. Text values in SQL where clauses are wrapped in it, e.g. "NAME = "
        ''' &amp; C_QT &amp; "A" &amp; C_QT gives NAME = 'A'.
        ''' </summary>
        Public Const C_QT As String = "'"
        Public Const C_OTHERS As String = "OTHERS"
        Public Const C_DATAPATH As String = "DATAPATH"
        Public Const K_FromField As String = "FromField"
        Public Const K_ToField As String = "ToField"

        ''' <summary>
        ''' COM identity strings declared on ApConfigWork. ApError below declares its own set with
        ''' the same names, and its ComClass attribute names ApError's set explicitly.
        ''' </summary>
        Public Const ClassId As String = "efab8bd7-e3fe-4705-97cf-65c6d9a5e4db"
        Public Const InterfaceId As String = "5ebed821-0f35-4b09-bd68-7dd60caa9d03"
        Public Const EventsId As String = "348dcd15-4bae-4136-be43-7fba1604a6eb"

        ''' <summary>
        ''' Defaults for the unique-ID table: table APUNIQUEID with fields LASTID and IDNAME. There
        ''' is a starting row for HYDROID with type 1 and last ID 0, and one for OTHERS with type
        ''' 100 and last ID 0. All are Shared fields, so they can be changed at run time.
        ''' </summary>
        Public Shared bCreateLogFile As Boolean = True
        Public Shared TB_UNIQUEID As String = "APUNIQUEID"
        Public Shared FD_LASTID As String = "LASTID"
        Public Shared FD_IDNAME As String = "IDNAME"
        Public Shared FDV_LASTID As Integer = 0
        Public Shared FDV_IDTYPE As Integer = 1
        Public Shared FDV_IDNAME As String = "HYDROID"
        Public Shared FDV_IDTYPE_OTHERs As Integer = 100
        Public Shared FDV_IDNAME_OTHERs As String = "OTHERS"
        Public Shared FDV_LASTID_OTHERs As Integer = 0
        Private Shared m_UserForm As String = "USERFORM"

        ''' <summary>
        ''' Tag names for configuration values. As Shared fields rather than constants, they can be
        ''' reassigned at run time, and every reader sees the change. Most equal the member name
        ''' without K_. The exceptions are K_Verify ("iVerify"), K_Alias ("AliasName"), K_FieldWidth
        ''' ("Length"), K_Decimals ("Precision"), K_LayersNode, K_LayerNode, K_Fields, K_Field,
        ''' K_DefaultNodeName, K_XMLLoadDT and K_Value. Unqualified K_Title inside this class means
        ''' this string, while ApKeyConstants.K_Title is the number 101.
        ''' </summary>
        Public Shared K_Title As String = "Title"
        Public Shared K_HelpTopic As String = "HelpTopic"
        Public Shared K_MapName As String = "MapName"
        Public Shared K_DefaultLocation As String = "DefaultLocation"
        Public Shared K_Verify As String = "iVerify"
        Public Shared K_VerifyWhenNull As String = "iVerifyWhenNull"
        Public Shared K_VectorLocation As String = "VectorLocation"
        Public Shared K_RasterLocation As String = "RasterLocation"
        Public Shared K_SchemaDatabaseLocation As String = "SchemaDatabaseLocation"
        Public Shared K_DllPath As String = "DllPath"
        Public Shared K_XMLLoadDT As String = "LoadedDateTime"
        Public Shared K_TemplateView As String = "TemplateView"
        Public Shared K_ProgParams As String = "ProgParams"
        Public Shared K_MapViews As String = "MapViews"
        Public Shared K_MapView As String = "MapView"
        Public Shared K_LayersNode As String = "ApLayers"
        Public Shared K_LayerNode As String = "ApLayer"
        Public Shared K_Fields As String = "ApFields"
        Public Shared K_Field As String = "ApField"
        Public Shared K_ConfigNodeName As String = "ConfigNodeName"
        Public Shared K_DefaultNodeName As String = "DefaultConfig"
        Public Shared K_ApFunctions As String = "ApFunctions"
        Public Shared K_ApFunction As String = "ApFunction"
        Public Shared K_HelpFileName As String = "HelpFileName"
        Public Shared K_TargetLocation As String = "TargetLocation"
        Public Shared K_TargetDataset As String = "TargetDataset"
        Public Shared K_TagName As String = "TagName"
        Public Shared K_Name As String = "Name"
        Public Shared K_Alias As String = "AliasName"
        Public Shared K_Desc As String = "Desc"
        Public Shared K_LayerType As String = "LayerType"
        Public Shared K_FeatureType As String = "FeatureType"
        Public Shared K_ShapeType As String = "ShapeType"
        Public Shared K_CanCreate As String = "CanCreate"
        Public Shared K_Type As String = "Type"
        Public Shared K_FieldWidth As String = "Length"
        Public Shared K_Decimals As String = "Precision"
        Public Shared K_AllowNull As String = "AllowNull"
        Public Shared K_Null As String = "Null"
        Public Shared K_DomainName As String = "DomainName"
        Public Shared K_SubtypeName As String = "SubtypeName"
        Public Shared K_HasZ As String = "HasZ"
        Public Shared K_HasM As String = "HasM"
        Public Shared K_LayerKeys As String = "LayerKeys"
        Public Shared K_LayerKey As String = "LayerKey"
        Public Shared K_Value As String = "K_Value"
        Public Shared K_UserForm As String = "UserForm"
        Public Shared K_UserFormdParams As String = "UserFormdParams"
        Public Shared K_AdditionalParams As String = "AdditionalParams"
        Public Shared K_Required As String = "Required"
        Public Shared K_ForInput As String = "ForInput"

        ''' <summary>
        ''' The map document folder, fetched on demand and normalized on every read.
        ''' </summary>
        Public Shared Property MXDPath() As String
            Get
                ' An empty value or a lone backslash counts as unset, so the getter asks
                ' pApProgMgr.pUtils.GetMxdPath for the current application's path. This throws if
                ' pApProgMgr has not been set.
                If mg_MxdPath = "" OrElse mg_MxdPath = "\" Then
                    mg_MxdPath = pApProgMgr.pUtils.GetMxdPath(pApProgMgr.pApp)
                End If
                ' Every read passes the stored value through
                ' ApConfigBasic.GetPathNameWithBackSlash and stores the result back, so callers
                ' can append a file name directly.
                mg_MxdPath = ApConfigBasic.GetPathNameWithBackSlash(mg_MxdPath)
                Return mg_MxdPath
            End Get
            Set(ByVal value As String)
                ' The setter ignores an empty string, so it cannot clear the path. A later read
                ' still returns the last non-empty value or the looked-up one.
                If value <> "" Then
                    mg_MxdPath = value
                End If
            End Set
        End Property


        ''' <summary>
        ''' Shared map from configuration file name to configuration node name. It is created once
        ''' when the class loads and can be replaced whole through htConfigs.
        ''' </summary>
        Protected Shared m_htConfigs As Hashtable = New System.Collections.Hashtable
        Public Shared Property htConfigs() As Hashtable
            Get
                Return m_htConfigs
            End Get

            Set(ByVal value As Hashtable)
                m_htConfigs = value
            End Set
        End Property


        ''' <summary>
        ''' Looks the file name up in htConfigs with "" as the fallback, and returns that fallback
        ''' as a String when the name is absent.
        ''' </summary>
        Public Shared Function GetConfigNodeName(ConfigFileName As String) As String
            Return CStr(HashtableGetValue(htConfigs, ConfigFileName, "", True))
        End Function

        ''' <summary>
        ''' Returns the workspace's path and, when a dataset is given, writes that dataset's version
        ''' name into sVersion. A Nothing workspace returns "" and leaves sVersion untouched.
        ''' </summary>
        Public Shared Function GetWorkspacePath(ByVal pWorkspace As IWorkspace,
                                                Optional ByVal pDataset As IDataset = Nothing,
                                                Optional ByRef sVersion As String = "") As String

            ' With On Error Resume Next, any failing statement is skipped. For example, a dataset
            ' that is not versioned fails the cast, the following reads fail as well, and sVersion
            ' keeps whatever the caller passed in.
            On Error Resume Next
            Dim sPath As String = ""

            If pWorkspace IsNot Nothing Then
                sPath = pWorkspace.PathName
                If sPath = "" Then
                    ' An enterprise database workspace may report no PathName itself, so the path
                    ' is read from the workspace of its default version instead.
                    If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                        Dim pVWS As IVersionedWorkspace
                        pVWS = pWorkspace
                        sPath = CType(pVWS.DefaultVersion, IWorkspace).PathName
                    End If
                End If
                ' The version comes from the dataset, not the workspace, so a dataset opened on a
                ' named version reports that version's name.
                If pDataset IsNot Nothing Then
                    Dim pVObj1 As IVersionedObject2
                    Dim pV As IVersion
                    pVObj1 = pDataset
                    pV = pVObj1.Version
                    sVersion = pV.VersionName

                End If
            End If
            Return sPath
        End Function

        ''' <summary>
        ''' Compares two possibly qualified dataset names without regard to case. Names that are
        ''' equal after upper-casing match at once; otherwise they match when their last parts are
        ''' equal and their qualifiers either agree or one of them has none.
        ''' </summary>
        Public Shared Function HasSameBaseName(sName As String, sNameToCompare As String) As Boolean
            On Error Resume Next
            sName = UCase(sName)
            sNameToCompare = UCase(sNameToCompare)
            If sName = sNameToCompare Then Return True

            Dim s1 As String = ""
            Dim s2 As String = ""
            ' For example, "roads" against "OWNER.ROADS" gives base names ROADS and ROADS with
            ' qualifiers "" and OWNER. One qualifier is empty, so the result is True; "A.ROADS"
            ' against "B.ROADS" returns False.
            sName = GetDatasetBaseName(sName, ".", s1)
            sNameToCompare = GetDatasetBaseName(sNameToCompare, ".", s2)
            If sName = sNameToCompare Then
                If s1 = "" Or s2 = "" Then
                    Return True
                End If
                If s1 = s2 Then Return True
                Return False
            End If
            Return False
        End Function

        ''' <summary>
        ''' Splits a name at the last occurrence of Qualifier. The part after it is returned and the
        ''' part before it goes to OwnerName. An empty DatasetName returns "" and leaves OwnerName
        ''' unchanged.
        ''' </summary>
        Public Shared Function GetDatasetBaseName(ByVal DatasetName As String,
                                                            Optional ByVal Qualifier As String = ".",
                                                            Optional ByRef OwnerName As String = ""
                                                 ) As String
            Dim s As String = ""
            If (DatasetName <> "") Then
                ' InStrRev gives the 1-based position of the last match, or 0 when there is none.
                ' For "SDE.OWNER.ROADS", pos is 10, so the result is "ROADS" and OwnerName is
                ' "SDE.OWNER".
                Dim pos As Integer = InStrRev(DatasetName, Qualifier)
                If (pos >= 0) Then
                    s = Right(DatasetName, Len(DatasetName) - pos)
                    ' With no qualifier found (pos 0), Right takes the whole name and OwnerName
                    ' becomes "". A plain "ROADS" returns "ROADS" with an empty owner.
                    If (pos = 0) Then
                        OwnerName = Left(DatasetName, pos)
                    Else
                        OwnerName = Left(DatasetName, pos - 1)
                    End If
                Else
                    s = DatasetName
                End If
            End If
            Return s
        End Function


        ''' <summary>
        ''' Returns a Long byte count. FileLen is called only after the existence check, so a
        ''' missing file gives 0 instead of an exception.
        ''' </summary>
        Public Shared Function ReturnLength(ByVal FileName As String) As Long
            ' Returns the length of the given file, or 0 if it does not exist
            Dim lRet As Long
            lRet = 0
            If (DoesFileExist(FileName)) Then
                lRet = FileLen(FileName)
            End If

            Return lRet

        End Function
        ''' <summary>
        ''' Passes a copy of the name and a throwaway Long to fileExist and returns only its Boolean
        ''' result.
        ''' </summary>
        Public Shared Function DoesFileExist(ByVal fname As String) As Boolean
            Dim lRet As Long
            Dim s As String = fname
            Return fileExist(s, lRet)
        End Function

        ''' <summary>
        ''' Turns a map name into a form usable as an XML element name, which may not begin with a
        ''' digit or contain a space. Nothing or "" returns "".
        ''' </summary>
        Public Shared Function GetXMLMapName(ByVal strMapName As String) As String
            Dim sName As String = ""
            Dim Ti As Long = DateTime.Now.Ticks
            Try
                If Not strMapName Is Nothing Then
                    If Not strMapName = "" Then

                        ' Numeric text gets a "Z" prefix after trimming, e.g. " 42 " becomes
                        ' "Z42". Other text has spaces and hyphens turned into underscores, e.g.
                        ' "My Map-1" becomes "My_Map_1".
                        If IsNumeric(strMapName) Then
                            sName = "Z" + Trim(strMapName)
                        Else
                            strMapName = strMapName.Replace(" ", "_")
                            strMapName = strMapName.Replace("-", "_")
                            sName = strMapName
                        End If

                    End If
                End If
            Catch ex As Exception
                ' On any exception the input is returned as it stands and the message is logged.
                sName = strMapName
                write2Log("GetXMLMapName,-2618 " + sName + ", " + ex.Message)
            Finally
                ' When bit 1 of ProgDebugLevel is set, the start ticks taken on entry go to the
                ' log call so it can record the elapsed time.
                If (ProgDebugLevel And 1) = 1 Then write2Log("GetXMLMapName:", False, Ti)

            End Try
            Return sName
        End Function

        ''' <summary>
        ''' String.Replace changes every occurrence, matching case exactly. MainString must not be
        ''' Nothing and strOrg must not be empty, or the call throws.
        ''' </summary>
        Public Shared Function StringReplaceChars(MainString As String, strOrg As String, strNew As String) As String


            Dim s As String = MainString.Replace(strOrg, strNew)

            Return s
        End Function
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Public Shared Function MakeSureDirectoryPathExists(sPath As String) As Integer
            ' Returns 1 when the directory exists after MakeSureDirExist has run, and 0 otherwise.
            ' Whether it was newly created is not passed on.
            Dim bCreated As Boolean
            Dim di As IO.DirectoryInfo = MakeSureDirExist(sPath, bCreated)
            If di IsNot Nothing AndAlso di.Exists Then Return 1
            Return 0
        End Function

        ''' <summary>
        ''' Adds a single-field attribute index to the table. The return is 1 when an index was
        ''' added, 0 when the field is missing or an index of that name already exists, and -1 when
        ''' an exception occurred.
        ''' </summary>
        Public Shared Function AddFieldIndex(ByVal pTable As ITable,
                               ByVal strFieldName As String,
                               Optional ByRef IndexName As String = "") As Int16

            Dim pFlds As IFieldsEdit
            Dim pField As IField
            Dim ii As Integer
            Try
                pFlds = New ESRI.ArcGIS.Geodatabase.Fields
                pFlds.FieldCount_2 = 1
                ' The variable ii first holds the field's position and is reused below as the
                ' return code.
                ii = pTable.FindField(strFieldName)
                If ii = -1 Then Return 0
                ' IndexName is ByRef, so when it defaults to the field name the caller receives
                ' that name back.
                If IndexName = "" Then
                    IndexName = strFieldName
                End If

                Dim pIndex As IIndex
                ' The existing-index check matches by name without regard to case, so "ROADID"
                ' finds an index named "RoadId", and nothing is added.
                pIndex = GetFieldIndexByName(pTable, IndexName)

                If pIndex Is Nothing Then
                    pField = pTable.Fields.Field(ii)
                    pFlds.AddField(pField)
                    pIndex = New Index
                    Dim pIdxEdit As IIndexEdit
                    pIdxEdit = pIndex
                    pIdxEdit.Fields = pFlds
                    pIdxEdit.Name = IndexName
                    pTable.AddIndex(pIndex)
                    ii = 1
                Else
                    ii = 0
                End If

            Catch ex1 As Exception
                write2Log("AddFieldIndex,-9443 " + ex1.Message, False)
                ' Any ArcObjects failure, such as a schema lock or a duplicate index, is logged
                ' and reported as -1 rather than thrown.
                ii = -1
            End Try
            Return CShort(ii)
        End Function

        ''' <summary>
        ''' Walks the table's indexes in order and returns the first whose name matches strIndexName
        ''' without regard to case. It returns Nothing when there is no match or the indexes cannot
        ''' be read.
        ''' </summary>
        Public Shared Function GetFieldIndexByName(ByVal pTable As ITable,
                                                    ByVal strIndexName As String
                                                ) As IIndex
            Dim pIndex As IIndex
            Dim pIndexes As IIndexes
            Dim res As IIndex = Nothing
            Try
                pIndexes = pTable.Indexes()
                Dim i As Integer
                For i = 0 To pIndexes.IndexCount - 1
                    pIndex = pIndexes.Index(i)
                    If UCase(pIndex.Name) = UCase(strIndexName) Then
                        res = pIndex
                        Exit For
                    End If
                Next
                Return res

            Catch ex1 As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' True only when GetFieldIndexByName finds an index of that name.
        ''' </summary>
        Public Shared Function FieldIndexExists(ByVal pTable As ITable,
                               ByVal sIndexName As String) As Boolean
            Dim pm As IIndex = Nothing
            Try
                pm = GetFieldIndexByName(pTable, sIndexName)
            Catch ex As Exception
                pm = Nothing
            End Try
            Return Not pm Is Nothing
        End Function

        ''' <summary>
        ''' Shorthand for the filtered overload with an empty where clause, which covers every
        ''' feature in the class.
        ''' </summary>
        Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass) As IEnvelope  ' 
            Return GetBoundingRect(pFC, "")
        End Function

        Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass,
                                                ByVal sWhere As String
                                               ) As IEnvelope  '  


            Dim pQFilter As IQueryFilter
            Dim pCursor As IFeatureCursor = Nothing
            Try
                ' An empty where clause searches with no filter. The False argument asks for a
                ' non-recycling cursor, so each feature fetched is a separate object that can be
                ' kept in the list below.
                If sWhere = "" Then
                    pCursor = pFC.Search(Nothing, False)
                Else
                    Try
                        pQFilter = New QueryFilter
                        pQFilter.WhereClause = sWhere
                        pCursor = pFC.Search(pQFilter, False)
                    Catch
                        pCursor = pFC.Search(Nothing, False)
                    End Try
                End If
                GetBoundingRect = GetBoundingRect(pCursor)
            Catch ex As Exception
                write2Log(",- " + ex.ToString, False)
                GetBoundingRect = Nothing
            Finally
                ' The cursor is released in Finally so it is freed whether or not the extent was
                ' computed.
                If Not pCursor Is Nothing Then
                    Marshal.FinalReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Drains the cursor to its end into a list and hands the list to the list overload. The
        ''' cursor is left exhausted, and releasing it is the caller's job.
        ''' </summary>
        Public Shared Function GetBoundingRect(ByVal pFCursor As IFeatureCursor) As IEnvelope
            Dim pFeature As IFeature
            Dim iCnt As Integer
            Dim alFeatures As List(Of IFeature)

            Try
                alFeatures = New List(Of IFeature)

                pFeature = pFCursor.NextFeature
                Do Until pFeature Is Nothing
                    alFeatures.Add(pFeature)
                    pFeature = pFCursor.NextFeature
                Loop

                Return GetBoundingRect(alFeatures)

            Catch ex As Exception
                write2Log("GetBoundingRect,-388 " + ex.ToString, False)
                Return Nothing
            End Try


        End Function

        ''' <summary>
        ''' Computes the bounding box of the features' shapes as minimum and maximum X and Y.
        ''' </summary>
        Public Shared Function GetBoundingRect(ByVal alFeatures As List(Of IFeature)) As IEnvelope  '  

            Dim iCnt As Integer = alFeatures.Count
            Dim g_X As Double = Double.MaxValue
            Dim g_Y As Double = Double.MaxValue
            Dim G_x1 As Double = Double.MinValue
            Dim G_y1 As Double = Double.MinValue

            Dim X As Double, Y As Double

            Dim pGeom As IGeometry
            Dim pPnt As IPoint
            Dim pEnv1 As IEnvelope = New EnvelopeClass
            Dim pEnv2 As IEnvelope = New EnvelopeClass

            Try

                ' The branch is chosen from the first feature's shape alone. An empty list makes
                ' this index throw, which is caught, and a new empty envelope is returned.
                pGeom = alFeatures(0).Shape
                If TypeOf pGeom Is IPoint Then
                    For i As Integer = 0 To (alFeatures.Count - 1)
                        Try
                            pPnt = alFeatures(i).Shape
                            ' The first point seeds all four bounds; later points only widen them.
                            ' For points (1,5), (3,2) and (2,8), the box is X 1 to 3 and Y 2 to 8.
                            If i = 0 Then
                                g_X = pPnt.X : G_x1 = pPnt.X
                                g_Y = pPnt.Y : G_y1 = pPnt.Y
                            Else
                                X = pPnt.X
                                Y = pPnt.Y
                                If X < g_X Then g_X = X
                                If X > G_x1 Then G_x1 = X
                                If Y < g_Y Then g_Y = Y
                                If Y > G_y1 Then G_y1 = Y
                            End If
                        Catch ex As Exception
                            ' A feature whose shape cannot be read is logged and skipped, so the
                            ' box covers the rest.
                            write2Log("GetBoundingRect,-432 " + ex.ToString, False)

                        End Try
                    Next
                    pEnv1 = New EnvelopeClass
                    pEnv1.XMin = g_X : pEnv1.XMax = G_x1
                    pEnv1.YMin = g_Y : pEnv1.YMax = G_y1
                Else
                    ' For lines and polygons each shape's own envelope is merged. The minimum of
                    ' the XMins and YMins and the maximum of the XMaxs and YMaxs give the combined
                    ' box.
                    For i As Integer = 0 To (alFeatures.Count - 1)
                        Try
                            pGeom = alFeatures(i).Shape
                            If i = 0 Then
                                pEnv1 = pGeom.Envelope
                                g_X = pEnv1.XMin : G_x1 = pEnv1.XMax
                                g_Y = pEnv1.YMin : G_y1 = pEnv1.YMax
                            Else
                                pEnv1 = pGeom.Envelope
                                g_X = If(pEnv1.XMin < g_X, pEnv1.XMin, g_X)
                                G_x1 = If(pEnv1.XMax > G_x1, pEnv1.XMax, G_x1)
                                g_Y = If(pEnv1.YMin < g_Y, pEnv1.YMin, g_Y)
                                G_y1 = If(pEnv1.YMax > G_y1, pEnv1.YMax, G_y1)
                            End If
                        Catch ex As Exception
                            write2Log("GetBoundingRect,-462 " + ex.ToString, False)

                        End Try
                    Next
                    ' A fresh envelope is built from the four accumulated values rather than
                    ' reusing pEnv1, which at this point is the last feature's own envelope.
                    pEnv1 = New EnvelopeClass
                    pEnv1.XMin = g_X : pEnv1.XMax = G_x1
                    pEnv1.YMin = g_Y : pEnv1.YMax = G_y1
                End If

            Catch ex As Exception
                write2Log("GetBoundingRect,-432 " + ex.ToString, False)

            End Try

            ' Even after an outer error, a non-Nothing envelope is returned; callers get Nothing
            ' only from the feature class or cursor overloads.
            Return pEnv1
        End Function


    End Class


    ''' <summary>
    ''' An Exception exposed to COM under the fixed identity strings declared inside it, so COM
    ''' clients can create and catch it as a framework error.
    ''' </summary>
    <ComClass(ApError.ClassId, ApError.InterfaceId, ApError.EventsId)>
    Public Class ApError
        Inherits Exception

        ''' These  GUIDs provide the COM identity for this class 
        ''' and its COM interfaces. If you change them, existing 
        ''' clients will no longer be able to access the class.
        Public Const ClassId As String = "f20ecf43-a232-4a5d-a21c-f0b95420d380"
        Public Const InterfaceId As String = "aaf5836b-b5a9-4ab5-9dc4-03c39fe67e3a"
        Public Const EventsId As String = "1ddda2d9-6dbf-47da-8e9d-052ae46aa95c"

        Public Sub New()
        End Sub

        'Use the following methods to define the properties and methods 
        'exposed on the default interface of the class.


        Public Sub New(Msg As String)
            MyBase.New(Msg)
        End Sub
        ''' <summary>
        ''' Keeps the underlying exception as InnerException, so the original cause and stack trace
        ''' travel with the message.
        ''' </summary>
        Public Sub New(Msg As String, innerException As Exception)
            MyBase.New(Msg, innerException)
        End Sub
        ''' <summary>
        ''' Returns the Message set by the constructor. For the parameterless constructor this is
        ''' the framework's default exception text.
        ''' </summary>
        Public Function GetErrMsg() As String
            Return Message
        End Function
    End Class

End Namespace
