' Shared helpers for ArcMap editing and network tracing. One group writes ID values from an array
' into HYDROID and DRAINID fields and copies a grid code into GridID. Another copies geometries
' from one feature class into a layer's class. A third finds tables, relationship classes and
' geometric networks by case-insensitive name in a workspace. The last group traces from a point
' on a geometric network and selects the upstream or downstream elements through the Utility
' Network Analysis extension. The editing methods all follow the same order: make sure the fields
' exist through ApFields and AllFieldsOk, resolve field indices, start an edit session and
' operation, walk a cursor with the status bar progressor, store each feature, then save; on error
' they release the cursor and stop editing without saving. The tracing methods switch the
' extension's current network to the given one and put the previous one back afterwards.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Feature n in cursor order receives dArray(n) in both HYDROID and DRAINID, so dArray must
    ''' have at least as many entries as the class has rows; a shorter array raises an error and
    ''' every edit is discarded. On entry lCount sizes the progressor; on success it holds the
    ''' number of features written. Returns 0 on success, 0 also when GridID cannot be resolved,
    ''' 20003 when HYDROID or DRAINID cannot be resolved, -1 on cancel, otherwise the error number.
    ''' </summary>
    Public Shared Function PopulateHydroIDGridIDDrainID(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef oLayer As ApLayer, ByRef sGridCode As String, ByRef dArray As Double(), ByRef lCount As Integer) As Integer
        'read from field Gridid, write to fields Hydroid, and Gridid in the given hydro feature layer
        'also reit existung DrainID in the given hydro feature layer

        On Error GoTo errHandler

        Dim pWorkspace As IWorkspace, pFC As IFeatureClass
        Dim pCursor As IFeatureCursor, pFeature As IFeature
        Dim pStepPro As IStepProgressor
        Dim lGridCodeFNum As Short, lHydroIDFNum As Short, lGridIDFNum As Short, lDrainIDFNumTo As Short
        Dim oGridIDFld As ApField, oDrainIDFldFrom As ApField, oDrainIDFldTo As ApField
        Dim bStartedEdit As Boolean = False

        ' The layer must wrap an IFeatureLayer; its workspace is the one put into editing below.
        pFC = CType(oLayer.pLayer, IFeatureLayer).FeatureClass
        pWorkspace = CType(pFC, IDataset).Workspace
        pStepPro = pApp.StatusBar.ProgressBar
        pStepPro.Show()

        ' When lCount is zero or negative the progressor range is left as it was.
        If lCount > 0 Then
            pStepPro.MaxRange = lCount
            pStepPro.MinRange = 0
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        pStepPro.Message = "Assigning HydroID, GridID and DrainID for  " & pFC.AliasName
        Dim pCursr As IMouseCursor
        pCursr = New MouseCursor
        pCursr.SetCursor(2)
        pApp.StatusBar.Message(0) = "Assigning HydroID, GridID and DrainID .."
        'the "From" fields
        oDrainIDFldFrom = oLayer.Fields.GetApFieldByTagName("HYDROID")
        oDrainIDFldTo = oLayer.Fields.GetApFieldByTagName("DRAINID")
        If oDrainIDFldFrom Is Nothing Or oDrainIDFldTo Is Nothing Then
            'the new fields
            Dim ofields As New ApFields
            'must assume that layer contains ApFields
            oDrainIDFldFrom = ofields.Create("HYDROID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 0)
            ofields.Add(oDrainIDFldFrom, oDrainIDFldFrom.Name)
            oDrainIDFldTo = ofields.Create("DRAINID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "DrainID", "DrainID", 8, 0, "DrainID", 0)
            ofields.Add(oDrainIDFldTo, oDrainIDFldTo.Name)
            apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, ofields, Nothing, "")
        End If

        ' GridID is handled only when a grid code field name is given; otherwise lGridCodeFNum
        ' keeps its default of 0 and the copy inside the loop is skipped.
        If sGridCode <> "" Then
            'add new attributes fields if they do not exist
            oGridIDFld = oLayer.Fields.GetApFieldByTagName(ApConfigWSHP.FN_GRIDID)
            If oGridIDFld Is Nothing Then
                Dim ofields As New ApFields
                oGridIDFld = ofields.Create(ApConfigWSHP.FN_GRIDID, ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "GridID", "GridID", 8, 0, "GridID", 0)
                ofields.Add(oGridIDFld, oGridIDFld.Name)
                apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, ofields, Nothing, "")
            End If
            ' The tag lookup can return an ApField whose physical field is absent from the class,
            ' so the field index is checked again and the field is redefined if it is missing.
            lGridIDFNum = pFC.FindField(oGridIDFld.Name)
            If lGridIDFNum < 0 Then
                Dim ofields As New ApFields
                oGridIDFld = ofields.Create(ApConfigWSHP.FN_GRIDID, ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "GridID", "GridID", 8, 0, "GridID", 0)
                ofields.Add(oGridIDFld, oGridIDFld.Name)
                apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, ofields, Nothing, "")
            End If
            lGridCodeFNum = pFC.FindField(sGridCode)
            ' Indices are resolved again because AllFieldsOk may have changed the schema.
            lGridIDFNum = pFC.FindField(oGridIDFld.Name)

            ' Leaves without opening an edit session, so there is nothing to roll back.
            If lGridIDFNum < 0 Then
                MsgBox(oGridIDFld.Name & " could not be found", MsgBoxStyle.OkOnly, "Populate HydroID and GridID")
                pStepPro.Hide()
                Return 0
            End If
        End If

        lHydroIDFNum = pFC.FindField(oDrainIDFldFrom.Name)

        lDrainIDFNumTo = pFC.FindField(oDrainIDFldTo.Name)

        ' Same double check as for GridID: a field known by tag but absent from the class is
        ' defined again.
        If lHydroIDFNum < 0 Then
            Dim ofields As New ApFields
            oDrainIDFldFrom = ofields.Create("HYDROID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "HydroID", "HydroID", 8, 0, "HydroID", 0)
            ofields.Add(oDrainIDFldFrom, oDrainIDFldFrom.Name)

            apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, ofields, Nothing, "")
        End If
        If lDrainIDFNumTo < 0 Then
            Dim ofields As New ApFields
            oDrainIDFldTo = ofields.Create("DRAINID", ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeInteger, "DrainID", "DrainID", 8, 0, "DrainID", 0)
            ofields.Add(oDrainIDFldTo, oDrainIDFldTo.Name)

            apProgMgr.pUtils.AllFieldsOk(pApp, oLayer, ofields, Nothing, "")
        End If


        ' Final lookup after any schema changes; both indices must be valid before editing starts.
        lHydroIDFNum = pFC.FindField(oDrainIDFldFrom.Name)

        lDrainIDFNumTo = pFC.FindField(oDrainIDFldTo.Name)

        If lHydroIDFNum < 0 Or lDrainIDFNumTo < 0 Then
            MsgBox(oDrainIDFldFrom.Name & ", and " & oDrainIDFldTo.Name & " could not be found", MsgBoxStyle.OkOnly, "Populate HydroID and GridID")
            pStepPro.Hide()
            Return 20003
        End If

        ' bStartedEdit tells errHandler whether it has a session to abort.
        pEditor.StartEditing(pWorkspace)
        pEditor.StartOperation()
        bStartedEdit = True
        Dim pTrackCancel As ITrackCancel

        ' Non-recycling cursor over every feature with no filter; its order decides which array
        ' entry each feature gets.
        pCursor = pFC.Search(Nothing, False)
        pFeature = pCursor.NextFeature
        ' lCount is reused as both the array index and the running count of written features.
        lCount = 0

        pTrackCancel = New CancelTracker
        While Not pFeature Is Nothing
            ' A cancel jumps to errHandler with Err.Number 0, which the handler turns into -1 and
            ' which discards all edits.
            If pTrackCancel.Continue = False Then
                GoTo errHandler
            End If
            'write the drainage basin ID to the HydroID field
            pFeature.Value(lHydroIDFNum) = dArray(lCount)
            If lGridCodeFNum > 0 Then
                pFeature.Value(lGridIDFNum) = pFeature.Value(lGridCodeFNum)
            End If

            'write the DrainID to the DRAINID field
            pFeature.Value(lDrainIDFNumTo) = dArray(lCount)

            pFeature.Store()

            pFeature = pCursor.NextFeature
            pStepPro.Step()
            lCount = lCount + 1
            pStepPro.Message = "Assigning HydroID and GridID " & lCount & ".. " & "Hit Esc to Cancel"
        End While
        ' The cursor is released before the edit session is stopped and saved.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        pEditor.StopOperation("HydroIDGridID")
        pEditor.StopEditing(True)
        ' Err.Number is 0 here, because any error under On Error GoTo would already have jumped to
        ' errHandler.
        PopulateHydroIDGridIDDrainID = Err.Number
        pStepPro.Hide()
        Exit Function
errHandler:
        ' A zero error number can only come from a cancel, so it becomes -1 to make it distinct
        ' from success; the open operation is then stopped and the session ended without saving.
        PopulateHydroIDGridIDDrainID = Err.Number
        If PopulateHydroIDGridIDDrainID = 0 Then PopulateHydroIDGridIDDrainID = -1
        If Not pStepPro Is Nothing Then pStepPro.Hide()
        If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        If bStartedEdit AndAlso pEditor.EditState = esriEditState.esriStateEditing Then
            pEditor.StopOperation("HydroIDGridID")
            pEditor.StopEditing(False)
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Appends one new feature per source feature to the layer's class, copying only the shape and,
    ''' when sGridCode is given, that field's value into GridID. Features already in the target are
    ''' left in place. Returns 0 on success, otherwise the error number, with the edits discarded.
    ''' </summary>
    Public Shared Function CopyFeaturesToEmptyFeatureClass(ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef oApLayer As ApLayer, ByRef pFeatureClassFrom As IFeatureClass, ByRef sGridCode As String) As Integer
        'read from field sGridCode, write to field GridID- creates it if it doesn't exist

        On Error GoTo errHandler

        Dim pFeatureClass As IFeatureClass, pWorkspace As IWorkspace
        Dim pCursor As IFeatureCursor, pFeature As IFeature, pFeatureTo As IFeature
        Dim pStepPro As IStepProgressor
        Dim bGridIDExists As Boolean
        Dim lGridCodeFNum As Short, lGridIDFNumTo As Short
        Dim oGridIDFld As ApField, ofields As ApFields
        Dim bStartedEdit As Boolean = False

        pFeatureClass = CType(oApLayer.pLayer, IFeatureLayer).FeatureClass
        pWorkspace = CType(pFeatureClass, IDataset).Workspace
        ' bGridIDExists only records whether a grid code field name was supplied, not whether
        ' GridID exists.
        If sGridCode = "" Then
            bGridIDExists = False
        Else
            bGridIDExists = True
        End If


        'add new attributes fields if they do not exist
        If bGridIDExists Then
            oGridIDFld = oApLayer.Fields.GetApFieldByTagName(ApConfigWSHP.FN_GRIDID)
            If oGridIDFld Is Nothing Then
                ofields = New ApFields
                ' GridID is defined as a double field here, unlike the integer GridID in
                ' PopulateHydroIDGridIDDrainID.
                oGridIDFld = ofields.Create(ApConfigWSHP.FN_GRIDID, ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeDouble, "GridID", "GridID", 8, 0, "GridID", 0)
                ofields.Add(oGridIDFld, oGridIDFld.Name)
                apProgMgr.pUtils.AllFieldsOk(pApp, oApLayer, ofields, Nothing, "")
            End If
            lGridIDFNumTo = pFeatureClass.FindField(oGridIDFld.Name)
            If lGridIDFNumTo < 0 Then
                ofields = New ApFields
                oGridIDFld = ofields.Create(ApConfigWSHP.FN_GRIDID, ApField.ApFieldMustExist.Must, esriFieldType.esriFieldTypeDouble, "GridID", "GridID", 8, 0, "GridID", 0)
                ofields.Add(oGridIDFld, oGridIDFld.Name)
                apProgMgr.pUtils.AllFieldsOk(pApp, oApLayer, ofields, Nothing, "")
            End If

            ' The grid code index comes from the source class and the GridID index from the target
            ' class.
            lGridCodeFNum = pFeatureClassFrom.FindField(sGridCode)
            lGridIDFNumTo = pFeatureClass.FindField(oGridIDFld.Name)
        End If
        pStepPro = pApp.StatusBar.ProgressBar
        pStepPro.Show()
        Dim lCount As Integer

        ' Counts all source rows to size the progressor before the copy starts.
        lCount = CType(pFeatureClassFrom, ITable).RowCount(Nothing)
        If lCount > 0 Then
            pStepPro.MaxRange = lCount
            pStepPro.MinRange = 0
            pStepPro.Message = "Copying features.."
            pStepPro.StepValue = 1
            pStepPro.Position = 0
        End If

        pEditor.StartEditing(pWorkspace)
        pEditor.StartOperation()
        bStartedEdit = True
        pCursor = pFeatureClassFrom.Search(Nothing, False)
        pFeature = pCursor.NextFeature
        lCount = 0
        Dim pTrackCancel As ITrackCancel

        pTrackCancel = New CancelTracker

        While Not pFeature Is Nothing
            If pTrackCancel.Continue = False Then
                ' Under On Error GoTo the thrown exception goes to errHandler, which discards all
                ' copied features.
                Throw New OperationCanceledException()
            End If
            lCount = lCount + 1
            pFeatureTo = pFeatureClass.CreateFeature
            ' ShapeCopy gives the new feature its own geometry instead of the source feature's
            ' shape object.
            pFeatureTo.Shape = pFeature.ShapeCopy
            If bGridIDExists Then
                pFeatureTo.Value(lGridIDFNumTo) = pFeature.Value(lGridCodeFNum)
            End If
            pFeatureTo.Store()
            pFeature = pCursor.NextFeature
            pStepPro.Step()
            pStepPro.Message = "Copying features " & lCount & ".. " & "Hit Esc to Cancel"
        End While
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing

        pStepPro.Hide()
        pEditor.StopOperation("Copy Features")
        pEditor.StopEditing(True)
        Return Err.Number
