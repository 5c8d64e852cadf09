' Runs watershed delineation at the selected points of a BatchPoint feature layer in ArcMap.
' OnClick first checks that the document is saved and that configuration loads.
' BatchPointDelineationWp then declares the grid and feature layers and the BatchPoint fields, has
' the framework resolve them through the layer form, and hands the resolved set to
' BatchPointDelineationWk. That method walks the selected points inside an edit session, builds a
' parameter table for HMSFunctions.doRiverSplit for each point, and records the outcome in
' BATCHDONE. All messages travel back through the ByRef exMessage string, which OnClick shows to
' the user.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Collections
Imports System.Data
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Editor

<ComClass(BatchPointsDelineate.ClassId, BatchPointsDelineate.InterfaceId, BatchPointsDelineate.EventsId)> _
Public Class BatchPointsDelineate
    Inherits BaseCommand

    #Region "Class Constants"
    Public Const ClassId As String = "77F98018-E230-4A26-ABEF-C75E55FE5812"
    Public Const InterfaceId As String = "C83D1933-9F1A-4FD6-85A7-2F957951F9D0"
    Public Const EventsId As String = "A319F516-27CC-4943-BC53-50C76A05DEA6"
#End Region

    #Region "Class Member variables"
    ''' <summary>
    ''' Document, map, view and cursor are set in OnClick and read later by BatchPointDelineationWk,
    ''' so the worker depends on OnClick having run first.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Dim m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Dim m_utilsGen As New ApUtilsGen
#End Region

    ''' <summary>
    ''' Sets the command's captions and category, loads configuration and resolves the help topic;
    ''' any exception is shown in a message box instead of propagating.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            m_app = hook
            m_bitmap = Nothing
            m_category = HMSConfig.ToolsCategory
            m_caption = "Delineate Batch Points"
            m_message = "Delineate Batch Points"
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption

            'initialize config file related variables
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName

            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DelineateBatchPoints", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_HelpSubTopic), "", "")
            ' An empty configured help topic falls back to the caption; it later becomes a help
            ' anchor with spaces replaced by underscores, e.g. Delineate_Batch_Points.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try

    End Sub

    Public Overrides Sub OnClick()

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map doubles as the active view so that it can be refreshed once the batch
            ' ends.
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            Dim msg As String = ""
            ' Work proceeds only for a saved document; otherwise the user is told and nothing is
            ' touched.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                msg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            'initialize config file related variables
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                msg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The worker reports everything through msg, and an empty msg means there is nothing
            ' to report.
            BatchPointDelineationWp(msg)
            If msg <> "" Then
                ' The text 20000 is treated as a silent code and is not displayed; any other
                ' non-empty message is shown.
                If msg <> CStr(20000) Then
                    MsgBox(msg, MsgBoxStyle.Information, m_caption)
                End If
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Declares the layers and fields the batch run needs, asks the framework to resolve them to
    ''' map layers, and on success passes them to BatchPointDelineationWk. Failures reach the caller
    ''' only through exMessage, and exceptions are caught and turned into text.
    ''' </summary>
    Private Sub BatchPointDelineationWp(ByRef exMessage As String)
        Try
            Dim apLayers As New ApLayers
            Dim apFields As ApFields
            Dim apField As ApField
            Dim apLayer As ApLayer

            ' Tags registered here are the keys BatchPointDelineationWk looks up with
            ' GetApLayerByTagName, so a renamed tag must change in both places; ProjectPoint is
            ' the only layer created without CREATE_NEW.
            apLayer = apLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.SURFACE_GRID, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.SURFACE_GRID, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("StreamLink", True, ApLayer.ApLayerType.SURFACE_GRID, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.ESRI_FEATURE)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("River", True, ApLayer.ApLayerType.ESRI_FEATURE, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("Subbasin", True, ApLayer.ApLayerType.ESRI_FEATURE, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("BatchPoint", True, ApLayer.ApLayerType.ESRI_FEATURE, ApLayer.ApLayerCreation.CREATE_NEW)
            apLayers.Add(apLayer, apLayer.TagName)

            'check if BatchPoint layer has the needed fields
            'create any fields if needed
            apFields = apLayer.Fields
            ' apLayer still refers to BatchPoint, the last layer added, so these four optional
            ' fields attach to it; BATCHDONE is the status flag the worker reads and writes.
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.NO, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DESCRIPT", ApField.ApFieldMustExist.NO, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SNAPON", ApField.ApFieldMustExist.NO, esriFieldType.esriFieldTypeSmallInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("BATCHDONE", ApField.ApFieldMustExist.NO, esriFieldType.esriFieldTypeSmallInteger)
            apFields.Add(apField, apField.TagName)

            ' Help and form settings go into the collection keyed by framework resource strings,
            ' which the layer resolution step reads by those keys.
            Dim pCollection As New dCollection
            pCollection.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_HelpCaption))
            pCollection.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_HelpFile))
            pCollection.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_HelpSubTopic))
            'set number of required control layers (except a control simple or complex line)
            pCollection.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_GetLayersFormNumControlLayers))
            pCollection.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_GetLayersFormDefaultDataFrame))
            pCollection.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_GetLayersFormConfigNode))

            ' The returned collection holds the resolved ApLayers at position 0 and an ApError at
            ' position 1; Nothing means no definition could be obtained.
            pCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, pCollection)
            If pCollection Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return
            Else
                apLayers = pCollection.GetValue(0)
                ' If both the layers and the error are Nothing, the method returns with exMessage
                ' unchanged, so OnClick shows nothing.
                If apLayers Is Nothing Then
                    Dim apError As ApError = pCollection.GetValue(1)
                    If apError IsNot Nothing Then
                        exMessage = apError.Message
                        Return
                    End If
                Else
                    ' The worker's return value is ignored here; only exMessage carries its result
                    ' back.
                    BatchPointDelineationWk(apLayers, exMessage)
                End If
            End If


        Catch ex As Exception
            exMessage = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Delineates at each selected BatchPoint feature whose BATCHDONE is 0, then sets it to 1 on
    ''' success or -1 on failure. It returns exMessage after a workspace mismatch or an exception
    ''' and returns retVal otherwise. Callers rely on the ByRef exMessage, which starts with a
    ''' processed-count line whenever the loop completes.
    ''' </summary>
    Public Function BatchPointDelineationWk(apLayers As ApLayers, ByRef exMessage As String) As String
        Dim retVal As String = Nothing
        Dim bOK As Boolean
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim valDesc As String
        Dim pWs As IWorkspace
        Dim pStepPrg As IStepProgressor

        Try

            Dim bBatchDoneFldIdx As Long
            Dim valBatchDone As Object
            Dim pApLayer As ApLayer
            Dim pDs As IDataset
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim pInDataset As IDataset
            Dim pFeat As IFeature

            Dim watNameFldIdx As Long
            Dim watDescFldIdx As Long
            Dim pntSnapOnFldIdx As Long
            Dim watName As Object
            Dim watDesc As Object
            Dim snapFlowPath As Object
            Dim flagDone As Long
            Dim totalFeatureCount As Long
            Dim stateOfSelection As Boolean
            Dim pSelSet As ISelectionSet

            Dim pSw As IStatusBar
            Dim searchDistanceInDataUnitsStr As String
            Dim searchDistance As Double

            pApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            Dim pAp As ApLayer
            Dim pSubbasinFL As IFeatureLayer
            Dim pSubbasinFC As IFeatureClass
            ' Subbasin is read here only for its workspace, which is treated as the project
            ' workspace for the edit session.
            pAp = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinFL = pAp.pLayer
            pSubbasinFC = pSubbasinFL.FeatureClass

            ' Field positions are taken once from the resolved field definitions and reused for
            ' every feature in the loop.
            watNameFldIdx = pApLayer.Fields.GetApFieldByTagName("NAME").index
            watDescFldIdx = pApLayer.Fields.GetApFieldByTagName("DESCRIPT").index
            pntSnapOnFldIdx = pApLayer.Fields.GetApFieldByTagName("SNAPON").index
            bBatchDoneFldIdx = pApLayer.Fields.GetApFieldByTagName("BATCHDONE").index

            ' The tracker is polled once per feature; when it says stop, the loop jumps to
            ' get_out, and because that leaves the Try block the Finally still closes the editor
            ' and releases the cursor.
            Dim pCancelTracker As ITrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)
            pSw = m_app.StatusBar
            pStepPrg = pSw.ProgressBar
            pStepPrg.Show()

            ' Get selection
            Dim returnValue As Long
            ' Fills the cursor, the total count, the selection set and the selection-state flag
            ' that later decides whether the selection is restored; any non-zero return counts as
            ' failure.
            returnValue = m_hmsFunctions.GetSelectionFeatureLayer(pFeatureLayer, pFeatCursor, totalFeatureCount, pSelSet, stateOfSelection)
            If returnValue <> 0 Then
                exMessage = "Could not get the selection set for " & pApLayer.Name & "!"
                Return retVal
            End If

            ' The progress range is set only for more than one feature, and stepping is guarded
            ' the same way, so a single point never moves the bar.
            If totalFeatureCount > 1 Then
                pStepPrg.MaxRange = totalFeatureCount
                pStepPrg.MinRange = 0
                pStepPrg.Message = "Delineating at batch points.."
                pStepPrg.StepValue = 1
                pStepPrg.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Delineating at batch points.."

            Dim flCount As Long
            Dim pTmpStr As String

            pDs = pSubbasinFC
            pWs = pDs.Workspace
            pInDataset = pFeatureClass
            ' BatchPoint must share the Subbasin workspace path because the edit session is
            ' started on that workspace; points stored in another geodatabase are rejected with a
            ' hint to import them.
            If pWs.PathName <> pInDataset.Workspace.PathName Then
                exMessage = "The " & pApLayer.AliasName & " layer must be located in the project workspace (" & pWs.PathName & ")."
                exMessage = exMessage & vbNewLine & "You can use the Import Batch Points function to import your points into this workspace."
                Return exMessage
            End If

            'need to start the geodatabase editor
            Call ApConfig.startEditor(pWs, Nothing)

            flCount = 0
            flagDone = 0

            ' The snap distance comes from configuration, and an empty or non-numeric value falls
            ' back to twice the document search tolerance, e.g. a tolerance of 5 map units gives
            ' 10.
            pTmpStr = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DelineateBatchPoints", "SnapToleranceInDataUnits", "", "")
            searchDistanceInDataUnitsStr = IIf(pTmpStr = "", 2 * m_doc.SearchTolerance, pTmpStr)
            searchDistanceInDataUnitsStr = IIf(IsNumeric(searchDistanceInDataUnitsStr), searchDistanceInDataUnitsStr, 2 * m_doc.SearchTolerance)
            searchDistance = CDbl(searchDistanceInDataUnitsStr)

            pFeat = pFeatCursor.NextFeature
            Do Until pFeat Is Nothing
                flCount += 1

                If Not pCancelTracker.Continue Then
                    GoTo get_out
                End If

                ' BATCHDONE selects the work: null rows and rows holding any value other than 0 (1
                ' after success, -1 after failure) are skipped, so a rerun handles only points
                ' never attempted; setting a point back to 0 makes it eligible again.
                valBatchDone = pFeat.Value(bBatchDoneFldIdx)
                If Not IsDBNull(valBatchDone) Then
                    'use this record
                    If valBatchDone = 0 Then
                        'this record has not been delineated previously
                        watName = pFeat.Value(watNameFldIdx)
                        watDesc = pFeat.Value(watDescFldIdx)
                        snapFlowPath = pFeat.Value(pntSnapOnFldIdx)

                        ' The hashtable is the whole interface to doRiverSplit: framework objects,
                        ' name and description, the ApLayers set, the point geometry and OID, and
                        ' the snap distance, with ISBATCH marking the call as part of this loop.
                        Dim htSplit As Hashtable = New Hashtable

                        htSplit.Add(HMSConfig.C_APPROGMGR, ApConfigWork.apProgMgr)
                        htSplit.Add(HMSConfig.C_APPLICATION, m_app)
                        htSplit.Add(HMSConfig.C_MAP, m_map)
                        ' Whatever this entry holds after the call is appended to exMessage when
                        ' the split fails.
                        htSplit.Add(HMSConfig.C_MSG, valDesc)

                        ' Null name or description values are passed on as empty strings.
                        If IsDBNull(watName) Then
                            htSplit.Add(HMSConfig.C_NAME, "")
                        Else
                            htSplit.Add(HMSConfig.C_NAME, watName)
                        End If
                        If IsDBNull(watDesc) Then
                            htSplit.Add(HMSConfig.C_DESC, "")
                        Else
                            htSplit.Add(HMSConfig.C_DESC, watDesc)
                        End If
                        htSplit.Add(ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.KEY_GetLayersFormApLayers), apLayers)
                        htSplit.Add("ISBATCH", True)
                        ' ShapeCopy gives the split routine its own copy of the geometry rather
                        ' than the feature's live shape.
                        htSplit.Add("USERPNT", pFeat.ShapeCopy)
                        htSplit.Add("USERPNTOID", pFeat.OID)

                        ' Only SNAPON = 1 uses the configured snap distance; null or any other
                        ' value uses twice the document search tolerance, e.g. SNAPON 0 with a
                        ' tolerance of 5 gives 10.
                        If IsDBNull(snapFlowPath) Then
                            htSplit.Add("SEARCHDIST", (2 * m_doc.SearchTolerance))
                        ElseIf (snapFlowPath = 1) Then
                            htSplit.Add("SEARCHDIST", searchDistance)
                        Else
                            htSplit.Add("SEARCHDIST", (2 * m_doc.SearchTolerance))
                        End If

                        If HMSFunctions.doRiverSplit(htSplit) Then
                            flagDone += 1
                            Try
                                ' A failed status write is ignored and the loop continues, leaving
                                ' BATCHDONE at its earlier stored value.
                                pFeat.Value(bBatchDoneFldIdx) = 1
                                pFeat.Store()
                            Catch ex As Exception
                                'problem writting status
                            End Try

                        Else
                            ' Failure messages pile up one per line beneath any earlier ones.
                            exMessage = exMessage & vbNewLine & htSplit.Item(HMSConfig.C_MSG)
                            Try
                                pFeat.Value(bBatchDoneFldIdx) = -1
                                pFeat.Store()
                            Catch ex As Exception
                                'problem writting status
                            End Try
                        End If
                        htSplit = Nothing
                    End If

                End If

                ' The edit session is stopped and restarted after every feature, skipped ones
                ' included, so each point's edits are closed out before the next point starts.
                ApConfig.stopEditor(pWs, True, valDesc)
                ApConfig.startEditor(pWs, Nothing)

                pFeat = pFeatCursor.NextFeature
                If totalFeatureCount > 1 Then
                    pStepPrg.Step()
                    pStepPrg.Message = "Delineating at batch points.." & CStr(flCount) & ".. Hit Esc to Cancel"
                End If

            Loop

            ' For example, 3 successes among 5 selected points gives "3 batch point(s) processed
            ' from 5 point(s)" followed by the collected failure lines; the total includes skipped
            ' points.
            exMessage = flagDone & " batch point(s) processed from " & totalFeatureCount & " point(s)" & vbNewLine & exMessage

            ' The original selection is put back through the helper whenever the state flag is
            ' False.
            If Not stateOfSelection Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatureLayer, pSelSet)
            End If

            pStepPrg.Hide()

            bOK = True

        Catch ex As Exception
            ' bOK stays False here and is passed to stopEditor in the Finally block.
            bOK = False
            exMessage = ex.ToString
            Return exMessage

        Finally
            ' Closes any edit session still open, passing bOK so a failed run stops the editor
            ' differently from a normal one.
            If Not ApConfigWork.Editor Is Nothing Then
                If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.stopEditor(pWs, bOK, valDesc)
                End If
            End If

            If Not pFeatCursor Is Nothing Then
                ' Releasing the COM cursor frees the geodatabase cursor at once instead of waiting
                ' for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If Not pStepPrg Is Nothing Then
                pStepPrg.Hide()
            End If
            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If

        End Try

' Reached after normal completion or a cancel, and returns retVal, which no path assigns.
get_out:
        Return retVal

    End Function

End Class
