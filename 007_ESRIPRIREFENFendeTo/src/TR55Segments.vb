' Places two marker points on the longest flow path of each subbasin and writes them to a
' FlowBreakPoints point layer: "AA" at a set distance from the start of the path, and "BB" where
' the path meets the subbasin's river. OnClick checks that the document is saved and that the
' configuration loads, then calls TR55SegmentsWp. TR55SegmentsWp describes the input and output
' layers and lets the user confirm them in a dialog, then hands the chosen layers to
' TR55SegmentsWk, which does the geometry work inside an edit session. All three report back
' through the same exMessage string, which OnClick shows unless it is empty or equals "20000".
#Region "Imports"

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

#End Region

''' <summary>
''' Registered as a COM class under the three GUID constants below, and run as an ArcMap command
''' through the OnCreate and OnClick overrides of BaseCommand.
''' </summary>
<ComClass(TR55Segments.ClassId, TR55Segments.InterfaceId, TR55Segments.EventsId)> _
 Public Class TR55Segments : Inherits BaseCommand

#Region "Class Constants"

    ''' <summary>
    ''' These strings form the COM identity of the command, so changing any of them registers it as
    ''' a different class.
    ''' </summary>
    Public Const ClassId As String = "906B47FE-C620-4792-A04C-68CA69EAAEE1"
    Public Const InterfaceId As String = "76C1175D-71AA-4397-97AA-4C1896CFBB63"
    Public Const EventsId As String = "C438ABF5-A781-4E7C-BD84-C17D0E82F033"

#End Region

#Region "Class Variables"

    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are set again on every OnClick, so they always refer to the
    ''' focus map at the time of the click.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and used again by TR55SegmentsWk, so the worker expects OnClick to have
    ''' run before it.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Supplies the unit conversion factor and the renderer that TR55SegmentsWk uses for the output
    ''' layer.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Used both as the metadata caption and as the anchor of the help link built in
    ''' TR55SegmentsWp.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Used only to call Try2RegisterAsVersioned on the output dataset before editing starts.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen

#End Region

#Region "Class Constructor"

    ''' <summary>
    ''' Only creates the ApUtilsGen helper; the application hook and the configuration are set up
    ''' later, in OnCreate.
    ''' </summary>
    Public Sub New()
        MyBase.new()

        m_utilsGen = New ApUtilsGen
    End Sub