errHandler:
        ' Any error, including a cancel, stops the operation and ends the session without saving.
        CopyFeaturesToEmptyFeatureClass = Err.Number
        If Not pStepPro Is Nothing Then pStepPro.Hide()
        If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

        If bStartedEdit AndAlso pEditor.EditState = esriEditState.esriStateEditing Then '1= is editing
            pEditor.StopOperation("HydroIDGridID")
            pEditor.StopEditing(False)
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the first table dataset whose name matches sName ignoring case, as an ITable.
    ''' Returns Nothing when nothing matches or when any call fails.
    ''' </summary>
    Public Shared Function CheckTableInWorkspace(ByRef pWorkspace As IWorkspace, ByRef sName As String) As ITable
        On Error GoTo errHandler

        Dim pReturnTable As ITable = Nothing
        Dim pEnumDataset As IEnumDataset, pDataset As IDataset

        pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTTable)
        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            If UCase(pDataset.Name) = UCase(sName) Then
                Return pDataset
            End If
            pDataset = pEnumDataset.Next
        End While
        Return pReturnTable
errHandler:
        Return Nothing
    End Function
    ''' <summary>
    ''' Same name search as CheckTableInWorkspace, over relationship class datasets.
    ''' </summary>
    Public Shared Function CheckRelationshipInWorkspace(ByRef pWorkspace As IWorkspace, ByRef sName As String) As IRelationshipClass
        On Error GoTo errHandler

        Dim pReturnRelationshipClass As IRelationshipClass = Nothing
        Dim pEnumDataset As IEnumDataset, pDataset As IDataset

        pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTRelationshipClass)
        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            If UCase(pDataset.Name) = UCase(sName) Then
                Return pDataset
            End If
            pDataset = pEnumDataset.Next
        End While
        Return pReturnRelationshipClass
errHandler:
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches every feature dataset in the workspace, and each geometric network inside it, for
    ''' the first network whose name matches sName ignoring case. Returns Nothing when nothing
    ''' matches or when any call fails.
    ''' </summary>
    Public Shared Function CheckNetworkInWorkspace(ByRef pWorkspace As IWorkspace, ByRef sName As String) As IGeometricNetwork
        On Error GoTo errHandler

        Dim pReturnGeoNetwork As IGeometricNetwork = Nothing
        Dim pEnumDataset As IEnumDataset, pDataset As IDataset, pNetworkColl As INetworkCollection
        Dim i As Short

        pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTFeatureDataset)
        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            ' If a feature dataset cannot be treated as an INetworkCollection, the error ends the
            ' whole search and Nothing is returned.
            pNetworkColl = pDataset
            If pNetworkColl.GeometricNetworkCount > 0 Then
                For i = 0 To pNetworkColl.GeometricNetworkCount - 1
                    pDataset = pNetworkColl.GeometricNetwork(i)
                    If UCase(pDataset.Name) = UCase(sName) Then
                        Return pDataset
                    End If
                Next i
            End If
            pDataset = pEnumDataset.Next
        End While
        Return pReturnGeoNetwork
errHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Flags the junction at pPoint, or failing that the edge at pPoint, as the single trace
    ''' origin. It then runs the trace solver with the given method and element type and turns the
    ''' result into the extension's map selection. Returns 20003 when the extension is not loaded,
    ''' otherwise the error number, which is 0 on success.
    ''' </summary>
    Public Shared Function FindFlowElements(ByRef pApp As IApplication, ByRef pGeoNet As IGeometricNetwork, ByRef pPoint As IPoint, ByRef esriFlowMethod As Short, ByRef esriFlowElements As Short) As Integer
        On Error GoTo errHandler

        Dim pEnumNetEID1 As IEnumNetEID, pEnumNetEID2 As IEnumNetEID
        Dim pJuncIDs() As IJunctionFlag
        Dim pEdgeIDs() As IEdgeFlag
        Dim pNetFlag As INetFlag

        Dim pNetExt As INetworkAnalysisExt, pNetExtResults As INetworkAnalysisExtResults
        Dim pUID As ESRI.ArcGIS.esriSystem.UID
        Dim pTraceFlowSoler As ITraceFlowSolver
        Dim pNetwork As INetwork
        Dim pGeoNetTemp As IGeometricNetwork

        pUID = New UID
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

        ' The extension is looked up by ProgID; the UID accepts that string in place of a GUID.
        pNetExt = pApp.FindExtensionByCLSID(pUID)
        If pNetExt Is Nothing Then
            MsgBox("Could not find UtilityNetworkAnalysisExt!")
            Return 20003
        End If
        pNetExtResults = pNetExt

        ' The current network is saved so it can be restored on both the success path and the
        ' error path.
        pGeoNetTemp = pNetExt.CurrentNetwork
        pNetExt.CurrentNetwork = pGeoNet

        pNetwork = pGeoNet.Network
        pTraceFlowSoler = New TraceFlowSolver

        CType(pTraceFlowSoler, INetSolver).SourceNetwork = pNetwork

        ' Only slot 0 of each array is used; each trace has one origin.
        ReDim pEdgeIDs(1), pJuncIDs(1)

        Dim pNetElem As INetElements
        Dim lEID As Integer, lClassID As Integer, lUserID As Integer, lSubID As Integer

        pNetElem = pNetwork

        ' JunctionElement needs a junction at the exact point; a result of 0 means there is none
        ' there, so an edge is tried next. If neither is found, no origin is set before the trace.
        lEID = pGeoNet.JunctionElement(pPoint)
        If lEID > 0 Then
            pNetElem.QueryIDs(lEID, esriElementType.esriETJunction, lClassID, lUserID, lSubID)
            pNetFlag = New JunctionFlag
            pNetFlag.UserClassID = lClassID
            pNetFlag.UserID = lUserID
            pNetFlag.UserSubID = lSubID
            pNetFlag.Label = "Junction"
            pJuncIDs(0) = pNetFlag
            ' QueryIDs turns the element ID into class, feature and sub IDs, because flags
            ' identify elements that way rather than by element ID.
            pTraceFlowSoler.PutJunctionOrigins((1), pJuncIDs(0))
        Else
            lEID = pGeoNet.EdgeElement(pPoint)
            If lEID > 0 Then
                pNetElem.QueryIDs(lEID, esriElementType.esriETEdge, lClassID, lUserID, lSubID)
                pNetFlag = New EdgeFlag
                pNetFlag.UserClassID = lClassID
                pNetFlag.UserID = lUserID
                pNetFlag.UserSubID = lSubID
                pNetFlag.Label = "Edge"
                pEdgeIDs(0) = pNetFlag
                pTraceFlowSoler.PutEdgeOrigins((1), pEdgeIDs(0))
            End If
        End If

        'Find upstream/downstream junctions
        pTraceFlowSoler.FindFlowElements(esriFlowMethod, esriFlowElements, pEnumNetEID1, pEnumNetEID2)
        ' The junction and edge results are shown as the extension's selection in the map.
        pNetExtResults.CreateSelection(pEnumNetEID1, pEnumNetEID2)

        FindFlowElements = Err.Number
        pNetExt.CurrentNetwork = pGeoNetTemp
        Exit Function
