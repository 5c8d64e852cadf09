' Adds an ArcMap command that works on each selected subbasin, or on every subbasin when none is
' selected. For each one it finds the longest flow path and the break points named AA and BB that
' share its drain ID. It then writes the slope and length of the three segments those points split
' the path into back onto the flow path feature, with elevations sampled from the RawDEM raster.
' OnClick checks that the document is saved and the configuration loads. TR55SegmentsParamWp then
' declares the four layers and six result fields, resolves them through the program manager and
' hands the resolved layers to TR55SegmentsParamWk. Messages travel back through the ByRef
' exMessage string. Edits run in one edit session that is saved every 4999 subbasins and at the
' end, and discarded back to the last save on cancel or error.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.GeoAnalyst

''' <summary>
''' Exposes the command to COM under the three GUIDs declared below; the base command class reads
''' the m_ caption, category, name and tooltip fields that OnCreate fills in.
''' </summary>
<ComClass(TR55SegmentsParam.ClassId, TR55SegmentsParam.InterfaceId, TR55SegmentsParam.EventsId)> _
Public Class TR55SegmentsParam
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand


#Region "COMRegion"

    ''' <summary>
    ''' Identifiers consumed by the ComClass attribute; changing any of them registers the command
    ''' as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "F278FD23-E69F-4B88-BDE8-872C2836151C"
    Public Const InterfaceId As String = "B0877370-78A0-486D-80D5-7D0556110349"
    Public Const EventsId As String = "D272D06F-D379-4618-A073-B64527C98C8C"

#End Region

    ''' <summary>
    ''' Application hook received in OnCreate; the document, status bar and progress bar are all
    ''' reached through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map captured on each click; its name goes into the layer definition, and the subbasin
    ''' selection is reassigned on it at the end.
    ''' </summary>
    Private m_map As IMap

    ''' <summary>
    ''' Same map object seen through its active view interface, redrawn once the worker finishes,
    ''' whether it succeeded or not.
    ''' </summary>
    Private m_activeview As IActiveView
    'Declare the MouseCursor
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Helper that supplies the metres-per-unit and vertical conversion factors and reassigns the
    ''' subbasin selection afterwards.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Help topic read from configuration, falling back to the caption; it also becomes the anchor
    ''' of the help path, with spaces replaced by underscores.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Used only to try to register the break-point dataset as versioned before editing starts.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen

    'Tool Constructor
    Public Sub New()
        MyBase.New()
    End Sub

    'Tool Override Procedures
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only the hook is kept here; the document and map are read on each click, so every run
        ' works on whatever document is current then.
        m_app = hook
        m_bitmap = Nothing '<key to the bitmap> 
        m_category = HMSConfig.ToolsCategory
        m_caption = "TR55 Flow Path Parameters" '<caption text>
        m_message = "TR55 Flow Path Parameters" '<description text that appears on the statusbar>
        m_name = m_category & "_" & m_caption   'Unique id - recommended convention is "MyCategory_MyCommand"
        m_toolTip = m_caption
        'Load Configuration Parameters
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        ' Set help file name and get topic for this function
        m_helpFile = ApConfig.helpFileName
        ' Looks up the help topic under this function's entry in the configuration node; an empty
        ' result is replaced by the caption on the next line.
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55SegmentsParam", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_HELP_TOPIC), "", "")
        ' If topic not in config file, use function name as topic
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Entry point for a click: the document and configuration checks happen before any layer is
    ''' touched, and a failure there ends with only an informational message box.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' IMap and IActiveView are two interfaces of the same map object, so this cast shares
            ' the focus map rather than fetching another view.
            m_activeview = m_map

            Dim xMessage As String = ""
            ' An unsaved document stops the command before any work starts.
            If Not (ApConfigWork.apProgMgr.pUtils).IsDocumentSaved(m_app, "", "", True) Then
                xMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(xMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'Load Configuration Parameters
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                ' Configuration is loaded again on every click even though OnCreate loaded it, and
                ' a False result ends the click here.
                xMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(xMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'change the cursor to an hour glass
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' After the call, an empty xMessage means there is nothing to report; any other text
            ' is shown unless it equals 20000.
            Call TR55SegmentsParamWp(xMessage)
            If xMessage <> "" Then
                If xMessage <> CStr(20000) Then MsgBox(xMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

        Catch ex As Exception
            ' Exceptions escaping the worker chain are shown as plain message boxes and are not
            ' rethrown.
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds the input/output definition, resolves it through the program manager and runs the
    ''' worker; every problem is passed back in exMessage rather than thrown.
    ''' </summary>
    Private Sub TR55SegmentsParamWp(ByRef exMessage As String)
        Try
            Dim myBrinoDorLayers As ApLayers
            Dim myApLayer As ApLayer
            Dim myApFields As ApFields
            Dim myApField As ApField


            Dim aValue As String
            ' The active project ID comes from the GenerateProject entry: "" becomes 999, "12"
            ' stays 12, and a non-numeric value leaves HMSConfig.ProjectID unchanged.
            aValue = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")
            aValue = IIf(aValue = "", 999, aValue)
            If IsNumeric(aValue) Then HMSConfig.ProjectID = aValue

            'Apply updates for the 10.1 data structure
            myBrinoDorLayers = New ApLayers
            ' Layers are declared by tag name: RawDEM supplies elevations, Subbasin the drain IDs,
            ' FlowBreakPoints the AA and BB points, and LongestFlowpath the lines that receive the
            ' results.
            myApLayer = myBrinoDorLayers.Create("RawDEM", True, ApLayer.ApLayerType.ApRasterLayerType)
            myBrinoDorLayers.Add(myApLayer, myApLayer.TagName)
            myApLayer = myBrinoDorLayers.Create("Subbasin", True, ApLayer.ApLayerType.ApFeatureLayerType)
            myApFields = myApLayer.Fields
            ' HYDROID must already exist on the subbasins; its values are matched against DRAINID
            ' on the break-point and flow path layers.
            myApField = myApFields.Create("HYDROID", ApField.ApFieldMustExist.apCheckNClicExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            myApFields.Add(myApField, myApField.TagName)
            myApLayer.Fields = myApFields
            myBrinoDorLayers.Add(myApLayer, myApLayer.TagName)
            myApLayer = myBrinoDorLayers.Create("FlowBreakPoints", True, ApLayer.ApLayerType.ApFeatureLayerType)
            myApFields = myApLayer.Fields
            myApField = myApFields.Create("DRAINID", ApField.ApFieldMustExist.apCheckNClicExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("NAME", ApField.ApFieldMustExist.apCheckNClicExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            myApFields.Add(myApField, myApField.TagName)
            myApLayer.Fields = myApFields
            myBrinoDorLayers.Add(myApLayer, myApLayer.TagName)
            myApLayer = myBrinoDorLayers.Create("LongestFlowpath", True, ApLayer.ApLayerType.ApFeatureLayerType)
            myApFields = myApLayer.Fields
            myApField = myApFields.Create("DRAINID", ApField.ApFieldMustExist.apCheckNClicExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            myApFields.Add(myApField, myApField.TagName)
            ' The six result fields are flagged apWillBeCreated and take the slope and length in
            ' feet of the sheet, shallow concentrated and channel segments.
            myApField = myApFields.Create("SHSLOPEFPF", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("SHLENGTHFT", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("CONSHSLOPEFPF", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("CONSHLENGTHFT", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("CHSLOPEFPF", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApField = myApFields.Create("CHLENGTHFT", ApField.ApFieldMustExist.apWillBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            myApFields.Add(myApField, myApField.TagName)
            myApLayer.Fields = myApFields
            myBrinoDorLayers.Add(myApLayer, myApLayer.TagName)

            ' Default settings passed with the layers, keyed by resource strings: function name,
            ' help path, help topic, overwrite flag 1, map name and main configuration node.
            Dim myApDefaultLayers As dCollection = New dCollection
            myApDefaultLayers.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_FUNCTION_NAME))
            ' The help path is the application path plus the help file plus a topic anchor; for
            ' example, a topic "Flow Path" becomes the anchor Flow_Path.
            myApDefaultLayers.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_HELP_FILEPATH))
            myApDefaultLayers.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_HELP_TOPIC))
            myApDefaultLayers.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_OUTPUTS_OVERWRITE))
            myApDefaultLayers.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_MAP_NAME))
            myApDefaultLayers.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.AP_KEY_MAINNODE))

            ' The result holds the resolved layers at index 0 and an ApError at index 1; Nothing
            ' at the top level means the definition could not be obtained at all.
            Dim myApOutput As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(myBrinoDorLayers, myApDefaultLayers)
            If myApOutput Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            Else
                myBrinoDorLayers = myApOutput.GetValue(0)
                ' When no layers come back and there is no error either, exMessage stays empty and
                ' the click ends without a message.
                If myBrinoDorLayers Is Nothing Then
                    Dim myApErr As ApError = myApOutput.GetValue(1)
                    If Not myApErr Is Nothing Then
                        exMessage = myApErr.Message
                        Exit Sub
                    End If
                Else
                    'compute the parameters for the layers found by the definition
                    Call TR55SegmentsParamWk(myBrinoDorLayers, exMessage)
                End If
            End If
        Catch ex As Exception
            ' The full exception text, stack trace included, becomes the message OnClick displays.
            exMessage = ex.ToString
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Computes and stores the segment parameters; the returned exStr holds the exception text
    ''' after a failure and is otherwise unset, while all user-facing text goes through exMessage.
    ''' </summary>
    Public Function TR55SegmentsParamWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCursor2 As IFeatureCursor
        Dim pFeature2 As IFeature
        Dim pBreakFeature As IFeature
        Dim pStepProgressor As IStepProgressor
        Dim pStatusBar As IStatusBar
        Dim exStr As String
        Dim pStreamLink As ApLayer
        Dim pGeoDataset As IGeoDataset

        Dim pStreamLinkFLayer As IFeatureLayer
        Dim pStreamLinkFClass As IFeatureClass
        Dim pShapeStreamLink As ICurve
        Dim pFeature As IFeature
        Dim pBreakPoint As IPoint
        ' Distance along the flow path from its start to the snapped break point, in map units,
        ' because bAsRatio stays False.
        Dim lDistOnLine As Double
        Dim bAsRatio As Boolean
        Dim bIsRightSide As Boolean
        Dim dDismissPt As Double
        Dim bOIDSelSet As Boolean
        ' Counts the features handled since the edit session was last saved; it is reset at 4999.
        Dim cntFALoop As Long

        Dim pLongestFlowpathLayer As ApLayer
        Dim pLongestFLayer As IFeatureLayer
        Dim pLongestFClass As IFeatureClass
        Dim pSlpFld As ApField, pLenFld As ApField
        Dim pConSlpFld As ApField, pConLenFld As ApField
        Dim pChSlpFld As ApField, pChLenFld As ApField
        Dim pSegPoint1 As IPoint
        Dim pSegPoint2 As IPoint
        Dim pSegSlope As Double

        Dim pQueryFilter As IQueryFilter
        Dim pFCursor As IFeatureCursor

        ' Lengths of the sheet, shallow concentrated and channel segments in map units; together
        ' they add up to the whole flow path length.
        Dim pDistance1 As Double, pDistance2 As Double, pDistance3 As Double
        ' Scaled elevations at the upstream and downstream ends of the current segment; each
        ' segment's downstream value becomes the next segment's upstream value.
        Dim dValueCH As Double, dValueDS As Double

        Try

            Dim pRawDEMLayer As ApLayer
            Dim pRasterLayer As IRasterLayer
            Dim pRasterDataset As IGeoDataset
            Dim pFlowBreakLayer As ApLayer
            Dim pFlowBreakLayer1 As IFeatureLayer
            Dim pFlowBreakFeatureClass As IFeatureClass
            Dim pFLSelection As IFeatureSelection
            ' Filled by ReturnMetersPerUnit: metres per horizontal map unit, and the vertical
            ' coefficient applied to raster values.
            Dim Fl_MeterPerUnit As Double, RasterVerCoef As Double
            Dim dZFactor As Double

            Dim pDRAId As ApField
            Dim pName As ApField
            Dim pIdentify As IIdentify
            Dim pDRCId As ApField
            Dim pBreakDrainId As ApField

            ' Tag names must match those declared in TR55SegmentsParamWp; each lookup is used
            ' without a Nothing check.
            pRawDEMLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRasterLayer = pRawDEMLayer.pLayer
            pRasterDataset = pRasterLayer.Raster
            ' Raster identify is how single elevation values are sampled at points along the flow
            ' path.
            pIdentify = pRasterLayer

            pStreamLink = apLayers.GetApLayerByTagName("Subbasin")
            pStreamLinkFLayer = pStreamLink.pLayer
            pStreamLinkFClass = pStreamLinkFLayer.FeatureClass
            ' Each layer's fields are refreshed against its feature class before any .index value
            ' is read below.
            pStreamLink.Fields.UpdateFieldsIndex(pStreamLinkFClass)

            pLongestFlowpathLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            pLongestFLayer = pLongestFlowpathLayer.pLayer
            pLongestFClass = pLongestFLayer.FeatureClass
            pGeoDataset = pLongestFClass
            pLongestFlowpathLayer.Fields.UpdateFieldsIndex(pLongestFClass)

            pFlowBreakLayer = apLayers.GetApLayerByTagName("FlowBreakPoints")
            pFlowBreakLayer1 = pFlowBreakLayer.pLayer
            pFlowBreakFeatureClass = pFlowBreakLayer1.FeatureClass
            pFlowBreakLayer.Fields.UpdateFieldsIndex(pFlowBreakFeatureClass)

            ' pDRAId supplies each subbasin's drain ID and pName tells AA from BB; the six flow
            ' path fields receive the results.
            pDRAId = pStreamLink.Fields.GetApFieldByTagName("HYDROID")
            pDRCId = pLongestFlowpathLayer.Fields.GetApFieldByTagName("DRAINID")
            pSlpFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("SHSLOPEFPF")
            pConSlpFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("CONSHSLOPEFPF")
            pChSlpFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("CHSLOPEFPF")
            pLenFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("SHLENGTHFT")
            pConLenFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("CONSHLENGTHFT")
            pChLenFld = pLongestFlowpathLayer.Fields.GetApFieldByTagName("CHLENGTHFT")
            pBreakDrainId = pFlowBreakLayer.Fields.GetApFieldByTagName("DRAINID")
            pName = pFlowBreakLayer.Fields.GetApFieldByTagName("NAME")

            ' A non-empty message from the conversion ends the worker before any edit session
            ' opens.
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(pRasterDataset, m_map, Fl_MeterPerUnit, RasterVerCoef, True)
            If exMessage <> "" Then Return exStr
            ' Brings elevation differences into the same units as distances along the path. For
            ' example, RasterVerCoef 1 and Fl_MeterPerUnit 0.3048 give about 3.2808, so a raster
            ' difference of 10 becomes 32.808.
            dZFactor = RasterVerCoef / Fl_MeterPerUnit

            Dim pDataset As IDataset
            ' The edit session is opened on the break-point feature class's workspace, and the
            ' flow path features are stored within that session.
            pDataset = pFlowBreakFeatureClass
            Dim pWS As IWorkspace = pDataset.Workspace
            Dim pFLSelSet As ISelectionSet
            pFLSelection = pStreamLinkFLayer
            pFLSelSet = pFLSelection.SelectionSet
            Dim cntSel As Long = pFLSelSet.Count
            ' With nothing selected, every subbasin is selected into an ID set in the scratch
            ' workspace. bOIDSelSet marks this selection as temporary so it is not reassigned
            ' afterwards, and cntSel stays 0.
            If cntSel = 0 Then
                Dim pScrWkspFact As IScratchWorkspaceFactory
                Dim pWorkspace As IWorkspace
                pScrWkspFact = New ScratchWorkspaceFactory
                pWorkspace = pScrWkspFact.DefaultScratchWorkspace
                pFLSelSet = pStreamLinkFClass.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, pWorkspace)
                bOIDSelSet = True
            End If

            ' This cursor over the selected subbasins drives the main loop and is released in
            ' Finally.
            pFLSelSet.Search(Nothing, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature
            pStatusBar = m_app.StatusBar
            pStepProgressor = pStatusBar.ProgressBar
            pStepProgressor.Show()
            ' The progress range is set only when more than one subbasin was selected, so a run
            ' over all subbasins without a selection shows no stepped progress.
            If (cntSel > 1) Then
                pStepProgressor.MaxRange = cntSel
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Computing TR55 flow path segment parameters.."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing TR55 flow path segment parameters.."
            ' Versioned registration is tried on the break-point dataset before the edit session
            ' opens on its workspace.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfigWork.editor.StartEditing(pWS)

            ' One edit operation wraps the work between saves; it is stopped and restarted
            ' together with the session at each 4999-feature checkpoint.
            ApConfigWork.editor.StartOperation()

            Dim i As Long = 0
            Dim pTrackCancel As ITrackCancel
            ' The cancel tracker is polled once per subbasin, and the progress message tells the
            ' user that Esc cancels.
            pTrackCancel = New CancelTracker

            m_mousecursor.SetCursor(2)
            Do Until pFeature Is Nothing
                i = i + 1
                cntFALoop = cntFALoop + 1
                ' Cancelling discards edits since the last save: with 12000 subbasins, cancelling
                ' at the 11000th keeps the first 9998 and loses the rest, and the selection is not
                ' reassigned.
                If Not pTrackCancel.Continue Then
                    exMessage = "Operation cancelled!"
                    ApConfigWork.editor.StopOperation("")
                    ApConfigWork.editor.StopEditing(False)
                    Return exStr
                End If

                ' Subbasins with a null HYDROID are skipped but still counted for progress and
                ' checkpoints.
                Dim idxDrain As Object = pFeature.Value(pDRAId.index)

                If Not IsDBNull(idxDrain) Then

                    pQueryFilter = New QueryFilter
                    ' Val turns the ID into a number, so 12 gives the clause DRAINID = 12; only
                    ' the first flow path returned for that ID is used.
                    pQueryFilter.WhereClause = "DRAINID = " & Val(idxDrain) & ""
                    pFCursor = pLongestFClass.Search(pQueryFilter, False)
                    pFeature2 = pFCursor.NextFeature
                    If pFeature2 Is Nothing Then
                        ' Each missing flow path adds a line to exMessage and the loop moves on to
                        ' the next subbasin.
                        exMessage = exMessage & vbCrLf & "No flow path found for the selected drainage area: " & idxDrain
                    Else
                        'the Shape
                        pShapeStreamLink = pFeature2.ShapeCopy

                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = "DRAINID = " & Val(idxDrain) & ""
                        ' Break points are matched by the same DRAINID; when none exist, the same
                        ' message text as for a missing flow path is appended.
                        pFeatureCursor2 = pFlowBreakFeatureClass.Search(pQueryFilter, False)
                        pBreakFeature = pFeatureCursor2.NextFeature
                        If pBreakFeature Is Nothing Then
                            exMessage = exMessage & vbCrLf & "No flow path found for the selected drainage area: " & idxDrain
                        Else
                            pSegPoint1 = Nothing
                            pSegPoint2 = Nothing
                            ' Every break point of this drain ID is scanned; with several named AA
                            ' or BB, the last one read wins, and other names are ignored.
                            Do While Not (pBreakFeature Is Nothing)
                                If pBreakFeature.Value(pName.index) = "AA" Then
                                    pSegPoint1 = pBreakFeature.ShapeCopy
                                ElseIf pBreakFeature.Value(pName.index) = "BB" Then
                                    pSegPoint2 = pBreakFeature.ShapeCopy
                                End If
                                pBreakFeature = pFeatureCursor2.NextFeature
                            Loop

                            ' Both points are needed to split the path into three segments;
                            ' otherwise nothing is written for this flow path.
                            If Not pSegPoint1 Is Nothing And Not pSegPoint2 Is Nothing Then
                                pBreakPoint = New ESRI.ArcGIS.Geometry.Point
                                'pSegPoint1
                                pShapeStreamLink.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pSegPoint1, bAsRatio, pBreakPoint, lDistOnLine, dDismissPt, bIsRightSide)
                                ' QueryPointAndDistance snaps AA onto the path without extending
                                ' it and returns its distance from the path's start, which is the
                                ' sheet-flow length.
                                pDistance1 = lDistOnLine

                                Dim pIDArray As ESRI.ArcGIS.esriSystem.IArray
                                Dim pIDObj As IRasterIdentifyObj
                                Dim bNoData As Boolean = False

                                'slope and length of the sheet flow segment
                                pIDArray = pIdentify.Identify(pShapeStreamLink.FromPoint)
                                ' The elevation at the start of the path is the upstream value of
                                ' the first segment.
                                If Not pIDArray Is Nothing Then
                                    pIDObj = pIDArray.Element(0)
                                    ' On NoData the flow path values are not stored. Any other
                                    ' non-numeric MapTip fails the conversion
                                    ' and rolls back the current edit session.
                                    If pIDObj.MapTip <> "NoData" Then
                                        ' MapTip holds the identified cell value as text and is
                                        ' converted implicitly to Double.
                                        dValueCH = pIDObj.MapTip
                                        dValueCH *= dZFactor
                                    Else
                                        bNoData = True
                                    End If
                                End If

                                ' The elevation at AA's snapped position is the downstream value
                                ' of the sheet segment.
                                pIDArray = pIdentify.Identify(pBreakPoint)
                                If Not pIDArray Is Nothing Then
                                    pIDObj = pIDArray.Element(0)
                                    If pIDObj.MapTip <> "NoData" Then
                                        dValueDS = pIDObj.MapTip
                                        dValueDS *= dZFactor
                                    Else
                                        bNoData = True
                                    End If
                                End If

                                ' Slope is drop over distance: 120 upstream, 118 at AA and 100
                                ' units apart give 0.02. If AA snaps onto the start, dividing by
                                ' zero yields an infinite or NaN Double rather than an exception.
                                pSegSlope = (dValueCH - dValueDS) / pDistance1
                                pFeature2.Value(pSlpFld.index) = pSegSlope

                                ' Feet equal map distance times metres per unit times 3.280839895
                                ' feet per metre; for example, 100 units at 1 m each give 328.08
                                ' ft.
                                pFeature2.Value(pLenFld.index) = ((pDistance1 * Fl_MeterPerUnit) * 3.280839895)
                                'put the pop value in the new prevvalue
                                dValueCH = dValueDS

                                'slope and length of the shallow concentrated flow segment
                                pBreakPoint = New ESRI.ArcGIS.Geometry.Point

                                'pSegPoint2
                                pShapeStreamLink.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pSegPoint2, bAsRatio, pBreakPoint, lDistOnLine, dDismissPt, bIsRightSide)
                                ' BB's distance is measured from the path start, so subtracting
                                ' the sheet length leaves the shallow concentrated length: AA at
                                ' 100 and BB at 400 give 300, and BB before AA gives a negative
                                ' value.
                                pDistance2 = lDistOnLine - pDistance1

                                ' BB's elevation closes the shallow concentrated segment, whose
                                ' upstream value is the AA elevation carried over in dValueCH.
                                pIDArray = pIdentify.Identify(pBreakPoint)
                                If Not pIDArray Is Nothing Then
                                    pIDObj = pIDArray.Element(0)
                                    If pIDObj.MapTip <> "NoData" Then
                                        dValueDS = pIDObj.MapTip
                                        dValueDS *= dZFactor
                                    Else
                                        bNoData = True
                                    End If
                                End If

                                pSegSlope = (dValueCH - dValueDS) / pDistance2
                                pFeature2.Value(pConSlpFld.index) = pSegSlope

                                pFeature2.Value(pConLenFld.index) = ((pDistance2 * Fl_MeterPerUnit) * 3.280839895)
                                ' BB's elevation becomes the upstream value of the channel
                                ' segment.
                                dValueCH = dValueDS

                                'slope and length of the channel segment
                                pIDArray = pIdentify.Identify(pShapeStreamLink.ToPoint)
                                ' The path's end point supplies the downstream elevation of the
                                ' channel segment.
                                If Not pIDArray Is Nothing Then
                                    pIDObj = pIDArray.Element(0)
                                    If pIDObj.MapTip <> "NoData" Then
                                        dValueDS = pIDObj.MapTip
                                        dValueDS *= dZFactor
                                    Else
                                        bNoData = True
                                    End If
                                End If

                                'compute the remaining length of the flow path
                                pDistance3 = pShapeStreamLink.Length - pDistance1 - pDistance2

                                'compute slope 
                                pSegSlope = (dValueCH - dValueDS) / pDistance3
                                ' Store writes all six values together, and only when both AA and
                                ' BB were found and no elevation was NoData.
                                pFeature2.Value(pChSlpFld.index) = pSegSlope

                                ' With a path of 1000 units, AA at 100 and BB at 400, the channel
                                ' segment is 600 units, which is 1968.5 ft at 1 m per unit.
                                pFeature2.Value(pChLenFld.index) = ((pDistance3 * Fl_MeterPerUnit) * 3.280839895)
                                If bNoData Then
                                    exMessage = exMessage & vbCrLf & "NoData elevation on the flow path for the selected drainage area: " & idxDrain
                                Else
                                    pFeature2.Store()
                                End If
                            End If
                            ' The path geometry came from ShapeCopy and is released once all three
                            ' segments are computed.
                            Marshal.ReleaseComObject(pShapeStreamLink)
                            pShapeStreamLink = Nothing
                        End If
                        ' Per-subbasin cursors are released on every pass rather than left to
                        ' garbage collection.
                        Marshal.ReleaseComObject(pFeatureCursor2)
                        pFeatureCursor2 = Nothing
                    End If
                    Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If

                ' Progress only steps when the range was set before the loop.
                If (cntSel > 1) Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Computing TR55 flow path segment parameters " & i & ".. Hit Esc to Cancel"
                End If
                ' After 4999 features the session is saved and reopened, which bounds how much
                ' work a cancel or error can discard.
                If cntFALoop = 4999 Then
                    ApConfigWork.editor.StopOperation("")
                    ApConfigWork.editor.StopEditing(True)
                    ApConfigWork.editor.StartEditing(pWS)
                    ApConfigWork.editor.StartOperation()
                    cntFALoop = 0
                End If
                pFeature = pFeatureCursor.NextFeature
            Loop
            ' The final stop saves the edits of the last batch.
            ApConfigWork.editor.StopOperation("")
            ApConfigWork.editor.StopEditing(True)
            ' A selection the user made is reapplied to the subbasin layer; the temporary
            ' all-feature selection is not.
            If Not bOIDSelSet Then m_hmsFunctions.ReAssignSelectionSet(m_map, pStreamLinkFLayer, pFLSelSet)
            ' This success text replaces any per-drain messages gathered during the loop, and
            ' OnClick displays it.
            exMessage = m_caption & " successfully completed."
        Catch ex As Exception
            ' If an exception arrives while still editing, edits since the last save are
            ' discarded.
            If ApConfigWork.editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.editor.StopOperation("")
                ApConfigWork.editor.StopEditing(False)
            End If
            exMessage = ex.ToString
            ' exStr is assigned only here, so the return value carries text only after an
            ' exception.
            exStr = exMessage
        Finally
            ' Finally runs on success, cancel and error alike: it releases the main cursor, hides
            ' the progress bar and redraws the view.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            m_activeview.Refresh()
        End Try
        Return exStr
    End Function
End Class