#End Region

    ''' <summary>
    ''' Sets the command's caption, category and help data from the application hook and from the
    ''' loaded configuration.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "TR55 Flow Path Segments"
        m_message = "TR55 Flow Path Segments"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        ' The configuration is loaded here for the help file name, and loaded again in OnClick
        ' before any work starts.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName

        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55Segments", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_MetadataCaption), "", "")
        ' When the configuration has no help topic for this command, the caption serves as the
        ' topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Entry point for a click. Precondition failures are shown and stop the run. Otherwise the
    ''' result text from TR55SegmentsWp decides what is shown.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            Dim exMessage As String = ""

            ' The document must already be saved before the command can run, because without that
            ' the command stops with a request to add projected data and save.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Cursor style 2 is set before the long-running work and set again at several points
            ' inside TR55SegmentsWk.
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            TR55SegmentsWp(exMessage)
            ' An empty result shows nothing, and the value "20000" is also suppressed. Any other
            ' text, whether a warning list, an error or the success note, is shown in a message
            ' box.
            If exMessage = "" Then
            ElseIf exMessage <> CStr(20000) Then
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Sets HMSConfig.ProjectID, builds the layer and field specifications, and asks the framework
    ''' to resolve them with a dialog. Only when a valid ApLayers set comes back does it call
    ''' TR55SegmentsWk. Exceptions are shown here and not passed to OnClick.
    ''' </summary>
    Private Sub TR55SegmentsWp(ByRef exMessage As String)
        Try

            Dim v As String

            v = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")
            ' A missing ActiveProjectID becomes 999, and that value is also used in the output
            ' layer name below.
            v = IIf(v = "", 999, v)
            If IsNumeric(v) Then HMSConfig.ProjectID = CLng(v)

            'pcd setup
            Dim apLyr As ApLayer
            Dim apFld As ApField
            Dim apFlds As ApFields

            ' The layers are registered by tag name, and TR55SegmentsWk looks them up later by
            ' these same tags. RawDEM and FlowDirGrid are requested as raster inputs but are not
            ' read by the worker.
            Dim apLyrs As New ApLayers
            apLyr = apLyrs.Create("RawDEM", True, ApLayer.ApLayerType.apLtRaster)
            apLyrs.Add(apLyr, apLyr.TagName)
            apLyr = apLyrs.Create("FlowDirGrid", True, ApLayer.ApLayerType.apLtRaster)
            apLyrs.Add(apLyr, apLyr.TagName)
            apLyr = apLyrs.Create("Subbasin", True, ApLayer.ApLayerType.apLtVector)
            apFlds = apLyr.Fields
            ' apFldExisting means the HYDROID field must already be present in the Subbasin layer;
            ' its values are later matched against DRAINID in the other layers.
            apFld = apFlds.Create("HYDROID", ApField.ApFieldMustExist.apFldExisting, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apLyr.Fields = apFlds
            apLyrs.Add(apLyr, apLyr.TagName)
            apLyr = apLyrs.Create("River", True, ApLayer.ApLayerType.apLtVector)
            apLyrs.Add(apLyr, apLyr.TagName)
            apLyr = apLyrs.Create("LongestFlowPath", True, ApLayer.ApLayerType.apLtVector)
            apFlds = apLyr.Fields
            apFld = apFlds.Create("DRAINID", ApField.ApFieldMustExist.apFldExisting, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apLyr.Fields = apFlds
            apLyrs.Add(apLyr, apLyr.TagName)
            ' The output point layer is requested with apCreate, so it can be made if needed. Its
            ' dataset name gets the project ID as a suffix, for example "FlowBreakPoints999" with
            ' the default ID.
            apLyr = apLyrs.Create("FlowBreakPoints", False, ApLayer.ApLayerType.apLtVector, ApLayer.ApLayerCreation.apCreate, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                      ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "FlowBreakPoints" & CStr(HMSConfig.ProjectID), "FlowBreakPoints")
            apFlds = apLyr.Fields
            ' apFldExistOrAppendOrCreate lets an existing FlowBreakPoints table be reused and
            ' fills in any of the three fields it is missing.
            apFld = apFlds.Create("HYDROID", ApField.ApFieldMustExist.apFldExistOrAppendOrCreate, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("DRAINID", ApField.ApFieldMustExist.apFldExistOrAppendOrCreate, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("NAME", ApField.ApFieldMustExist.apFldExistOrAppendOrCreate, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apLyr.Fields = apFlds
            apLyrs.Add(apLyr, apLyr.TagName)

            ' Each value is keyed by a resource string, and these keys control the dialog's title,
            ' help link, caption and display, as well as the map and configuration node it works
            ' against.
            Dim gpParameters As New dCollection
            gpParameters.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_MetadataTitle))
            ' Spaces in the help topic become underscores for the page anchor, so the default
            ' topic "TR55 Flow Path Segments" becomes "#TR55_Flow_Path_Segments".
            gpParameters.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_MetadataHelpLink_URL))
            gpParameters.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_MetadataCaption))
            gpParameters.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_GPParam_ShowDialog))
            gpParameters.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_GPParam_ActiveMapName))
            gpParameters.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ResString_GPParam_XMLFileName))
            ' A Nothing result means the dialog gave no definition. Otherwise item 0 holds the
            ' resolved layers and item 1 holds an ApError.
            Dim objParams As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLyrs, gpParameters)

            If objParams Is Nothing Then 'no parameters selected
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If

            ' When item 0 is Nothing and item 1 is also Nothing, exMessage stays empty and OnClick
            ' shows nothing.
            apLyrs = CType(objParams.GetValue(0), ApLayers)
            If apLyrs Is Nothing Then 'no valid parameters; error object
                Dim pApError As ApError
                pApError = CType(objParams.GetValue(1), ApError)
                If pApError IsNot Nothing Then
                    exMessage = pApError.Message
                    Exit Sub
                End If
            Else
                TR55SegmentsWk(apLyrs, exMessage)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TR55SegmentsWp")
        End Try
    End Sub

    ''' <summary>
    ''' For each selected subbasin (or every subbasin if none is selected), this replaces that
    ''' subbasin's AA and BB points. Results go out through exMessage: warnings, a success note, or
    ''' the exception text. The function's own return value is assigned only in the Catch block.
    ''' </summary>
    Public Function TR55SegmentsWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim feature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim ssFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pointFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim oldPoint As ESRI.ArcGIS.Geodatabase.IFeature

        Dim featureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim rivCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim lfpCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pfbCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pointCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim statusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim stepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim lHHID As Long

        Dim sFieldValue As Object
        Dim nLen2Use As System.Double
        Dim nConversionFactor As System.Double
        Dim sAACalcLen As String

        Dim distanceAlongCurve As Double
        Dim distanceFromCurve As Double
        Dim bRightSide As Boolean
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

        Dim sAMessage As String = ""

        Dim nAAPointDistance_dd As Double
        Try
            'set up input layers
            Dim apLayerSubs As ApLayer
            Dim apLayerRiv As ApLayer
            Dim apLayerLFP As ApLayer
            Dim apLayerPFB As ApLayer

            ' Each tag resolves to an ApLayer whose pLayer must be a feature layer. The casts to
            ' IFeatureLayer depend on that.
            apLayerSubs = apLayers.GetApLayerByTagName("Subbasin")
            Dim pFeatureLayerSubs As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerSubs.pLayer
            Dim pFCSubs As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFCSubs = pFeatureLayerSubs.FeatureClass
            ' Refreshing the field indexes against the feature class makes the .index values used
            ' in Value(...) below point at the real columns.
            apLayerSubs.Fields.UpdateFieldsIndex(pFCSubs)

            apLayerRiv = apLayers.GetApLayerByTagName("River")
            Dim pFeatureLayerRiv As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerRiv.pLayer
            Dim pFCRiv As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFCRiv = pFeatureLayerRiv.FeatureClass
            apLayerRiv.Fields.UpdateFieldsIndex(pFCRiv)

            apLayerLFP = apLayers.GetApLayerByTagName("LongestFlowpath")
            Dim pFeatureLayerLFP As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerLFP.pLayer
            Dim pFCLFP As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFCLFP = pFeatureLayerLFP.FeatureClass
            Dim pGeoDsLFP As ESRI.ArcGIS.Geodatabase.IGeoDataset = pFCLFP
            apLayerLFP.Fields.UpdateFieldsIndex(pFCLFP)

            'set up output layers
            apLayerPFB = apLayers.GetApLayerByTagName("FlowBreakPoints")
            Dim pFeatureLayerPFB As ESRI.ArcGIS.Carto.IFeatureLayer = apLayerPFB.pLayer
            Dim pFCPFB As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFCPFB = pFeatureLayerPFB.FeatureClass
            apLayerPFB.Fields.UpdateFieldsIndex(pFCPFB)

            'set up input fields 
            Dim pInputSubs_ApFld_HYDROID As ApField = apLayerSubs.Fields.GetApFieldByTagName("HYDROID")
            Dim pInputLFP_ApFld_DRAINID As ApField = apLayerLFP.Fields.GetApFieldByTagName("DRAINID")
            'set up output fields
            Dim pOutputPFB_ApFld_DRAINID As ApField = apLayerPFB.Fields.GetApFieldByTagName("DRAINID")
            Dim pOutputPFB_ApFld_NAME As ApField = apLayerPFB.Fields.GetApFieldByTagName("NAME")

            ' This fills nLen2Use and nConversionFactor from the flow path dataset and the map.
            ' Any returned text ends the run before any editing starts.
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(pGeoDsLFP, m_map, nLen2Use, nConversionFactor, False)
            If exMessage <> "" Then Exit Function

            'needed for edits
            Dim outDS As IDataset
            Dim ws As IWorkspace
            ' The edit session is opened on the workspace of the output point class, so only that
            ' workspace's edits are saved or discarded.
            outDS = pFCPFB
            ws = outDS.Workspace

            'Will be used for cleaning up old points
            Dim pFeatureSelection As IFeatureSelection
            Dim pSelectedFeatures As ISelectionSet
            Dim lSelectedFeatureCount As Long
            pFeatureSelection = pFeatureLayerSubs
            pSelectedFeatures = pFeatureSelection.SelectionSet
            lSelectedFeatureCount = pSelectedFeatures.Count
            ' With no subbasins selected, a selection of all subbasins is built in the default
            ' scratch workspace, so both passes below then cover every subbasin.
            If lSelectedFeatureCount = 0 Then
                Dim pScratchWSFactory As IScratchWorkspaceFactory
                pScratchWSFactory = New ScratchWorkspaceFactory
                Dim scratchWorkspace As IWorkspace
                scratchWorkspace = pScratchWSFactory.DefaultScratchWorkspace
                pSelectedFeatures = pFCSubs.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, scratchWorkspace)
                lSelectedFeatureCount = pSelectedFeatures.Count
            End If

            'set flag to disable automatic saving between versions
            m_utilsGen.Try2RegisterAsVersioned(outDS, True)

            ' A single edit operation covers the deletes and inserts. It is saved at the end,
            ' saved in batches of 4999 subbasins inside the loop, and discarded on cancel or
            ' error.
            ApConfigWork.Editor.StartEditing(ws)
            ApConfigWork.Editor.StartOperation()

            m_mousecursor.SetCursor(2)

            'delete old points
            m_app.StatusBar.Message(0) = "Removing existing points.."
            ' First pass: removes every FlowBreakPoints feature that intersects a processed
            ' subbasin polygon, whatever its DRAINID.
            pSelectedFeatures.Search(Nothing, False, featureCursor)
            ssFeature = featureCursor.NextFeature

            Dim filterS As ISpatialFilter
            Dim pInputPolygon As ESRI.ArcGIS.Geometry.IPolygon

            filterS = New SpatialFilter
            filterS.GeometryField = pFCPFB.ShapeFieldName
            filterS.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            Do While Not ssFeature Is Nothing
                ' A failure for one polygon is ignored so the rest still get cleaned. The Finally
                ' block releases that polygon's point cursor either way.
                Try 'this section may throw in case some layers are not populated
                    pInputPolygon = ssFeature.ShapeCopy
                    filterS.Geometry = pInputPolygon
                    pointCursor = pFCPFB.Search(filterS, False)
                    pointFeature = pointCursor.NextFeature
                    Do While Not pointFeature Is Nothing
                        ' Deleting through a non-recycling search cursor lets each feature be
                        ' removed while the cursor moves on.
                        pointFeature.Delete()
                        pointFeature = pointCursor.NextFeature
                    Loop
                Catch ex As Exception
                Finally
                    If Not pointCursor Is Nothing Then
                        Marshal.ReleaseComObject(pointCursor)
                        pointCursor = Nothing
                    End If
                End Try

                ssFeature = featureCursor.NextFeature
            Loop

            m_app.StatusBar.Message(0) = "Computing TR55 flow path segments.."
            If Not featureCursor Is Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            ' The selection is searched again because the first cursor is spent. The second pass
            ' walks the same subbasins in the same order.
            pSelectedFeatures.Search(Nothing, False, featureCursor)

            ssFeature = featureCursor.NextFeature

            'Get the status bar object from the application
            statusBar = m_app.StatusBar
            'Get the statusbar's ProgressBar object and make it visible
            stepProgressor = statusBar.ProgressBar

            stepProgressor.Show()
            ' The progress range is set only for more than one subbasin, and the Step calls at the
            ' end of the loop check the same condition.
            If lSelectedFeatureCount > 1 Then
                stepProgressor.MaxRange = lSelectedFeatureCount
                stepProgressor.MinRange = 0
                stepProgressor.Message = "Computing TR55 flow path segments.."
                stepProgressor.StepValue = 1
                stepProgressor.Position = 0
            End If
            Dim lSplitCounter As Long = 0

            ' Esc presses are picked up by this tracker, which is checked at the top of every
            ' iteration.
            Dim tkc As ITrackCancel = New ESRI.ArcGIS.Display.CancelTrackerClass
            m_mousecursor.SetCursor(2)

            sAACalcLen = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55Segments", "AAPointMeters", "", "")
            sAACalcLen = IIf(sAACalcLen = "", 30.48, sAACalcLen)
            ' The AA distance is the AAPointMeters setting (default 30.48) divided by nLen2Use.
            ' For example, 30.48 / 0.3048 = 100 units along the path.
            nAAPointDistance_dd = CDbl(sAACalcLen) / nLen2Use

            Dim sr As ISpatialReference = CType(pFCRiv, IGeoDataset).SpatialReference
            Dim nFalseX As Double
            Dim nFalseY As Double
            Dim nXYUnits As Double
            Dim nDistanceToBuffer As Double
            sr.GetFalseOriginAndUnits(nFalseX, nFalseY, nXYUnits)
            ' The river buffer is 100 divided by the XY units of the river spatial reference. With
            ' nXYUnits = 1000 the buffer is 0.1 map units.
            nDistanceToBuffer = 100 / nXYUnits

            m_mousecursor.SetCursor(2)

            ' Second pass, one subbasin per iteration: find its longest flow path by DRAINID,
            ' clear older points with that DRAINID, add the AA point, then find and add the BB
            ' point.
            Do Until ssFeature Is Nothing
                lSplitCounter += 1
                ' lHHID counts subbasins since the last save and is reset to 0 at each batch save.
                ' lSplitCounter keeps the total for the progress message.
                lHHID += 1
                ' On cancel the open operation is stopped and editing ends without saving, so only
                ' this batch is lost. Batches saved earlier remain.
                If Not tkc.Continue Then
                    exMessage = "Operation cancelled!"
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    Exit Function
                End If

                sFieldValue = ssFeature.Value(pInputSubs_ApFld_HYDROID.index)
                If Not IsDBNull(sFieldValue) Then
                    pQueryFilter = New QueryFilter
                    ' Val turns the HYDROID value into a number before it goes into the text, so a
                    ' value of 12 gives the clause "DRAINID = 12".
                    pQueryFilter.WhereClause = pInputLFP_ApFld_DRAINID.Name & " = " & CStr(Val(sFieldValue)) & ""
                    lfpCursor = pFCLFP.Search(pQueryFilter, False)
                    ' Only the first matching flow path is used. The cursor is released at once
                    ' because the feature stays valid after that.
                    feature = lfpCursor.NextFeature
                    Marshal.ReleaseComObject(lfpCursor)
                    lfpCursor = Nothing

                    'if feature point already created, delete
                    pQueryFilter = New QueryFilter
                    ' Any older AA or BB points tagged with this DRAINID are removed too, so
                    ' running again replaces points rather than adding to them.
                    pQueryFilter.WhereClause = pOutputPFB_ApFld_DRAINID.Name & " = " & CStr(Val(sFieldValue)) & ""
                    pfbCursor = pFCPFB.Search(pQueryFilter, False)
                    oldPoint = pfbCursor.NextFeature()
                    Do Until oldPoint Is Nothing
                        oldPoint.Delete()
                        oldPoint = pfbCursor.NextFeature
                    Loop
                    Marshal.ReleaseComObject(pfbCursor)
                    pfbCursor = Nothing
                End If

                Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
                Dim pSubCurve As ESRI.ArcGIS.Geometry.ICurve

                Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
                Dim ic As ESRI.ArcGIS.Geometry.ITopologicalOperator2
                Dim pGeometryColl As ESRI.ArcGIS.Geometry.IGeometryCollection
                Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
                Dim pGeometryIntersection As ESRI.ArcGIS.Geometry.IGeometry
                Dim nDistTraveled As Double = Double.MaxValue

                If feature IsNot Nothing Then
                    pCurve = feature.ShapeCopy
                    ' GetSubcurve with asRatio False measures nAAPointDistance_dd in map units
                    ' from the start of the path. The end of that subcurve becomes the AA point.
                    pCurve.GetSubcurve(0, nAAPointDistance_dd, False, pSubCurve)

                    Dim ssFeatureA As ESRI.ArcGIS.Geodatabase.IFeature
                    ssFeatureA = pFCPFB.CreateFeature
                    ssFeatureA.Shape = pSubCurve.ToPoint
                    ssFeatureA.Value(pOutputPFB_ApFld_NAME.index) = "AA"
                    ssFeatureA.Value(pOutputPFB_ApFld_DRAINID.index) = Val(sFieldValue)
                    ssFeatureA.Store()

                    ' Locate the river in this basin
                    rivCursor = pFCRiv.Search(pQueryFilter, False)
                    pFeat = rivCursor.NextFeature
                    If pFeat Is Nothing Then
                        sAMessage = sAMessage & vbCrLf & "A river is not found for the subbasin with HYDROID = " & CStr(Val(sFieldValue)) & "."
                        ' With no river, BB falls back to the end point of the flow path, and a
                        ' warning line is added.
                        pPoint = pCurve.ToPoint
                    Else
                        Dim pFlowPath As ESRI.ArcGIS.Geometry.IPolyline
                        Dim iPointCollection As ESRI.ArcGIS.Geometry.IPointCollection
                        Dim iquerypoint As ESRI.ArcGIS.Geometry.IPoint
                        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline
                        Dim iCounter As Long
                        Dim pPolylineList As Generic.List(Of ESRI.ArcGIS.Geometry.IPolyline)
                        pPolylineList = New Generic.List(Of ESRI.ArcGIS.Geometry.IPolyline)
                        ' All matching river polylines are gathered twice: into a bag for the
                        ' union, and into a list for the per-river fallback below.
                        pGeometryColl = New ESRI.ArcGIS.Geometry.GeometryBag
                        Do While pFeat IsNot Nothing
                            pPolylineList.Add(pFeat.ShapeCopy)
                            pGeometryColl.AddGeometry(pFeat.ShapeCopy)

                            pFeat = rivCursor.NextFeature
                        Loop
                        pPolyline = New ESRI.ArcGIS.Geometry.Polyline
                        ic = pPolyline
                        ic.ConstructUnion(pGeometryColl)
                        ic.IsKnownSimple = False
                        ic.Simplify()
                        ' The unioned, simplified rivers are buffered through
                        ' HMSConfig.try2Buffer. A Nothing result sends the code to the per-river
                        ' path.
                        pGeometry = HMSConfig.try2Buffer(pPolyline, nDistanceToBuffer)
                        pFlowPath = feature.ShapeCopy  'get the longest flow path for the subbasin

                        ' Fallback: buffer each river separately and collect every vertex of the
                        ' buffer's intersection with the flow path. A river that fails is skipped,
                        ' so a result may come from only some of the rivers.
                        If pGeometry Is Nothing Then
                            Dim bufferPoly As ESRI.ArcGIS.Geometry.IPolygon
                            Dim currentIntersection As ESRI.ArcGIS.Geometry.IGeometry
                            Dim pIntersectionPointCollectionL As ESRI.ArcGIS.Geometry.IPointCollection
                            Dim pPointList As Generic.List(Of ESRI.ArcGIS.Geometry.IPoint)
                            pPointList = New Generic.List(Of ESRI.ArcGIS.Geometry.IPoint)
                            For Each riverPolyline As ESRI.ArcGIS.Geometry.IPolyline In pPolylineList
                                Try
                                    ic = riverPolyline
                                    bufferPoly = ic.Buffer(nDistanceToBuffer)
                                    ic = bufferPoly
                                    currentIntersection = ic.Intersect(pFlowPath, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                                    If TypeOf currentIntersection Is ESRI.ArcGIS.Geometry.IPointCollection Then
                                        pIntersectionPointCollectionL = currentIntersection
                                        For iCounter = 0 To pIntersectionPointCollectionL.PointCount - 1
                                            iquerypoint = pIntersectionPointCollectionL.Point(iCounter)
                                            pPointList.Add(iquerypoint)
                                        Next iCounter
                                    End If
                                Catch ex As Exception
                                    'permissible to allow incomplete results for research purposes only
                                End Try
                            Next riverPolyline

                            ' Each collected vertex is snapped to the flow path, and the one
                            ' nearest the path's start becomes BB. For example, snapped positions
                            ' 0.7 and 0.4 give the point at 0.4.
                            If pPointList.Count > 0 Then
                                Dim pPointA As ESRI.ArcGIS.Geometry.IPoint
                                nDistTraveled = Double.MaxValue
                                For Each pPointB As ESRI.ArcGIS.Geometry.IPoint In pPointList

                                    pPointA = New ESRI.ArcGIS.Geometry.PointClass
                                    ' asRatio True returns distanceAlongCurve as a fraction of the
                                    ' path length from 0 to 1. pPointA is the snapped point on the
                                    ' path, not the raw intersection vertex.
                                    pFlowPath.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPointB, True, pPointA, distanceAlongCurve, distanceFromCurve, bRightSide)
                                    If distanceAlongCurve < nDistTraveled Then
                                        nDistTraveled = distanceAlongCurve
                                        pPoint = pPointA
                                    End If
                                Next
                            End If
                        Else
                            ' Buffer path: BB is the first vertex of the 1-dimension intersection
                            ' of the river buffer with the flow path, if that intersection has any
                            ' points.
                            ic = pGeometry
                            pGeometryIntersection = ic.Intersect(feature.ShapeCopy, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                            If Not pGeometryIntersection Is Nothing Then
                                If TypeOf pGeometryIntersection Is ESRI.ArcGIS.Geometry.IPointCollection Then
                                    iPointCollection = pGeometryIntersection
                                    If iPointCollection.PointCount >= 1 Then
                                        pPoint = iPointCollection.Point(0)
                                    End If 'at least one point in the intersection
                                End If 'point geometry
                            End If 'intersection possible
                        End If 'get the BB point
                    End If  'Else (a stream was found in this subbasin)

                    Marshal.ReleaseComObject(rivCursor)
                    rivCursor = Nothing

                    ' When no intersection point was found, BB falls back to the path's end point
                    ' and a warning with the DRAINID is recorded.
                    If pPoint Is Nothing Then
                        sAMessage = sAMessage & vbCrLf & "An intersection point between river and longest flowpath could not be found for the subbasin with DRAINID = " & CStr(Val(sFieldValue)) & "."
                        pPoint = pCurve.ToPoint
                    End If
                    If pPoint IsNot Nothing Then
                        ' The BB point carries NAME "BB" and the same numeric DRAINID as the AA
                        ' point, so the next run's DRAINID query removes both points.
                        pointFeature = pFCPFB.CreateFeature
                        pointFeature.Shape = pPoint
                        pointFeature.Value(pOutputPFB_ApFld_NAME.index) = "BB"
                        pointFeature.Value(pOutputPFB_ApFld_DRAINID.index) = Val(sFieldValue)
                        pointFeature.Store()
                    End If
                    ' Per-subbasin geometry references are cleared so that the next iteration
                    ' starts without them.
                    Marshal.ReleaseComObject(pCurve)
                    pCurve = Nothing
                    pPoint = Nothing
                    pGeometryColl = Nothing
                    pGeometryIntersection = Nothing
                    ic = Nothing
                    pGeometry = Nothing
                End If 'longest flow path found

                If lSelectedFeatureCount > 1 Then
                    stepProgressor.Step()
                    stepProgressor.Message = "Computing TR55 flow path segments " & CStr(lSplitCounter) & ".. Hit Esc to Cancel"
                End If

                ' Every 4999 subbasins the edits are saved and a new session and operation are
                ' started on the same workspace. This keeps each edit operation to a bounded size.
                If lHHID = 4999 Then
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(True)
                    ApConfigWork.Editor.StartEditing(ws)
                    ApConfigWork.Editor.StartOperation()
                    lHHID = 0
                End If
                ssFeature = featureCursor.NextFeature    'get next Feature in the selected set
            Loop

            ' Closes the last, partial batch and saves it.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' The renderer is applied after saving, and UpdateContents then refreshes the table of
            ' contents to match.
            m_hmsFunctions.setApLayerRenderer(apLayerPFB, Nothing, "")

            m_doc.UpdateContents()

            Marshal.ReleaseComObject(featureCursor)
            featureCursor = Nothing

            ' Warnings take the place of the success message. The extra note tells the user that
            ' fallback BB points sit at the end of the flow path.
            If sAMessage <> "" Then
                sAMessage = sAMessage & vbCrLf & "The BB points are placed at the end of the flow path line. You may need to move the point(s) manually!"
                exMessage = sAMessage
                Exit Function
            End If

            exMessage = m_caption & " successfully completed."

        Catch ex As Exception
            ' On an exception, unsaved edits are discarded only if an edit session is still open.
            ' The full exception text becomes the result.
            If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString
            TR55SegmentsWk = exMessage
        Finally

            ' Any cursor still held because the run ended early is released here. The progress bar
            ' is hidden and the view redrawn on every exit path, including the early Exit Function
            ' returns.
            If Not featureCursor Is Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            If Not pfbCursor Is Nothing Then
                Marshal.ReleaseComObject(pfbCursor)
                pfbCursor = Nothing
            End If

            If Not lfpCursor Is Nothing Then
                Marshal.ReleaseComObject(lfpCursor)
                lfpCursor = Nothing
            End If

            If Not rivCursor Is Nothing Then
                Marshal.ReleaseComObject(rivCursor)
                rivCursor = Nothing
            End If

            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
            End If

            m_activeview.Refresh()
        End Try
    End Function
End Class