errHandler:
        FindFlowElements = Err.Number

        pNetExt.CurrentNetwork = pGeoNetTemp

    End Function

    ''' <summary>
    ''' Works like FindFlowElements, but snaps pPoint to the nearest junction within dSnapDist, or
    ''' failing that the nearest edge, in the focus map. The traced junction and edge IDs also come
    ''' back through the optional ByRef arguments. Errors are caught with Try/Catch, and the current
    ''' network is restored in both paths.
    ''' </summary>
    Public Shared Function FindFlowElementsBySnapping(ByRef pApp As IApplication, ByRef pGeoNet As IGeometricNetwork, ByRef pPoint As IPoint, ByRef esriFlowMethod As Short, ByRef esriFlowElements As Short, ByRef dSnapDist As Double, Optional ByRef pJunctionEIDs As IEnumNetEID = Nothing, Optional ByRef pEdgeEIDs As IEnumNetEID = Nothing) As Integer
        Dim pJuncIDs() As IJunctionFlag
        Dim pEdgeIDs() As IEdgeFlag
        Dim pNetFlag As INetFlag

        Dim pNetworkAnalysisExt As INetworkAnalysisExt, pNetExtResults As INetworkAnalysisExtResults
        Dim pUID As ESRI.ArcGIS.esriSystem.UID
        Dim pTraceFlowSoler As ITraceFlowSolver
        Dim pNetwork As INetwork

        Dim pGeoNetTemp As IGeometricNetwork
        Dim pSnapLocation As IGeometry

        pUID = New UID
        Try
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

            pNetworkAnalysisExt = pApp.FindExtensionByCLSID(pUID)
            If pNetworkAnalysisExt Is Nothing Then
                MsgBox("Could not find UtilityNetworkAnalysisExt!")
                Return 20003
            End If
            pNetExtResults = pNetworkAnalysisExt

            pGeoNetTemp = pNetworkAnalysisExt.CurrentNetwork
            pNetworkAnalysisExt.CurrentNetwork = pGeoNet

            pNetwork = pGeoNet.Network
            pTraceFlowSoler = New TraceFlowSolver

            CType(pTraceFlowSoler, INetSolver).SourceNetwork = pNetwork

            ReDim pEdgeIDs(1), pJuncIDs(1)

            'First find junction
            Dim pNetelem As INetElements
            Dim pMap As IMap, apointToEid As IPointToEID

            pNetelem = pNetwork
            Dim lEID, lClassID As Integer, lUserID As Integer, lSubID As Integer

            ' PointToEID uses the focus map as the context for its snap search.
            pMap = CType(pApp.Document, IMxDocument).FocusMap
            apointToEid = New PointToEID
            With apointToEid
                .GeometricNetwork = pGeoNet
                .SourceMap = pMap
                .SnapTolerance = dSnapDist

                ' A non-positive element ID means no junction lies within the tolerance, so the
                ' nearest edge is searched instead.
                .GetNearestJunction(pPoint, lEID, pSnapLocation)
                If lEID > 0 Then
                    pNetelem.QueryIDs(lEID, esriElementType.esriETJunction, lClassID, lUserID, lSubID)
                    pNetFlag = New JunctionFlag
                    pNetFlag.UserClassID = lClassID
                    pNetFlag.UserID = lUserID
                    pNetFlag.UserSubID = lSubID
                    pNetFlag.Label = "Junction"
                    pJuncIDs(0) = pNetFlag
                    pTraceFlowSoler.PutJunctionOrigins((1), pJuncIDs(0))
                Else
                    Dim pDistAlongEdge As Double
                    .GetNearestEdge(pPoint, lEID, pSnapLocation, pDistAlongEdge)
                    If lEID > 0 Then
                        pNetelem.QueryIDs(lEID, esriElementType.esriETEdge, lClassID, lUserID, lSubID)
                        pNetFlag = New EdgeFlag
                        pNetFlag.UserClassID = lClassID
                        pNetFlag.UserID = lUserID
                        pNetFlag.UserSubID = lSubID
                        pNetFlag.Label = "Edge"
                        pEdgeIDs(0) = pNetFlag
                        pTraceFlowSoler.PutEdgeOrigins((1), pEdgeIDs(0))
                    End If
                End If
            End With

            'Find upstream/downstream junctions
            pTraceFlowSoler.FindFlowElements(esriFlowMethod, esriFlowElements, pJunctionEIDs, pEdgeEIDs)

            pNetExtResults.CreateSelection(pJunctionEIDs, pEdgeEIDs)

            FindFlowElementsBySnapping = Err.Number

            pNetworkAnalysisExt.CurrentNetwork = pGeoNetTemp
        Catch ex As Exception
            ' The Catch block populates Err, so the caught exception's error number is returned.
            FindFlowElementsBySnapping = Err.Number

            pNetworkAnalysisExt.CurrentNetwork = pGeoNetTemp
        End Try
    End Function

End Class
