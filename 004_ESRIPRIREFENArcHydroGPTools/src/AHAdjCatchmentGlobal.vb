' Builds global adjoint catchments. For each polygon in the CUPolygon layer, the code opens a
' per-unit file geodatabase whose folder and file name come from the polygon's NAME value. It
' walks the CUEdge river edges that intersect that polygon and delineates a global watershed from
' the start of each shortened edge. It then unions that watershed into the AdjointCatchment
' feature whose GRIDID matches each local Catchment the edge crosses. ParameterInfo must run
' before Execute, because it fills cApLayers and gives each layer an Index equal to its parameter
' position; Execute reads the parameter values by that Index, resolves them into layers and passes
' them to the shared DoAdjCatchmentGlobal. When no IGPMessages is supplied, every message and
' error goes to the program manager's SetMsg instead.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.WshpTools

Public Class AHAdjCatchmentGlobal
    Implements IGPFunction2

    Private m_metaDataFile As String = "GlobalAdjointCatchmentProcessing_archydro.xml"
    Private m_helpContextID As Long = 60030035
    ''' <summary>
    ''' Created on demand in ParameterInfo; Validate calls InternalValidate and Execute calls
    ''' UnpackGPValue on it, so ParameterInfo has to have run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    ''' <summary>
    ''' Reused from the current map when one is registered there, otherwise a new manager is loaded
    ''' from ArcHydroTools.xml; Execute passes it on when it resolves layers.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Passed to GetProgMgrInMap even on the first call, while it is still Nothing; it is
    ''' overwritten with the LoadXml result when a fresh manager is created.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Layers keyed by TagName, each carrying the position of its GP parameter, so Execute can pair
    ''' paramvalues.Element(Index) with the right tag.
    ''' </summary>
    Private cApLayers As ApLayers
    Dim i As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "GlobalAdjointCatchmentProcessing"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Global Adjoint Catchment Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pName As IName
            Try
                ' Asks the tool's function factory for the name registered under the same string
                ' that Name returns; any failure is swallowed, and pName is then returned as
                ' Nothing.
                pName = CType((New AHGPFunctionFactory), IGPFunctionFactory).GetFunctionName("GlobalAdjointCatchmentProcessing")
            Catch

            End Try
            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made; the tool always reports itself as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the parameter list from configuration on every read and replaces cApLayers as a
    ''' side effect, so the parameter order and the cached Index values always stay in step.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim pApLayer As ApLayer
            Dim pRootNode As System.Xml.XmlNode
            Dim pApLayers As ApLayers
            Dim pApLayerDS As ApLayer
            Dim idx As Integer
            Dim cGPParameter3 As IGPParameterEdit3
            Dim sMsg As String
            Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                ' Prefers a program manager already attached to the map; m_ahProjName is refreshed
                ' only on that branch, so on the fallback branch it keeps its earlier value.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                ' Reads the DataLayersGlobal layer list defined for
                ' GlobalAdjointCatchmentProcessing in the tool configuration; these layers become
                ' the tool's inputs.
                pRootNode = m_apProgMgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "ApLayers[@TagName='DataLayersGlobal']", "", "")
                pApLayers = m_apProgMgr.GetApLayers(pRootNode, "TagName")
                cApLayers = New ApLayers
                idx = 0
                ' The configured order fixes the parameter order. For example, the third
                ' configured layer gets Index 2, becomes the third GP parameter, and later reads
                ' paramvalues.Element(2) in Execute.
                For Each pApLayer In pApLayers.Values
                    pApLayer.Index = idx
                    pApLayer.ForInput = True
                    ' Resolves the configured tag into the full layer definition for the current
                    ' project; the layer's ForInput flag is copied onto the result on the next
                    ' line.
                    pApLayerDS = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, sMsg, True, ApLayer.ApLayerType.ApLayerUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                    pApLayerDS.ForInput = pApLayer.ForInput
                    ' Every input layer becomes a required parameter, so validation fails until
                    ' all of them are supplied.
                    cGPParameter3 = CType(ApConfigGP.GetGPParameterFromApLayer("", pApLayerDS, pApLayerDS.TagName, esriGPParameterType.esriGPParameterTypeRequired), GPParameter)
                    pParameters.Add(cGPParameter3)
                    pApLayerDS.Index = pApLayer.Index
                    cApLayers.Add(pApLayerDS, pApLayerDS.TagName)
                    idx += 1
                Next

            Catch ex As Exception
                ' Any failure while building the list returns Nothing instead of a partial
                ' parameter list.
                pParameters = Nothing
            Finally
                'cleaning up
                System.GC.Collect()
                ' Runs on both success and failure, forcing collection and finalization so the COM
                ' wrappers created above are released.
                System.GC.WaitForPendingFinalizers()
            End Try

            Return pParameters
        End Get
    End Property

   ''' <summary>
   ''' Builds and caches the parameter definitions once, then hands the actual checking to
   ''' InternalValidate. Any exception is logged and returned as a single error with code 2, so
   ''' validation never throws to the caller.
   ''' </summary>
   Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
      Dim vResults As IGPMessages
      Try
         ' Initialize members
         If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
         End If
         ' UpdateParameters has no body, so asking for updated values changes nothing before
         ' validation.
         If updateValues Then UpdateParameters(paramvalues, envMgr)
         vResults = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
         UpdateMessages(paramvalues, envMgr, vResults)
         Validate = vResults
      Catch ex As Exception
         Write2Log(ex.ToString, False, -1, True, "", Nothing)
         Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
         errMessages.AddError(2, ex.Message)
         Return errMessages
      End Try
   End Function

   Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim isFail As Boolean
        Dim exMessage As String
        Dim pSR As ISpatialReference

        Try
            ' Maps each layer tag to its unpacked value; this is the form
            ' GetApLayersByGPValueCollection expects.
            Dim paramvarHT As New Hashtable
            For Each pApLayer As ApLayer In cApLayers.Values
                Dim paramvar As IGPValue
                Dim gpParam As IGPParameter = paramvalues.Element(pApLayer.Index)
                paramvar = m_gpUtilities.UnpackGPValue(gpParam)
                paramvarHT.Add(pApLayer.TagName, paramvar)
                ' Bit test on the debug level: with a level of 3, 3 And 2 gives 2, which is true
                ' and echoes each parameter; with a level of 1 the result is 0 and nothing is
                ' echoed.
                If AppDebugLevel And 2 Then
                    message.AddMessage(pApLayer.Index & ". " & pApLayer.Name & ", " & paramvar.GetAsText())
                End If
            Next

            Dim pApLayers As ApLayers
            Dim sMsg As String

            ' Turns the GP values into layers with live layer and table objects. pSR is filled
            ' ByRef and released in Finally; a non-empty sMsg aborts with error code 2 before any
            ' data is touched.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, paramvarHT,
               sMsg, pSR, "", False)

            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Return
            End If

            If AppDebugLevel And 2 Then
                For Each pApLayer As ApLayer In pApLayers.Values
                    message.AddMessage(pApLayer.Index & ". " & pApLayer.Name & ", " & (pApLayer.pLayer Is Nothing) & ", " & (pApLayer.pTable Is Nothing))
                Next
            End If

            sMsg = ""

            ' exMessage is passed ByRef and comes back holding the last text set during
            ' processing, such as a cancellation notice or exception text; it is then reported as
            ' an ordinary message.
            DoAdjCatchmentGlobal(pApLayers, trackcancel, message, exMessage)

            If Not isFail Then
                message.AddMessage(exMessage)
            End If

        Catch ex As Exception
            ' Unexpected failures are reported with code -422 and the full exception text.
            message.AddError(-422, "AHAdjCatchmentGlobal: " & ex.ToString())
        Finally
            If Not pSR Is Nothing Then
                Marshal.ReleaseComObject(pSR)
                pSR = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Shared, so it can run without a tool instance and without GP messages. It requires the
    ''' CUEdge, CUPolygon and CUJunction tags in cApLayers and uses the module-level pApProgMgr for
    ''' configuration, so that manager must already be loaded.
    ''' </summary>
    Public Shared Function DoAdjCatchmentGlobal(ByVal cApLayers As ApLayers, Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef message As IGPMessages = Nothing, Optional ByRef exMessage As String = "") As Integer

        ' Tick mark used to report the elapsed time per unit in progress messages.
        Dim ticksMark As Long = Now.Ticks
        Dim pCUWCFeatCur As IFeatureCursor
        Dim pCurRReachFeats As IFeatureCursor
        Dim pSCGCatCur As IFeatureCursor
        Dim pApLayersWshp As ApLayers
        Dim pApFPolygonWT As IFeatureClass
        Dim pApFPolygonWTPNT As IFeatureClass
        Dim pApLayerWSHP As ApLayer
        Dim pApLayerWSHPP As ApLayer

        Try
            Dim sMsg As String
            Dim wshpNodeNodeParam As System.Xml.XmlNode
            Dim pGPUtils As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Dim pGPProcessor As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pApCUEdge As ApLayer = cApLayers.GetApLayerByTagName("CUEdge")
            Dim pCUEdgeLayer As IFeatureLayer = pApCUEdge.pLayer
            Dim pCUEdgeFC As IFeatureClass = pCUEdgeLayer.FeatureClass
            pApCUEdge.Fields.UpdateFieldsIndex(pCUEdgeFC)
            Dim pApCUPOLY As ApLayer = cApLayers.GetApLayerByTagName("CUPolygon")
            Dim pCUPLayer As IFeatureLayer = pApCUPOLY.pLayer
            Dim pCUPFC As IFeatureClass = pCUPLayer.FeatureClass
            pApCUPOLY.Fields.UpdateFieldsIndex(pCUPFC)
            ' NAME supplies the unit name that locates each per-unit geodatabase; without it the
            ' function ends with error -100 before anything is created or deleted.
            Dim pChCUPField As Integer = pCUPFC.Fields.FindField("NAME")
            If pChCUPField < 0 Then
                Dim errNumber As Integer = -100
                If Not message Is Nothing Then
                    message.AddError(errNumber, "Required field:" & " NAME is not found in " & pCUPFC.AliasName)
                Else
                    exMessage = "Required field:" & " NAME is not found in " & pCUPFC.AliasName
                    ApConfig.ShowMsgGP(message, exMessage, True, True, Nothing, 3)
                    pApProgMgr.SetMsg(exMessage)
                End If
                Exit Function
            End If
            ' RIVERORDER is used in the edge filters below, so its absence also ends the run with
            ' -100.
            If pCUEdgeFC.Fields.FindField("RIVERORDER") < 0 Then
                Dim errNumber As Integer = -100
                exMessage = "Required field:" & " RIVERORDER is not found in " & pCUEdgeFC.AliasName
                If Not message Is Nothing Then
                    message.AddError(errNumber, exMessage)
                Else
                    ApConfig.ShowMsgGP(message, exMessage, True, True, Nothing, 3)
                    pApProgMgr.SetMsg(exMessage)
                End If
                Exit Function
            End If

            Dim pApNewJunction As ApLayer = cApLayers.GetApLayerByTagName("CUJunction")
            Dim pNewJunctionFC As IFeatureClass = CType(pApNewJunction.pLayer, IFeatureLayer).FeatureClass
            Dim pDataset As IDataset = pCUPFC
            ' The output layers are created in the same workspace and spatial reference as the
            ' CUPolygon class.
            Dim pSR As ISpatialReference = CType(pCUPFC, IGeoDataset).SpatialReference
            Dim pGDB As IWorkspace = pDataset.Workspace
            Dim storeWatershed As Integer
            ' SaveWatershed is parsed as an integer. Missing or non-numeric text gives 0 (do not
            ' save), while a value such as "1" turns saving on.
            If Not Integer.TryParse(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "SaveWatershed", "", ""), storeWatershed) Then storeWatershed = 0
            If storeWatershed <> 0 Then
                ' When saving is on but the TargetLayers definition is missing, error -200 is
                ' reported and saving is switched off, but processing still continues.
                wshpNodeNodeParam = pApProgMgr.GetFunctionParamNode(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "ApLayers[@TagName='TargetLayers']", "", "")
                If Not wshpNodeNodeParam Is Nothing Then
                    pApLayersWshp = pApProgMgr.GetApLayers(wshpNodeNodeParam, "TagName") 'target layer(s)
                Else
                    Dim errNumber As Integer = -200
                    exMessage = "Target layers definition note exist in :" & GetConfigNodeName("ArcHydroTools.xml") & "\GlobalAdjointCatchmentProcessing" + "ApLayers[@TagName='TargetLayers']" & ".  Delineated watershed will not be saved."
                    If Not message Is Nothing Then
                        message.AddError(errNumber, exMessage)
                    Else
                        pApProgMgr.SetMsg(exMessage)
                    End If
                    storeWatershed = 0
                End If

                If Not pApLayersWshp Is Nothing Then
                ' A polygon-shaped target is named FPWSH and receives the watershed polygons; any
                ' other shape is named FPPNT and receives the points. Both are created in
                ' overwrite mode, using the OID and shape field names of CUPolygon.
                For Each pApLayer As ApLayer In pApLayersWshp.Values
                    If pApLayer.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        pApLayer.Name = "FPWSH"
                        pApLayerWSHP = pApLayer
                        pApLayerWSHP.CanCreate = ApLayer.ApLayerCreation.ApCreateOverwrite
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayerWSHP, pGDB, pCUPFC.OIDFieldName, pCUPFC.ShapeFieldName, pSR, Nothing, Nothing, Nothing, "", 0, False)
                        pApFPolygonWT = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
                    Else
                        pApLayer.Name = "FPPNT"
                        pApLayerWSHPP = pApLayer
                        pApLayerWSHPP.CanCreate = ApLayer.ApLayerCreation.ApCreateOverwrite
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(pApLayerWSHPP, pGDB, pCUPFC.OIDFieldName, pCUPFC.ShapeFieldName, pSR, Nothing, Nothing, Nothing, "", 0, False)
                        pApFPolygonWTPNT = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
                    End If
                Next

                ' If the polygon output already holds features, both outputs are emptied so that
                ' the run starts from a clean state.
                If pApFPolygonWT.FeatureCount(Nothing) > 0 Then
                    CType(pApFPolygonWT, ITable).DeleteSearchedRows(Nothing)
                    CType(pApFPolygonWTPNT, ITable).DeleteSearchedRows(Nothing)
                End If
                End If
            End If

            ' DataLayersLocal describes the layers inside each unit geodatabase; without it, error
            ' -200 is reported and the function jumps to Job1 without processing any unit.
            wshpNodeNodeParam = pApProgMgr.GetFunctionParamNode(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "ApLayers[@TagName='DataLayersLocal']", "", "")
            Dim pApLayersLocal As ApLayers
            If Not wshpNodeNodeParam Is Nothing Then
                pApLayersLocal = pApProgMgr.GetApLayers(wshpNodeNodeParam, "TagName")
            Else
                Dim errNumber As Integer = -200
                exMessage = "Required definition note is not found in :" &
                    "GlobalAdjointCatchmentProcessing" + "ApLayers[@TagName='DataLayersLocal']" & " under the configuration of " & GetConfigNodeName("ArcHydroTools.xml")
                If Not message Is Nothing Then
                    message.AddError(errNumber, exMessage)
                Else
                    pApProgMgr.SetMsg(exMessage)
                End If
                GoTo Job1
            End If

            ' Search tolerance in cells: an unreadable setting falls back to 0.5, and an explicit
            ' 0 is also replaced by 0.5.
            Dim pGlobalSearchTol As Double 'global delineation point down stream search distance tolerance
            Try
                pGlobalSearchTol = CType(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "SearchToleranceNumCells", "", ""), Double)
            Catch ex As Exception
                pGlobalSearchTol = 0.5 'in number of cells
            End Try
            If pGlobalSearchTol = 0 Then pGlobalSearchTol = 0.5


            ' The initial 5.0 is always replaced, either by the configured value or by 6.0 when
            ' reading fails; a configured 0 is kept.
            Dim pGlobalSnapTol As Double = 5.0 'global delineation point snap tolerance as number of cells
            Try
                pGlobalSnapTol = CType(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "SnapToleranceNumCells", "", ""), Double)
            Catch ex As Exception
                pGlobalSnapTol = 6.0 'in number of cells
            End Try

            ' Used directly as a length along the edge and as a buffer distance. An unreadable
            ' setting gives 2.0, and zero or a negative value becomes 2.1.
            Dim pRiverShrinkDist As Double = 2 'river will be shrink this value in wholsale watershed before 'shed is used for selection
            Try
                pRiverShrinkDist = CType(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), "GlobalAdjointCatchmentProcessing", "RiverShrinkDistance", "", ""), Double)
            Catch ex As Exception
                pRiverShrinkDist = 2.0 'in number of cell
            End Try
            If pRiverShrinkDist <= 0 Then
                pRiverShrinkDist = 2.1
            End If

            ' Unit geodatabases are looked up beside the global one. If the global geodatabase
            ' sits in folder root and NAME is H, the path opened is root\H\H.gdb.
            Dim sRootPath As String = GetParentPath(pGDB.PathName)
            sRootPath = GetPathNameWithBackSlash(sRootPath)

            Dim HUCvalue As String
            Dim pLocalPath As String

            Dim pCUWCFeat As IFeature

            'look for all HUC gdb in the watershed directory
            ticksMark = Now.Ticks
            Dim pWshpFilters As ESRI.ArcGIS.Geodatabase.IQueryFilter
            pWshpFilters = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' Only the shape and NAME are fetched, since nothing else is read from the unit
            ' polygons.
            pWshpFilters.SubFields = pCUPFC.ShapeFieldName & "," & "NAME"
            pCUWCFeatCur = pCUPFC.Search(pWshpFilters, False)

            pCUWCFeat = pCUWCFeatCur.NextFeature
            While Not pCUWCFeat Is Nothing
                Try
                    ' Cancellation is checked per unit, per edge and per local catchment. It jumps
                    ' to Job1, and the Finally blocks it leaves release the open cursors.
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            GoTo Job1
                        End If
                    End If

                    'obtain global dataset path from global watershed layer
                    HUCvalue = pCUWCFeat.Value(pChCUPField)

                    pLocalPath = sRootPath & HUCvalue
                    If Not message Is Nothing Then
                        ' The divisor 10000000 is the number of ticks in a second, so the delay is
                        ' reported in seconds with two decimals; the mark is then reset for the
                        ' next unit.
                        sMsg = "Processing HUC " & HUCvalue & " ddt=" & GetDSMsg(ticksMark, -1, 10000000, "0.00", "s")
                        ShowMsgGP(message, sMsg)
                        ticksMark = Now.Ticks
                    End If

                    Dim pFWorkspace As IFeatureWorkspace
                    ' A unit whose geodatabase cannot be opened is skipped with a warning. The
                    ' cursor must advance before Continue While, or the same feature would be
                    ' retried forever.
                    pFWorkspace = CType(pApProgMgr.pUtils.Try2OpenFileGDB(pLocalPath & "\" & HUCvalue & ".gdb", 0), IFeatureWorkspace)
                    If pFWorkspace Is Nothing Then
                        exMessage = "Cannot open local workspace at:" & pLocalPath & "\" & HUCvalue & ".gdb"
                        If Not message Is Nothing Then
                            message.AddWarning(exMessage)
                        Else
                            pApProgMgr.SetMsg(exMessage)
                        End If
                        pCUWCFeat = pCUWCFeatCur.NextFeature

                        Continue While
                    End If
                    ' Catchment supplies the GRIDID cells that the edges cross, and
                    ' AdjointCatchment receives the merged watersheds.
                    Dim pLCatchFC As IFeatureClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, "Catchment")
                    Dim pACatchFC As IFeatureClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, "AdjointCatchment")

                    Dim pTmpCUPoly As IPolygon = pCUWCFeat.Shape
                    Dim pRTopo As IRelationalOperator = pTmpCUPoly

                    Dim pQF As IQueryFilter = New QueryFilter
                    ' The count covers the whole CUEdge class, not only this unit. If no edge has
                    ' RIVERORDER above 1, the order filter is dropped so that every intersecting
                    ' edge is used, and a warning is issued.
                    pQF.WhereClause = "RIVERORDER > 1"
                    Dim noHigherCUCount As Integer = pCUEdgeFC.FeatureCount(pQF)
                    If noHigherCUCount = 0 AndAlso Not message Is Nothing Then
                        message.AddWarning("Field: RIVERORDER is not properly populated on layer:" & pCUEdgeFC.AliasName)
                    End If

                    Dim pSp As ISpatialFilter = New SpatialFilter
                    pSp.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    pSp.SubFields = pCUEdgeFC.ShapeFieldName & "," & "RIVERORDER," & pCUEdgeFC.OIDFieldName
                    If noHigherCUCount > 0 Then
                        pSp.WhereClause = "RIVERORDER > 1"
                    End If
                    pSp.GeometryField = pCUEdgeFC.ShapeFieldName
                    pSp.Geometry = pTmpCUPoly

                    pCurRReachFeats = pCUEdgeFC.Search(pSp, False)
                    Dim pRiverFeat As IFeature = pCurRReachFeats.NextFeature()
                    While Not pRiverFeat Is Nothing
                        Try
                            If Not trackcancel Is Nothing Then
                                If Not trackcancel.Continue Then
                                    exMessage = "Operation cancelled by the user!"
                                    GoTo Job1
                                End If
                            End If

                            ' ShapeCopy gives a private geometry, so trimming it does not touch
                            ' the stored edge.
                            Dim pCURLine As IPolyline = pRiverFeat.ShapeCopy
                            Dim pCURLineShrinked As IPolyline
                            'shrink the river edge so the its end tip does not fall into adjacent catchment
                            If pCURLine.Length > pRiverShrinkDist Then
                                pCURLineShrinked = New Polyline
                                pCURLine.GetSubcurve(pRiverShrinkDist, pCURLine.Length - pRiverShrinkDist, False, pCURLineShrinked)
                            Else
                                pCURLineShrinked = CType(CType(pCURLine, IClone).Clone, IPolyline)
                            End If

                            ' The delineation point is the upstream start of the trimmed edge, so
                            ' it lies inside the edge rather than on a junction shared with a
                            ' neighbour.
                            Dim pCUPnt As IPoint = pCURLineShrinked.FromPoint
                            Dim pCUMidPnt As IPoint = New ESRI.ArcGIS.Geometry.Point
                            ' Midpoint of the untrimmed edge, taken as the ratio 0.5. An edge that
                            ' crosses a unit boundary is processed only by the unit that holds its
                            ' midpoint, which prevents double processing.
                            pCURLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pCUMidPnt)
                            'Select only river edge falling inside the local river basin 
                            If pRTopo.Disjoint(pCUMidPnt) = False Then
                                Dim pHT As Hashtable
                                pHT = New Hashtable
                                'store the parameter into hashtable
                                HashtableAddValue(pHT, "DateTime", Now.ToString, False)
                                HashtableAddValue(pHT, "DataPath", sRootPath, True)
                                HashtableAddValue(pHT, "GlobalDataPath", pGDB, True)
                                HashtableAddValue(pHT, "STOREWATERSHED", storeWatershed, False)
                                HashtableAddValue(pHT, "HUCPoly", pApCUPOLY, True)
                                HashtableAddValue(pHT, "HUCEdge", pApCUEdge, True)
                                HashtableAddValue(pHT, "HUCJunction", pApNewJunction, True)
                                HashtableAddValue(pHT, "SnapToleranceNumCells", pGlobalSnapTol, True)
                                HashtableAddValue(pHT, "SearchToleranceNumCells", pGlobalSearchTol, False)
                                HashtableAddValue(pHT, "RIVERLINEOID", pRiverFeat.OID, False)
                                ' The output layers are handed over only when saving is on;
                                ' otherwise they were never created.
                                If storeWatershed <> 0 Then
                                    HashtableAddValue(pHT, "GlobalWatershedPoint", pApLayerWSHPP, True)
                                    HashtableAddValue(pHT, "GlobalWatershed", pApLayerWSHP, True)
                                End If

                                pHT = ArcHydroOp.DoGlobalDelineationWorkR(pCUPnt, pApProgMgr.pMap, pApLayersLocal, sRootPath,
                                                            HUCvalue, pGDB, False, pHT, pApFPolygonWT, pApFPolygonWTPNT,
                                                            "", "", message)
                                Dim CELLSIZE As Double
                                Try
                                    CELLSIZE = HashtableGetDouble(pHT, "CELLSIZE", 11)
                                Catch ex As Exception
                                    CELLSIZE = 11
                                End Try
                                ' This watershed polygon is what gets merged into the adjoint
                                ' catchments below.
                                Dim pGDPolyWSHP As IPolygon = HashtableGetValue(pHT, "GLOBALWATERSHEDPOLY", Nothing, True)
                                Dim pGDPNTWSHP As IPoint = HashtableGetValue(pHT, "GLOBALWATERSHEDPOINT", Nothing, True)
                                If ProgDebugLevel And 2 Then
                                    pApProgMgr.pUtils.AddGraphicLine(pCURLineShrinked, pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                                End If

                                ' Selects the local catchments crossed by the trimmed edge, so
                                ' that the cells the edge only touches at its ends are not
                                ' selected.
                                Dim pSpFilter As New SpatialFilter
                                pSpFilter.GeometryField = pLCatchFC.ShapeFieldName
                                pSpFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                                pSpFilter.Geometry = pCURLineShrinked

                                Dim pLocalGridIDField As Integer = pLCatchFC.Fields.FindField("GRIDID")
                                Dim pACGridIDField As Integer = pACatchFC.Fields.FindField("GRIDID")
                                ' An edit session is opened on AdjointCatchment for each edge; the
                                ' Finally below closes it with CleanupEditSession(False), even
                                ' when the GoTo leaves early.
                                pGPUtils.SetupEditSession(pACatchFC)
                                ' Without GRIDID in both classes no match is possible, so the edge
                                ' is skipped after a message.
                                If pLocalGridIDField < 0 OrElse pACGridIDField < 0 Then
                                    sMsg = "GRIDID field not found in layer Catchment or AdjointCatchment in " & pLocalPath & "\" & HUCvalue & ".gdb"
                                    ShowMsgGP(message, sMsg)
                                    GoTo NextFeature
                                End If

                                pSCGCatCur = pLCatchFC.Search(pSpFilter, False)
                                Dim pSCGCatFeat As IFeature = pSCGCatCur.NextFeature
                                While Not pSCGCatFeat Is Nothing
                                    If Not trackcancel Is Nothing Then
                                        If Not trackcancel.Continue Then
                                            exMessage = "Operation cancelled by the user!"
                                            GoTo Job1
                                        End If
                                    End If
                                    Dim pGCatPoly As IPolygon = pSCGCatFeat.ShapeCopy
                                    ' The catchment is shrunk inward by the shrink distance; when
                                    ' CheckDisadjoint reports true for it and the trimmed edge,
                                    ' the catchment is skipped and nothing is written for it.
                                    If ApConfigGPSS.CheckDisadjoint(CType(pGCatPoly, ITopologicalOperator2).Buffer(-pRiverShrinkDist), pCURLineShrinked) Then GoTo NextLCatch
                                    Dim gridID As Integer = pSCGCatFeat.Value(pLocalGridIDField)
                                    pQF = New QueryFilter
                                    ' Only the first AdjointCatchment feature with this GRIDID is
                                    ' read.
                                    pQF.WhereClause = "GRIDID = " & gridID
                                    Dim pACGridCat As IFeatureCursor
                                    Dim pACGridCatFeat As IFeature
                                    Try
                                        pACGridCat = pACatchFC.Search(pQF, False)
                                        pACGridCatFeat = pACGridCat.NextFeature
                                        ' An existing adjoint catchment grows by union with the
                                        ' new watershed, so several edges that cross one cell
                                        ' accumulate into a single shape.
                                        If Not pACGridCatFeat Is Nothing Then 'if found, we'll merge the found agc with total agc
                                            Dim pACPoly As IPolygon
                                            Try
                                                pACPoly = pACGridCatFeat.Shape
                                                pACPoly = CType(CType(pACPoly, ITopologicalOperator).Union(pGDPolyWSHP), IPolygon)
                                                pACGridCatFeat.Shape = pACPoly
                                                pACGridCatFeat.Store()
                                            Catch ex As Exception
                                                ShowErrMsgGP(message, ex.ToString, -565)
                                            End Try
                                        Else 'if not found, we'll add a new agc for the lcat
                                            ' A cell with no adjoint catchment yet gets a new
                                            ' feature that holds its GRIDID and the watershed
                                            ' shape.
                                            pACGridCatFeat = pACatchFC.CreateFeature
                                            pACGridCatFeat.Value(pACGridIDField) = gridID
                                            pACGridCatFeat.Shape = pGDPolyWSHP
                                            pACGridCatFeat.Store()
                                        End If
                                    Catch ex As Exception
                                        ShowErrMsgGP(message, ex.ToString, -565)
                                    Finally
                                        ' The per-cell cursor is released after every lookup, so
                                        ' cursors do not pile up across many cells.
                                        If Not pACGridCat Is Nothing Then
                                            Marshal.ReleaseComObject(pACGridCat)
                                            pACGridCat = Nothing
                                        End If
                                    End Try
NextLCatch:
                                    pSCGCatFeat = pSCGCatCur.NextFeature
                                End While

                            End If
                        Catch ex As Exception
                            ' A failure on one edge is reported with -537 and stored in exMessage,
                            ' then the loop moves on to the next edge.
                            ShowErrMsgGP(message, ex.ToString, -537)
                            exMessage = ex.ToString
                        Finally
                            If Not pSCGCatCur Is Nothing Then
                                Marshal.ReleaseComObject(pSCGCatCur)
                                pSCGCatCur = Nothing
                            End If
                            pGPUtils.CleanupEditSession(False)
                        End Try
NextFeature:
                        pRiverFeat = pCurRReachFeats.NextFeature
                    End While
                Catch ex As Exception
                    exMessage = ex.ToString
                    ' A failure on one unit is reported with -552; the cursor still advances
                    ' below, so the remaining units are processed.
                    ShowErrMsgGP(message, ex.ToString, -552)
                Finally
                    If Not pCurRReachFeats Is Nothing Then
                        Marshal.ReleaseComObject(pCurRReachFeats)
                        pCurRReachFeats = Nothing
                    End If
                End Try

                pCUWCFeat = pCUWCFeatCur.NextFeature
            End While
' Target of cancellation and of the missing DataLayersLocal definition; it falls through to the
' Finally that releases the unit cursor.
Job1:
        Catch ex As Exception
            ' Anything else that escapes is reported with -670.
            ShowErrMsgGP(message, ex.ToString, -670)
        Finally
            If Not pCUWCFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pCUWCFeatCur)
                pCUWCFeatCur = Nothing
            End If
        End Try
    End Function

   ''' <summary>
   ''' Sends an error to the GP messages when they exist, otherwise to the program manager; with no
   ''' message object, errNumber is dropped.
   ''' </summary>
   Public Shared Sub ShowErrMsgGP(ByRef message As IGPMessages, ByVal sErrMsg As String, ByVal errNumber As Integer)
      If Not message Is Nothing Then
         message.AddError(errNumber, sErrMsg)
      Else
         ApConfigWork.pApProgMgr.SetMsg(sErrMsg)
      End If
   End Sub

   ''' <summary>
   ''' Same routing for informational text, used for progress and skip notices.
   ''' </summary>
   Public Shared Sub ShowMsgGP(ByRef message As IGPMessages, ByVal sMsg As String)
      If Not message Is Nothing Then
         message.AddMessage(sMsg)
      Else
         pApProgMgr.SetMsg(sMsg)
      End If
   End Sub


#Region "IGPFunction2"
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get

    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

   Private ReadOnly Property MetadataFile1() As String
      Get
      End Get
   End Property

   Private ReadOnly Property Name1() As String
      Get
      End Get
   End Property

   ''' <summary>
   ''' Delegates to ParameterInfo, so each read rebuilds the parameters and replaces cApLayers.
   ''' </summary>
   Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
      Get
         Return ParameterInfo
      End Get
   End Property

   ''' <summary>
   ''' Makes no changes to the messages; any exception raised here is only logged.
   ''' </summary>
   Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
      Try
         If Messages.IsError Then
         End If
      Catch ex As Exception
         Write2Log(ex.ToString, False, -1, True, "", Nothing)
      End Try
   End Sub

   ''' <summary>
   ''' Leaves all parameter values unchanged.
   ''' </summary>
   Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
   End Sub

   ''' <summary>
   ''' Delegates to Validate, which shares its parameter caching and error handling.
   ''' </summary>
   Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
      Return Validate(paramvalues, updateValues, envMgr)
   End Function
#End Region
End Class
