' Holds the shared names, codes and unit factors that the GeoHMS tools use to find map layers,
' table fields and XML configuration sections, together with shared ArcObjects helper routines.
' Layer and form work runs through ApLayers collections: the helpers look layers up by tag name,
' mark them for input and pass them to ApConfig.FindApLayers, or apply renderers from layer files
' under ApConfig.AppPath. Other helpers read raster cells, search the map for feature layers,
' buffer geometry and stamp DRAINID values on features that intersect polygons.
' CopyApLayerConfigNodes moves Layer nodes between two configuration sections through
' ApConfigWork.pApProgMgr.XMLMgr. HMSConfigNodeName and ProjectID are process-wide shared state,
' and several routines report failure by returning the negated count of work already done.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt


''' <summary>
''' Every member is Shared, so callers use the class name directly; inheriting ApConfig lets the
''' helpers call inherited members such as Write2Log and ProgDebugLevel without qualification.
''' </summary>
Public Class HMSConfig
    Inherits ApConfig

    ''' <summary>
    ''' Values are distinct powers of two (1, 2, 4), so they can be combined with Or and tested with
    ''' And.
    ''' </summary>
    Enum FolderSearchType
        StartWith = 1
        EndWith = 2
        Contains = 4
    End Enum

    ''' <summary>
    ''' Point roles are numbered 0 through 6 consecutively, with BatchPoint kept apart from that
    ''' run.
    ''' </summary>
    Enum HMSPointType
        Outlet = 0
        Source = 1
        MidPoint = 2
        StartPoint = 3
        StartMidPoint = 4
        Reservoir = 5
        Diversion = 6

        BatchPoint = 15
    End Enum


    ''' <summary>
    ''' Node kinds use distinct bit values 1, 2 and 4 like FolderSearchType.
    ''' </summary>
    Enum HMSNodeType
        BasinNode = 1
        JunctionNode = 2
        PseudoNode = 4
    End Enum

    Enum HMSLinkType
        BasinLink = 1
        ReachLink = 2
    End Enum


    ''' <summary>
    ''' One shared form reference for the whole process; whatever assigns it replaces the previous
    ''' form for every caller.
    ''' </summary>
    Public Shared FRM_HMSELEMENTLIST As frmHMSElementList

    ''' <summary>
    ''' GetRasterValue returns MISSINGCODE when the identify call or the numeric conversion throws.
    ''' </summary>
    Public Const MISSINGCODE As Integer = -9999
    Public Const HMSJunctionID As Integer = -1

    ''' <summary>
    ''' Cell size kept as a Double so area and distance arithmetic with it stays in floating point.
    ''' </summary>
    Public Const HRAP_CELLSIZE As Double = 4762.5

    Public Const GEOHMSTOOLS_NAME As String = "GARNEMEX-GeoHMS"

    Public Const GEOHMS_SCEHEMANAME = "GeoHMSSchema.mdb"

    Public Const XML_CONFIG As String = "BrinoDor.xml"

    Public Const MSG_XML_CONFIG_FAILED As String = "Could not load GeoHMS configuration. Please check the installation and try again!"
    Public Const MSG_MAP_NOT_SAVED As String = "Please add data with appropriate projection to the map, save and try again!"

    Public Const MSG_PROBLEM_DEFINITION As String = "Could not get input/output definition. Operation cancelled!"

    Public Const K_CHMHelpTopicPrefix As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#"

    Public Const ApFramework9PROGID As String = "ApFramework.ApProgWorkMgr"

    Public Const HMSCONFIGKEY As String = "GeoHMSConfig"

    Public Const UTILSGENKEY As String = "UTILSGEN"

    Public Const SOURCEFIELD As String = "SOURCEFIELD"
    Public Const DIMENSION As String = "DIMENSION"

    ''' <summary>
    ''' Multiply miles by this to get meters, e.g. 2 miles × 1609.344 = 3218.688 m.
    ''' </summary>
    Public Const METERSINMILE As Double = 1609.344
    Public Const METERSINKM As Integer = 1000

    ''' <summary>
    ''' Multiply meters by this to get feet, e.g. 10 m × 3.280839895 ≈ 32.81 ft.
    ''' </summary>
    Public Const FEETINMETER As Double = 3.280839895
    ''' <summary>
    ''' Multiply square kilometers by this to get square miles, e.g. 10 km² × 0.386102159 ≈ 3.861
    ''' mi².
    ''' </summary>
    Public Const SQMILEINSQKM As Double = 0.386102159

    Public Const MODCLARK As String = "GC"

    Public Const DSSVUEEXE_NAME As String = "GARNEMEX-DSSVue.exe"


    'ApDataBase LayerFile Configuration
    Public Const C_PARAMLAYER As String = "PARAMLAYER"
    ''' <summary>
    ''' Attribute keys used to describe how a parameter layer links to its source layer by primary
    ''' and foreign key.
    ''' </summary>
    Public Const C_PARAMFIELD As String = "PARAMFIELD"
    Public Const C_SOURCELAYER As String = "SOURCELAYER"
    Public Const C_SOURCEFIELD As String = "SOURCEFIELD"
    Public Const C_PRIMARYKEY As String = "PRIMARYKEY"
    Public Const C_FOREIGNKEY As String = "FOREIGNKEY"

    ''' <summary>
    ''' Backing store for ProjectID; being Shared, one value serves every caller in the process.
    ''' </summary>
    Private Shared m_projectID As Long

    ''' <summary>
    ''' Shared so that one map view name and one active project name are seen by all tools at once.
    ''' </summary>
    Public Shared MainProjectViewName As String
    Public Shared ActiveProjectName As String


    ''' <summary>
    ''' Tag names of the data management views, looked up in the configuration by these exact
    ''' strings.
    ''' </summary>
    Public Const K_DATAMGTMAIN As String = "DataManagementMainView"
    Public Const K_DATAMGTPROJECTSETUP As String = "DataManagementProjectSetup"
    Public Const K_DATAMGTPROJECT As String = "DataManagementProjectView"
    Public Const K_DATAMGTBASINPROCESSING As String = "DataManagementBasinProcessing"
    Public Const K_DATAMGTBASINCHARACT As String = "DataManagementBasinCharacteristics"
    Public Const K_DATAMGTHYDROPARAMS As String = "DataManagementHydroParameters"
    Public Const K_DATAMGTHMS As String = "DataManagementHMS"

    Public Const Lyr_MainProject As String = "MainProjectPoint"

    'Layer names
    Public Const LN_PROJECTAREA As String = "ProjectArea"
    ''' <summary>
    ''' Layer tag names; toggleHMSLegend builds layer file names from tag names, so renaming one
    ''' means renaming its .lyr file too.
    ''' </summary>
    Public Const LN_PROJECTPOINT As String = "ProjectPoint"
    Public Const LN_DEM As String = "DEM"
    Public Const LN_AGREEDEM As String = "AgreeDEM"
    Public Const LN_AGREESTREAM As String = "AgreeStream"
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_MAINVIEWDEM As String = "MainViewDEM"
    Public Const LN_HYDRODEM As String = "HydroDEM"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"

    Public Const LN_STREAMGRID As String = "StreamGrid"
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"

    Public Const LN_RIVER As String = "River"
    Public Const LN_Profile As String = "Line2Profile"
    Public Const LN_ROUTE_MUSK_CUNGE As String = "Route_MuskingumCunge"

    Public Const LN_BASINHEADER As String = "BasinHeader"

    Public Const LN_STREAMLINKGRID As String = "StreamLink"

    Public Const LN_SNAPSTREAMGRID As String = "SnapStreamGrid"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"
    Public Const LN_SUBBASINPOINT As String = "SubbasinPoint"
    Public Const LN_SUBBASIN As String = "Subbasin"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    Public Const LN_CENTROID As String = "Centroid"

    ''' <summary>
    ''' These two names differ only in letter case; a case-insensitive comparison such as the
    ''' CompareMethod.Text one used in this class treats them as the same name.
    ''' </summary>
    Public Const LN_LOGESTFLOWPATH As String = "LongestFlowpath"
    Public Const LN_LONGESTFLOWPATH As String = "LongestFlowPath"
    Public Const LN_CENTROIDALLOGESTFLOWPATH As String = "CentroidalLongestFlowPath"
    Public Const LN_TEMPPOLYGRID As String = "TempPolyGrid"
    Public Const LN_TEMPPOINT As String = "TempPoint"

    Public Const LN_HISTORYTABLE As String = "HMSHISTORY"

    Public Const LN_CNGRID As String = "CNGrid"
    Public Const LN_RAINFALL2YR As String = "Rainfall2Yr" 'Rainfall:2YR/100YR/24H/BSN 
    Public Const LN_RAINFALLDESIGN As String = "RainfallDesign"  'Rainfall:DESGN/BSN  User Defined
    Public Const LN_SLOPE As String = "Slope"

    Public Const LN_HMSJUNCTION As String = "HMSJunction"
    Public Const LN_HMSNODE As String = "HMSNode"
    Public Const LN_HMSLINK As String = "HMSLink"


    Public Const LN_CNLOOKUP As String = "CNLookUp"
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_STYPE_LUSE_CN As String = "SoilLUCNGrid" 'LandUse_Stype_CN
    Public Const LN_CNSTAT As String = "CNStat"

    Public Const LN_FLOW_BREAKPOINTS As String = "FlowBreakPoints"
    Public Const LN_BATCHPOINT As String = "BatchPoint"
    Public Const LN_OUTLETPOINT As String = "OutletPoint"

    Public Const LN_FLOWLENGTH As String = "FlowLength"

    Public Const LN_HRAP As String = "HRAP_Alb"
    Public Const LN_SHG As String = "SHG_Layer"
    Public Const LN_GRIDCELLINTERSECT As String = "GridCellIntersect"
    Public Const LN_GRIDCELLINTERSECTDESC As String = "Grid Cell Intersection"
    Public Const LN_SUBBASINPROJ As String = "SubbasinProj"
    Public Const LN_NEXRAD As String = "NexradPoly"
    Public Const LN_GAGEPOINT As String = "GagePoint"
    Public Const LN_GAGEPOLY As String = "GagePoly"
    Public Const LN_INTERSECTPOLY As String = "IntersectPoly"
    Public Const LN_PARAMLAYER As String = "ParamLayer"
    Public Const LN_INTERSECTTO As String = "IntersectTo"

    Public Const LN_POINT As String = "Point"

    ''' <summary>
    ''' Field names looked up with FindField or read by name; UpdateDrainIDField depends on
    ''' FN_HYDROID and FN_DRAINID matching the table schema.
    ''' </summary>
    Public Const FN_PRECIPGAGE As String = "PRECIPGAGE"
    Public Const FN_TOTSTORMPRECIP As String = "TOTSTORMPRECIP"
    Public Const FN_ISHEAD As String = "ISHEAD"
    Public Const FN_ISDONE As String = "ISDONE"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_TYPE As String = "TYPE"
    Public Const FN_ELEMTYPE As String = "HYELEMTYPE"
    Public Const FN_DESC As String = "DESCRIPTION"
    Public Const FN_DESCRIPT As String = "DESCRIPT"
    Public Const FN_METADATA As String = "METADATA"
    Public Const FN_HYDROID As String = "HYDROID"
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"
    Public Const FN_LINKTYPE As String = "LINKTYPE"
    Public Const FN_SCHEMAROLE As String = "SCHEMAROLE"
    Public Const FN_FROMNODEID As String = "FROMNODEID"
    Public Const FN_TONODEID As String = "TONODEID"
    Public Const FN_SRCTYPE As String = "SRCTYPE"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_CANVASX As String = "CANVASX"
    Public Const FN_CANVASY As String = "CANVASY"
    Public Const FN_FROMCANVASX As String = "FROMCANVASX"
    Public Const FN_FROMCANVASY As String = "FROMCANVASY"
    Public Const FN_PROJECTID As String = "PROJECTID"
    Public Const FN_ISREMOVED As String = "ISREMOVED"
    Public Const FN_ISINTERACTIVE As String = "ISINTERACTIVE"

    Public Const FN_RIVERLENGTH As String = "RIVLEN"
    Public Const FN_ENDPOINTS_SLOPE As String = "SLP"
    Public Const FN_USELEVATION As String = "ELEVUP"
    Public Const FN_DSELEVATION As String = "ELEVDS"
    Public Const FN_ELEVATION As String = "ELEVATION"
    Public Const FN_ELEVATION10 As String = "ELEV10"
    Public Const FN_ELEVATION85 As String = "ELEV85"
    Public Const FN_1085POINTS_SLOPE As String = "SLP1085"

    Public Const FN_GRIDCODE As String = "GRIDCODE"
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_DRAINID As String = "DRAINID"
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID"
    Public Const FN_FROMNODE As String = "FROM_NODE"
    Public Const FN_TONODE As String = "TO_NODE"
    Public Const FN_LENGTHDOWN As String = "LENGTHDOWN"
    Public Const FN_RANK As String = "RANK"
    Public Const FN_LONGESTFLOWLENGTH As String = "LONGESTFL"
    Public Const FN_CENTROIDALFLOWLENGTH As String = "CENTROIDALFL"
    Public Const FN_HYDROIDORG As String = "HIDORG"
    Public Const FN_HYDROIDNEW As String = "HIDNEW"
    Public Const FN_STATUS As String = "STATUS"
    Public Const FN_DATETIME As String = "DATETIME"

    Public Const FN_CN As String = "CN"
    Public Const FN_BASINCN As String = "BASINCN"
    Public Const FN_SOILCODE As String = "SOILCODE"
    Public Const FN_LANDUSE_SOIL As String = "LUSOIL"
    Public Const FN_DOWNELEMID As String = "DOWNELEMID"
    Public Const FN_RAINFALL2YR As String = "RAIN2YR"
    Public Const FN_BASINSLOPE As String = "BASINSLOPE"
    Public Const FN_CHANNELSHAPE As String = "CHNSHAPE"
    Public Const FN_CHANNELSHAPEMUSK As String = "CHNSHAPEMUSK"
    Public Const FN_CHANNELSHAPEKINE As String = "CHNSHAPEKINE"
    Public Const FN_CHANNELWIDTH As String = "CHNWIDTH"
    Public Const FN_CHANNELSLOPE As String = "CHNSDSLP"
    Public Const FN_CHANNELN As String = "CHNMANN"
    Public Const FN_BASINLAG As String = "BASINLAG"
    Public Const FN_LAGMETHOD As String = "LAGMETHOD"
    Public Const FN_TC As String = "TC"
    Public Const FN_PCTIMP As String = "PCTIMP"
    Public Const FN_INITABST As String = "INITABST"
    Public Const FN_LOSSMET As String = "LOSSMET"
    Public Const FN_TRANSMET As String = "TRANSMET"
    Public Const FN_BASEFLOWTYPE As String = "BASEMET"
    Public Const FN_LASTDATE As String = "LASTDATE"
    Public Const FN_LASTTIME As String = "LASTTIME"
    Public Const FN_VERSION As String = "VERSION"
    Public Const FN_ROUTEMET As String = "ROUTEMET"
    Public Const FN_LANDUSE As String = "LANDUSE"
    Public Const FN_PCTA As String = "PCTA"
    Public Const FN_PCTB As String = "PCTB"
    Public Const FN_PCTC As String = "PCTC"
    Public Const FN_PCTD As String = "PCTD"
    Public Const FN_A As String = "A"
    Public Const FN_B As String = "B"
    Public Const FN_C As String = "C"
    Public Const FN_D As String = "D"
    Public Const FN_VALUE As String = "LUVALUE"
    Public Const FN_CUM_AREA As String = "CUMAREA"
    Public Const FN_PCT_AREA As String = "PCTAREA"

    Public Const FN_SHEET_SLOPE As String = "SHSLOPEFPF"
    Public Const FN_CONSHEET_SLOPE As String = "CONSHSLOPEFPF"
    Public Const FN_CHANNEL_SLOPE As String = "CHSLOPEFPF"
    Public Const FN_SHEET_LENGTH As String = "SHLENGTHFT"
    Public Const FN_CONSHEET_LENGTH As String = "CONSHLENGTHFT"
    Public Const FN_CHANNEL_LENGTH As String = "CHLENGTHFT"
    Public Const FN_BATCHDONE As String = "BATCHDONE"
    Public Const FN_SNAPON As String = "SNAPON"

    Public Const FN_DEF_TRANS As String = "DEFTRANSMET"
    Public Const FN_DEF_LOSS As String = "DEFLOSSMET"
    Public Const FN_DEF_BASEFLOW As String = "DEFBFLOWTYPE"
    Public Const FN_DEF_ROUTE As String = "DEFROUTEMET"

    Public Const FN_PROJ_UNIT As String = "PROJUNIT"

    Public Const FN_CELLX As String = "CELL_X"
    Public Const FN_CELLY As String = "CELL_Y"

    Public Const FN_HRAPX As String = "HRAP_X"
    Public Const FN_HRAPY As String = "HRAP_Y"
    Public Const FN_CELLID As String = "CELL_ID"
    Public Const FN_CELLAREA As String = "CELL_Area"

    Public Const FN_WSHSHGID As String = "WSHSHGID"
    Public Const FN_MODAREA As String = "MOD_AREA"
    Public Const FN_FLOWLENGTH As String = "FLOWLENGTH"
    Public Const FN_GRIDVALUE As String = "VALUE"
    Public Const FN_GRIDMEAN As String = "MEAN"

    Public Const FN_KEYFROM As String = "KEYFROM"
    Public Const FN_KEYTO As String = "KEYTO"
    Public Const FN_PCTFROM As String = "PCTFROM"
    Public Const FN_PCTTO As String = "PCTTO"

    Public Const FN_LATDMS As String = "LATDMS"
    Public Const FN_LONGDMS As String = "LONGDMS"
    Public Const FN_GAGETYPE As String = "GAGETYPE"

    ''' <summary>
    ''' Common message when user cancells a sub task. The main task is completed
    ''' through onCreate. Besides the user cancels the task though dialog box not 
    ''' through onDefault.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const MSG_Cancel As String = "Operation cancelled by the user!"

    ''' <summary>
    ''' Name prefixes for scratch line, polygon and point outputs.
    ''' </summary>
    Public Const TMPNAME_LINE As String = "xxriv"
    Public Const TMPNAME_POLY As String = "xxply"
    Public Const TMPNAME_POINT As String = "xxpnt"

    Public Const C_Threshold As String = "Threshold"

    ''' <summary>
    ''' Fully qualified class name string of the unique-ID manager extension, used where that
    ''' extension is looked up by name.
    ''' </summary>
    Public Const UniqueIDMgrName As String = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
    ' XML  Element names ———————————————————————
    ' add these constant to the key_names in ApFramework Apconfig


    Public Shared C_HydroConfigNodeName As String = "HydroConfig"
    ''' <summary>
    ''' Unlike the constants above, these XML element names are Shared fields, so code can reassign
    ''' them at run time and every later lookup sees the new value.
    ''' </summary>
    Public Shared C_FrameworkConfigNodeName As String = "FrameworkConfig"

    Public Shared C_WATERSHED As String = "WATERSHED"
    Public Shared C_RIVERLINE As String = "RIVERLINE"
    Public Shared C_APPLICATION As String = "APPLICATION"
    Public Shared C_MAP As String = "MAP"
    Public Shared C_MSG As String = "MSG"
    Public Shared C_APPROGMGR As String = "ApProgworkMgr"

    Public Shared C_HMSCONFIG As String = "HMSCONFIG"
    Public Shared C_NAME As String = "NAME"
    Public Shared C_DESC As String = "DESC"

    Public Shared C_DIVERSION As String = "Diversion"   '1
    Public Shared C_RESERVOIR As String = "Reservoir"   '2
    Public Shared C_SINK As String = "Sink"    '3
    Public Shared C_SOURCE As String = "Source"     '4
    Public Shared C_JUNCTION As String = "Junction"     '-1
    Public Shared C_SUBBASIN As String = "Subbasin"     '-2

    ''' <summary>
    ''' Declared without an As clause, so under the project's type settings these are not pinned to
    ''' String.
    ''' </summary>
    Public Shared C_BOTTOMPOINTS = "BottomPoints"
    Public Shared C_TOPPOINTS = "TopPoints"

    ''' <summary>
    ''' The getter returns GEOHMSTOOLS_NAME on every read, whatever value is assigned through the
    ''' setter.
    ''' </summary>
    Public Shared Property ToolsCategory As String
        Get
            ToolsCategory = GEOHMSTOOLS_NAME
        End Get
        Set(value As String)

        End Set
    End Property


    ''' <summary>
    ''' Backing field for HMSConfigNodeName; empty until a caller sets it.
    ''' </summary>
    Private Shared m_hmsConfigNodeName As String
    ''' <summary>
    ''' Lazily defaults to HMSCONFIGKEY: when the field is Nothing or "", the getter stores and
    ''' returns the key, so assigning "" reverts to the default on the next read.
    ''' </summary>
    Public Shared Property HMSConfigNodeName() As String
        Get
            If m_hmsConfigNodeName = "" Then
                m_hmsConfigNodeName = HMSCONFIGKEY
            End If
            Return m_hmsConfigNodeName
        End Get
        Set(ByVal Value As String)
            m_hmsConfigNodeName = Value
        End Set
    End Property


    ''' <summary>
    ''' Shared project identifier read and written through m_projectID, with no validation on set.
    ''' </summary>
    Public Shared Property ProjectID() As Long
        Get
            Return m_projectID
        End Get
        Set(ByVal Value As Long)
            m_projectID = Value
        End Set
    End Property

    ''' <summary>
    ''' Switches the HMSNode and HMSLink layers between their HMS renderers and the default ones,
    ''' then refreshes the map; returns True on success and False if any step throws.
    ''' </summary>
    Public Shared Function toggleHMSLegend(ByVal cApLayers As ApLayers, ByVal bUseHMSRenderer As Boolean, Optional ByVal bRefresh As Boolean = True) As Boolean
        Dim flayer As ApLayer, pNodeLayer As ApLayer
        Dim pFeatLayer As IFeatureLayer, pNodeFeatLayer As IFeatureLayer
        Dim sLayerFile As String
        Dim lStartTick As Long
        ' Start tick is kept only for the elapsed-time entry written to the log in Finally.
        lStartTick = DateTime.Now.Ticks
        toggleHMSLegend = True

        Try

            ' Tag names here match LN_HMSNODE and LN_HMSLINK; if either layer is missing, the next
            ' line throws and the Catch returns False.
            pNodeLayer = cApLayers.GetApLayerByTagName("HMSNode")
            flayer = cApLayers.GetApLayerByTagName("HMSLink")
            pNodeFeatLayer = pNodeLayer.pLayer
            pFeatLayer = flayer.pLayer

            ' Renderer file path is AppPath & "lyrfiles\" & TagName & "_HMS.lyr", e.g.
            ' "HMSNode_HMS.lyr" for the node layer.
            If bUseHMSRenderer Then
                sLayerFile = ApConfig.AppPath & "lyrfiles\" & pNodeLayer.TagName & "_HMS.lyr"
                ApConfig.setLayerRenderer(pNodeFeatLayer, sLayerFile)

                sLayerFile = ApConfig.AppPath & "lyrfiles\" & flayer.TagName & "_HMS.lyr"
                ApConfig.setLayerRenderer(pFeatLayer, sLayerFile)
            Else
                ' With empty strings, ApConfig.setApLayerRenders is asked to reapply the renderers
                ' for the whole collection rather than just the two HMS layers.
                ApConfig.setApLayerRenders(cApLayers, "", "")
            End If

            ' bRefresh is passed for both refresh flags, so passing False skips the redraw
            ' entirely.
            ApConfig.refreshMap(bRefresh, bRefresh)
            toggleHMSLegend = True

        Catch ex As Exception
            ' An exception whose message is exactly "20000" is handled silently; any other shows a
            ' message box. Both cases return False.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox("HMSConfig.ToggleHMSLegend, " & ex.ToString)
            toggleHMSLegend = False

        Finally

            ' Bit 1 of ProgDebugLevel turns on timing entries in the log.
            If (ProgDebugLevel And 1) = 1 Then ApConfig.Write2Log("HMSLegend completed. ", True, lStartTick)
            ' cApLayers is passed ByVal, so clearing it here drops only this local reference; the
            ' caller's collection is untouched.
            cApLayers = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Reads the cell value under pPoint through IIdentify on the raster layer; the result is the
    ''' Double default 0 when nothing is identified or the cell shows "NoData", and MISSINGCODE
    ''' (-9999) when anything throws.
    ''' </summary>
    Public Shared Function GetRasterValue(ByVal pRasterLayer As IRasterLayer, ByVal pPoint As IPoint) As Double
        Dim pIArray As IArray, pRasterIdentifyObj As IRasterIdentifyObj
        Dim lStartTick As Long
        lStartTick = DateTime.Now.Ticks
        Dim pIdentify As IIdentify


        Try
            ' Implicit cast to IIdentify; a layer that does not support it throws and falls to
            ' MISSINGCODE.
            pIdentify = pRasterLayer
            pIArray = pIdentify.Identify(pPoint)
            If Not (pIArray Is Nothing) Then
                ' Only the first identify result is used, so with several results the rest are
                ' ignored.
                pRasterIdentifyObj = pIArray.Element(0)
                If pRasterIdentifyObj.MapTip <> "NoData" Then
                    ' The value comes from the MapTip text; text that CDbl cannot convert throws
                    ' and yields MISSINGCODE.
                    GetRasterValue = CDbl(pRasterIdentifyObj.MapTip)
                End If
            End If
        Catch ex As Exception
            GetRasterValue = MISSINGCODE
        Finally
            ' COM objects are released in Finally so they are freed on both the success and
            ' failure paths.
            If Not (pRasterIdentifyObj Is Nothing) Then Marshal.ReleaseComObject(pRasterIdentifyObj)
            pRasterIdentifyObj = Nothing
            If Not (pIArray Is Nothing) Then Marshal.ReleaseComObject(pIArray)
            pIArray = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Joins every geoprocessor message, each preceded by a newline, e.g. messages "A" and "B" give
    ''' vbNewLine &amp; "A" &amp; vbNewLine &amp; "B"; with zero messages the loop never runs and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String
        Dim count As Long
        Dim i As Long
        count = gpResult.MessageCount
        For i = 0 To count - 1
            ReturnGPMessages = ReturnGPMessages + vbNewLine + gpResult.GetMessage(i)

        Next

    End Function

    ''' <summary>
    ''' Returns the single feature layer whose feature class alias, after its last ".", matches
    ''' sLayerDatabaseName ignoring case; top-level layers and the direct children of top-level
    ''' group layers are searched, and deeper nesting is not.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        'find FeatureLayers by the database name
        Dim i As Integer, j As Integer, length As Integer = 0, count As Integer = 0
        Dim pLayer As IFeatureLayer = Nothing
        Try
            Dim pApLayer As ILayer
            Dim pComposite As ICompositeLayer
            Dim pGrpLayer As IGroupLayer

            For i = 0 To map.LayerCount - 1
                pApLayer = map.Layer(i)
                ' A group layer is not an IFeatureLayer, so this branch and the feature layer
                ' check below never both run for one layer.
                If TypeOf pApLayer Is IGroupLayer Then
                    pGrpLayer = pApLayer
                    pComposite = pGrpLayer
                    For j = 0 To pComposite.Count - 1
                        If TypeOf pComposite.Layer(j) Is IFeatureLayer Then
                            pLayer = pComposite.Layer(j)
                            Dim pFeatureClas As IFeatureClass
                            pFeatureClas = pLayer.FeatureClass
                            If pFeatureClas IsNot Nothing Then
                                ' Alias "db.owner.Catchment" splits to three parts and part 2,
                                ' "Catchment", is compared; an alias with no dot is compared
                                ' whole.
                                Dim splitArray() As String = pFeatureClas.AliasName.Split(".")
                                length = splitArray.GetLength(0) - 1
                                If StrComp(splitArray(length), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                    ReturnFeatureLayerByDatabaseName = pLayer
                                    count = count + 1
                                End If
                            End If
                        End If
                    Next
                End If


                ' Layers with no feature class, such as broken data sources, are skipped rather
                ' than matched.
                If TypeOf pApLayer Is IFeatureLayer Then
                    pLayer = pApLayer
                    Dim pFeatureClas As IFeatureClass
                    pFeatureClas = pLayer.FeatureClass
                    If pFeatureClas IsNot Nothing Then
                        Dim splitArray() As String = pFeatureClas.AliasName.Split(".")
                        length = splitArray.GetLength(0) - 1
                        If StrComp(splitArray(length), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pLayer
                            count = count + 1
                        End If
                    End If
                End If
            Next

            ' An ambiguous name matches nothing: two or more hits return Nothing, as do zero hits,
            ' because the function value is then never assigned.
            If count > 1 Then ReturnFeatureLayerByDatabaseName = Nothing

        Catch ex As Exception
            ReturnFeatureLayerByDatabaseName = Nothing

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Keeps only entries that parse as Integer, in order, e.g. {"3", "x", "7"} gives [3, 7]; a
    ''' Nothing array throws inside the loop, is logged, and the function returns Nothing.
    ''' </summary>
    Public Shared Function Array2IntList(ByVal arrVal() As String) As List(Of Integer)
        Dim pList As List(Of Integer)
        Dim lVal As Integer
        Try
            pList = New List(Of Integer)
            For Each sVal As String In arrVal
                If Integer.TryParse(sVal, lVal) Then
                    pList.Add(lVal)
                End If
            Next
            Array2IntList = pList
        Catch ex As Exception
            Write2Log("Array2IntList, -738 " & ex.ToString, False)
        End Try
    End Function


    ''' <summary>
    ''' For each polygon in lFeatures, writes its HYDROID into DRAINID of intersecting fcTarget
    ''' features and returns how many features were stored.
    ''' </summary>
    Public Shared Function UpdateDrainIDField(ByVal fcTarget As IFeatureClass, _
                                    ByVal lFeatures As List(Of IFeature)) As Integer

        'create a spatial searcher
        Dim pFeatCursor1 As IFeatureCursor
        ' Line targets are tested by their midpoint, not by plain intersection, so a line crossing
        ' several polygons is assigned only to the polygon holding its midpoint.
        Dim bDoBuffer As Boolean
        Dim lCount As Integer
        lCount = 0
        If fcTarget.ShapeType = esriGeometryType.esriGeometryPolyline Or fcTarget.ShapeType = esriGeometryType.esriGeometryLine Then
            bDoBuffer = True
        Else
            bDoBuffer = False
        End If

        Try
            ' Without a DRAINID field nothing is written and 0 is returned.
            Dim drainIDIndx As Integer = fcTarget.Fields.FindField(FN_DRAINID)
            If drainIDIndx >= 0 Then
                'Now find the drainIDs for hydrounits
                '   field HYDROID has a lookup to the drainID field
                Dim rows As List(Of String)
                Dim pHRow As IFeature
                Dim pHPoly As IPolygon
                Dim pRelOp As IRelationalOperator
                Dim pLine As IPolyline
                Dim pPoint As IPoint
                For Each pHRow In lFeatures
                    ' Each input feature must be a polygon; any other shape fails this cast and
                    ' ends the whole run in the outer Catch.
                    pHPoly = pHRow.ShapeCopy
                    If Not pHPoly.IsEmpty Then
                        Dim sValue As Integer
                        ' The polygon's HYDROID is read once and written to every matching target
                        ' feature.
                        sValue = ApConfigWork.pApUtilsGen.GetValue(pHRow, FN_HYDROID)
                        Dim pSpaFltr As ISpatialFilter
                        pSpaFltr = New SpatialFilter
                        pSpaFltr.Geometry = pHPoly

                        pSpaFltr.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pSpaFltr.GeometryField = fcTarget.ShapeFieldName
                        ' Relational operator on the polygon, used only for the midpoint test of
                        ' line targets.
                        pRelOp = pHPoly
                        Try
                            ' A non-recycling cursor returns a distinct feature object per row, so
                            ' each one can be edited and stored on its own.
                            pFeatCursor1 = fcTarget.Search(pSpaFltr, False)
                            pHRow = pFeatCursor1.NextFeature
                            While Not (pHRow Is Nothing)
                                ' Where polygons overlap or share a boundary, a target feature may
                                ' be written more than once, the last polygon in lFeatures wins,
                                ' and each store adds to the count.
                                If bDoBuffer Then
                                    pLine = pHRow.ShapeCopy
                                    If Not (pLine Is Nothing) Then
                                        If Not (pLine.IsEmpty) Then
                                            pPoint = New ESRI.ArcGIS.Geometry.Point
                                            ' Ratio 0.5 with asRatio True places the point at half
                                            ' the line's length, e.g. 50 m along a 100 m line.
                                            pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                                            ' A midpoint on the polygon boundary is not disjoint,
                                            ' so it still counts as inside.
                                            If Not (pRelOp.Disjoint(pPoint)) Then
                                                pHRow.Value(drainIDIndx) = sValue
                                                pHRow.Store()
                                                lCount = lCount + 1
                                            End If
                                        End If

                                    End If
                                Else
                                    ' Point and polygon targets take the value for any
                                    ' intersection with the polygon.
                                    pHRow.Value(drainIDIndx) = sValue
                                    pHRow.Store()
                                    lCount = lCount + 1
                                End If


                                pHRow = pFeatCursor1.NextFeature
                            End While
                        Catch ex As Exception
                        Finally
                            ' An error inside one polygon's search is swallowed here and the loop
                            ' moves on to the next polygon.
                            If Not (pFeatCursor1 Is Nothing) Then Marshal.ReleaseComObject(pFeatCursor1)
                            pFeatCursor1 = Nothing
                        End Try
                    End If
                Next
            End If

        Catch ex As Exception
            Write2Log("UpdateDrainIDField,-810 " & ex.ToString, False)
            ' Failure is signalled by sign: if 12 features were stored before the error, -12 is
            ' returned; an error before any store returns 0, the same as no work.
            lCount = -1 * lCount
        Finally
            If Not (pFeatCursor1 Is Nothing) Then Marshal.ReleaseComObject(pFeatCursor1)
            pFeatCursor1 = Nothing
        End Try

        ' Stores go through Store on each feature, so edits follow whatever edit session the
        ' caller has open.
        Return lCount

    End Function

    ''' <summary>
    ''' Fills cApLayers through ApConfig.FindApLayers using fixed form layout settings and the
    ''' current HMSConfigNodeName; returns that call's result, or 2 with sMsg set when an exception
    ''' occurs.
    ''' </summary>
    Overloads Public Shared Function FindLayers(ByRef cApLayers As ApLayers, ByVal sHelpTopic As String, ByRef sMsg As String) As Integer
        FindLayers = 0
        Dim iUseCustForm As Integer = 0

        Dim pApp As ApProgworkMgr
        Dim sTitle As String
        Dim sHelpFileName As String
        Dim iVerify As Integer
        Dim nCols As Integer
        Dim iGap As Integer
        Dim iMinInputWidth As Integer
        Dim iMinLabelWidth As Integer
        Dim dChar2Width As Double
        Dim iUseDescName As Integer
        Dim oApForm As ApForm
        Dim sConfigNodeName As String
        Try
            pApp = ApConfigWork.apProgMgr
            sTitle = "Data Management."
            ' Help file path is built from the executable folder and the inherited helpFileName.
            sHelpFileName = getExePath() + helpFileName

            iVerify = 1
            nCols = 1
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 100
            dChar2Width = 0.85
            iUseDescName = 1
            oApForm = Nothing
            ' Reads the shared property, so a node name set earlier by another tool is used here
            ' too.
            sConfigNodeName = HMSConfigNodeName

            If iUseCustForm = 0 Then
                oApForm = Nothing
            Else
                oApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If


            ' The trailing argument 1 is passed through unchanged to FindApLayers, as in
            ' FindApLayersDataMgr.
            FindLayers = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg _
                , sTitle,
                sHelpFileName, sHelpTopic, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, _
                dChar2Width, iUseDescName, oApForm, 1)

        Catch ex As Exception
            ' Exceptions overwrite any earlier sMsg with a message prefixed by this routine's
            ' name.
            FindLayers = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Builds an ApLayers collection from pApLayersNode through the program manager, marks every
    ''' layer as an optional input, then hands it to FindApLayers under HMSConfigNodeName; on a
    ''' missing node or an empty collection it shows a message and returns 0.
    ''' </summary>
    Public Shared Function FindApLayersDataMgr(ByVal pApLayersNode As Xml.XmlNode, ByVal ConfigNodeName As String, ByRef sMsg As String, _
            ByVal sTitle As String, _
            ByVal sHelpFileName As String, ByVal sHelpTopic As String, _
            Optional ByVal iVerify As Integer = 1, _
            Optional ByVal iUseCustForm As Integer = 0, _
            Optional ByVal nCols As Integer = 1, _
            Optional ByVal iGap As Integer = 5, _
            Optional ByVal iMinInputWidth As Integer = 100, _
            Optional ByVal iMinLabelWidth As Integer = 110, _
            Optional ByVal dChar2Width As Double = 0.75, _
            Optional ByVal iUseDescName As Integer = 1, _
            Optional ByVal oApForm As ApForm = Nothing) As Integer

        Dim pApLayer As ApLayer
        Dim cApLayers As ApLayers

        ' Exit Function leaves the Integer result at its default of 0.
        If pApLayersNode Is Nothing Then
            Dim sTmp As String
            sTmp = "ApLayers node is nothing"
            MsgBox(sTmp)
            Exit Function
        End If
        'get the apLayers object
        cApLayers = ApConfigWork.apProgMgr.GetApLayers(pApLayersNode, "TagName")

        'mark them for input
        If Not cApLayers Is Nothing AndAlso cApLayers.Count > 0 Then
            'mark all layers for input
            For Each pApLayer In cApLayers.Values
                ' AllowNull lets the form accept a layer left unset, so every layer in this
                ' collection is optional.
                pApLayer.ForInput = True
                pApLayer.AllowNull = True
            Next

            'get Data and set values using a form
            FindApLayersDataMgr = ApConfig.FindApLayers(cApLayers, HMSConfigNodeName, _
            sMsg, sTitle, sHelpFileName, sHelpTopic, iVerify, iUseCustForm, nCols, iGap, _
            iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)

        Else
            ' The collection's XML is shown only when it exists; a Nothing collection adds an
            ' empty line.
            MsgBox("In valid ApLayers definition node:" & vbNewLine & If(cApLayers Is Nothing, "", cApLayers.ToXMLString))
        End If

    End Function

    ''' <summary>
    ''' Strict parse of sDateTime against Format; returns False and sets oDateTime to
    ''' DateTime.MinValue on failure.
    ''' </summary>
    Public Shared Function IsDate(ByVal sDateTime As String, _
                    ByVal Format As String, _
                    Optional ByRef oDateTime As DateTime = Nothing) As Boolean

        ' A Nothing format provider makes .NET use the current culture, so month and day names in
        ' Format must match that culture.
        Return DateTime.TryParseExact(sDateTime, Format, Nothing, _
           Globalization.DateTimeStyles.None, oDateTime)

    End Function

    ''' <summary>
    ''' Buffers pGeom by dDist in the geometry's own units and returns the polygon, or Nothing if
    ''' both attempts fail.
    ''' </summary>
    Public Overloads Shared Function try2Buffer(ByVal pGeom As ESRI.ArcGIS.Geometry.IGeometry, ByVal dDist As Double) As ESRI.ArcGIS.Geometry.IPolygon
        try2Buffer = Nothing
        Try
            ' Simplify the polyline so that it does not cross itself. 
            Dim pTopologicalOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator2 = pGeom
            ' Only polylines are simplified on the first attempt; polygons and points are buffered
            ' as they are.
            If TypeOf pGeom Is IPolyline Then
                pTopologicalOperator.IsKnownSimple = False
                pTopologicalOperator.Simplify()
            End If

            ' Get the buffer area from the ITopologicalOperator interface.
            try2Buffer = pTopologicalOperator.Buffer(dDist)
        Catch ex As Exception
            ' The retry casts to ITopologicalOperator4 and simplifies any geometry type before
            ' buffering, so non-line input is also cleaned here.
            Try
                Dim pTopologicalOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator4 = pGeom
                pTopologicalOperator.IsKnownSimple = False
                pTopologicalOperator.Simplify()

                ' Get the buffer area from the ITopologicalOperator interface.
                try2Buffer = pTopologicalOperator.Buffer(dDist)

            Catch ex1 As Exception
                try2Buffer = Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Copies the Layer nodes named in lLayers from one configuration section's MapView to the same
    ''' MapView in another section, and returns how many names found a destination Layers node; on
    ''' an outer error the count so far comes back negated.
    ''' </summary>
    Public Overloads Shared Function CopyApLayerConfigNodes(ByVal lLayers As List(Of String), ByVal MapName As String, _
                                                  ByVal FromConfigNodeName As String, ByVal ToConfigNodeName As String, _
                                                  Optional ByVal bOverWrite As Boolean = True) As Integer
        CopyApLayerConfigNodes = 0
        Dim pFromLayerNode As System.Xml.XmlNode
        Dim pFromLayerMapviewNode As System.Xml.XmlNode
        Dim pExistingLayerMapviewNode As System.Xml.XmlNode
        Dim pToLayerNode As System.Xml.XmlNode
        Dim pToLayerMapViewNode As System.Xml.XmlNode
        Try

            Dim sSourceParent, sConfigParent As String
            Dim xSourceBaseNode As Xml.XmlNode
            ' XPath strings select the MapView by its TagName attribute, so MapName and each layer
            ' name must match exactly, including case.
            sSourceParent = ApConfigWork.K_RootNodeName & "/" & FromConfigNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & MapName & "']/" & ApConfigWork.K_LayersNode
            sConfigParent = ApConfigWork.K_RootNodeName & "/" & ToConfigNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & MapName & "']/" & ApConfigWork.K_LayersNode

            ' The loop runs only if the destination section already holds this MapView's Layers
            ' node; otherwise 0 is returned and nothing is copied.
            xSourceBaseNode = ApConfigWork.pApProgMgr.XMLMgr.GetSectionNode(sConfigParent)


            If Not (xSourceBaseNode Is Nothing) Then
                For Each sLayerName As String In lLayers
                    Try

                        ' A name with no matching source Layer node is skipped without being
                        ' counted.
                        pFromLayerNode = ApConfigWork.pApProgMgr.XMLMgr.GetNodeByName(sSourceParent & "/" & ApConfigWork.K_LayerNode & "[@TagName='" & sLayerName & "']")

                        If Not (pFromLayerNode Is Nothing) Then

                            'Now be ready to copy the node
                            'we need to create a "Layer" node to copy to
                            'under MapView node
                            'First, get the MapLayers node
                            'MapView node with a name=MapName.sMapView under MapViews node

                            pToLayerMapViewNode = ApConfigWork.pApProgMgr.XMLMgr.GetSectionNode(ApConfigWork.K_RootNodeName & "/" & ToConfigNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & MapName & "']/" & ApConfigWork.K_LayersNode, ApConfigWork.pApProgMgr.XMLInMXD)

                            ' The count rises for every layer whose destination node is found,
                            ' including when an existing node is kept, e.g. three names with one
                            ' kept still return 3.
                            If Not (pToLayerMapViewNode Is Nothing) Then
                                ' now find if the layer exists under MapView node
                                pExistingLayerMapviewNode = ApConfigWork.pApProgMgr.XMLMgr.GetChildNodeByName(pToLayerMapViewNode, ApConfigWork.K_LayerNode & "[@TagName='" & sLayerName & "']", True)
                                If Not (pExistingLayerMapviewNode Is Nothing) Then
                                    'the Layer node already under the MapView, replace it if asked
                                    If bOverWrite Then
                                        ' After removal the node is searched again; it comes back
                                        ' Nothing unless a second node with the same TagName
                                        ' remains.
                                        pToLayerMapViewNode.RemoveChild(pExistingLayerMapviewNode)
                                        pExistingLayerMapviewNode = ApConfigWork.pApProgMgr.XMLMgr.GetChildNodeByName(pToLayerMapViewNode, ApConfigWork.K_LayerNode & "[@TagName='" & sLayerName & "']", True)

                                    End If
                                End If

                                ' No existing node left means a plain insert of the source node.
                                If pExistingLayerMapviewNode Is Nothing Then
                                    'insert it under the MapView
                                    ApConfigWork.pApProgMgr.XMLMgr.InsertNodeUnder(pToLayerMapViewNode, pFromLayerNode, True)

                                Else
                                    ' Without overwrite, an existing node is still replaced when
                                    ' its TargetLocation attribute is empty; one with a
                                    ' TargetLocation value is kept as is.
                                    If ApConfigWork.pApProgMgr.XMLMgr.GetAttributeValue(pExistingLayerMapviewNode, ApConfigWork.K_TargetLocation) = "" Then
                                        'replace the TagName existing node here
                                        pToLayerMapViewNode.RemoveChild(pExistingLayerMapviewNode)
                                        ApConfigWork.pApProgMgr.XMLMgr.InsertNodeUnder(pToLayerMapViewNode, pFromLayerNode, True)

                                    End If
                                End If
                                'IncreCtr
                                CopyApLayerConfigNodes = CopyApLayerConfigNodes + 1
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                Next
            End If
        Catch ex1 As Exception
            Write2Log("CopyApLayerConfigNodes: " & ex1.ToString, False)
            ' Errors inside one layer are swallowed, so only a failure outside the per-layer Try,
            ' e.g. while building paths or reading the section, makes the result negative.
            CopyApLayerConfigNodes = -1 * CopyApLayerConfigNodes

        End Try
    End Function


End Class
