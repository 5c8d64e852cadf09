' Reads, scales and copies time-series rows between geodatabase tables for one partial part of
' TSProcessor. DoTSIDValueTransfer packs its string arguments, a new progress manager and an
' opened workspace into one keyed parameter collection, then passes that collection to
' DoTSIdTransfer, DoTSValueTransfer or both. The two scaling functions take a drainage-area
' feature class, a source time-series table and a target table from an ApLayers collection. They
' walk the selected features, or all features, and write source rows multiplied by each feature's
' scale field into the target under that feature's HYDROID and a target type ID. When the target
' is in a remote database workspace, all writes share one edit session and operation that is saved
' at the end, and progress is reported through the ShowMsg event.
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Output

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Data.OleDb
Namespace ESRI.PRIREFEN.TimeSeriesMgr
    Partial Public Class TSProcessor
        ''' <summary>
        ''' Field on the drainage-area feature class whose value is written into the FEATUREID field
        ''' of every target row.
        ''' </summary>
        Private Const HYDROIDFIELDNAME As String = "HYDROID"

        ''' <summary>
        ''' Returns the return value of the last transfer that ran, or -1 after any runtime error or
        ''' when the workspace cannot be opened. TransferIDAndValue "0" runs the ID transfer only,
        ''' "1" the value transfer only, and "2" runs both, ID first. Any other value runs nothing
        ''' and returns 0.
        ''' </summary>
        Public Function DoTSIDValueTransfer(WorkspacePath As String, FromFCName As String, ToFCName As String, IntersectFCName As String,
                                            FromTSTableName As String, ToTSTableName As String, FromFCKeyField As String, ToFCKeyField As String,
                                            TSTypeID As String,
                                            Optional TransferIDAndValue As String = "2",
                                            Optional ADOCON As String = "",
                                            Optional TSAppend As String = "1",
                                            Optional ISIntensiveProperty As String = "1",
                                            Optional TSKeyField As String = "FEATUREID",
                                            Optional sDebug As String = "0") As Integer
            ' Any runtime error below jumps to the handler, which shows the error number and
            ' description and returns -1.
            On Error GoTo ErrHandler
            Dim nReturn As Integer
            Dim pParamList As New ApFramework.dCollection
            ' Each value is stored under the key from GetParamConst, so the transfer functions can
            ' find it by its parameter constant. The optional arguments are passed on unchanged as
            ' strings.
            pParamList.Add(WorkspacePath, GetParamConst(TSProcessor.ParameterConst.E_WorkspacePath))
            pParamList.Add(ToFCName, GetParamConst(TSProcessor.ParameterConst.E_TSToFeatureClass))
            pParamList.Add(FromFCName, GetParamConst(TSProcessor.ParameterConst.E_TSFromFeatureClass))
            pParamList.Add(IntersectFCName, GetParamConst(TSProcessor.ParameterConst.E_TSIntFeatureClass))
            pParamList.Add(FromTSTableName, GetParamConst(TSProcessor.ParameterConst.E_TSTableName))
            pParamList.Add(ToTSTableName, GetParamConst(TSProcessor.ParameterConst.E_TSTargetTableName))
            pParamList.Add(ToFCKeyField, GetParamConst(TSProcessor.ParameterConst.E_TOFIELD))
            pParamList.Add(FromFCKeyField, GetParamConst(TSProcessor.ParameterConst.E_FROMFIELD))
            pParamList.Add(TSTypeID, GetParamConst(TSProcessor.ParameterConst.E_TypeIDValue))
            pParamList.Add(ISIntensiveProperty, GetParamConst(TSProcessor.ParameterConst.E_IsIntensiveProperty))
            pParamList.Add(ADOCON, GetParamConst(TSProcessor.ParameterConst.E_STRCON))
            pParamList.Add(sDebug, GetParamConst(TSProcessor.ParameterConst.E_Debug))
            pParamList.Add(TSAppend, GetParamConst(TSProcessor.ParameterConst.E_TSAppend))

            ' The progress manager goes into the parameter list, so the transfer functions share
            ' it. Its utilities object is used here to open the workspace.
            Dim pProgMgr As New ApProgworkMgr

            Dim pApUtils As ApUtilsGen = pProgMgr.pUtils
            pParamList.Add(pProgMgr, GetParamConst(TSProcessor.ParameterConst.E_ApProgMgr))
            Dim nErrFlag As Short
            Dim pFromWS As IWorkspace
            pFromWS = pApUtils.OpenVectorWorkSpace(WorkspacePath, 0)
            ' A failed open sets nErrFlag before the jump, so the handler skips its generic
            ' message, because a specific one has already been shown.
            If pFromWS Is Nothing Then
                nErrFlag = 1
                MsgBox("Cannot connect to: " & WorkspacePath)
                GoTo ErrHandler
            End If
            ' The open workspace is passed along with the path, so the transfer functions get a
            ' ready connection.
            pParamList.Add(pFromWS, GetParamConst(TSProcessor.ParameterConst.E_Workspace))
            '=====
            Select Case TransferIDAndValue
                Case "0"
                    nReturn = DoTSIdTransfer(pParamList)
                Case "1"
                    nReturn = DoTSValueTransfer(pParamList)
                ' With "2" the ID transfer must run before the value transfer. Its return value is
                ' overwritten, so only the value transfer's result reaches the caller.
                Case "2"
                    nReturn = DoTSIdTransfer(pParamList)
                    nReturn = DoTSValueTransfer(pParamList)
            End Select
            ' This return keeps the normal path from falling into the error handler below.
            Return nReturn
ErrHandler:
            ' nErrFlag is still 0 only when a runtime error caused the jump.
            If nErrFlag = 0 Then
                MsgBox("From TSProcessor.DoTSIDValueTransfer: " & Err.Number & "," & Err.Description)
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Reads upRatio from the HydroConfig / TimeSeriesDisplay settings. Numeric text is
        ''' converted, for example "0.25" gives 0.25. Empty or non-numeric text, or any error while
        ''' reading, gives 0.1.
        ''' </summary>
        Private Function getUpRatio() As Double
            On Error GoTo ErrHandler
            Dim strValue As String = _
                pProgworkMgr.GetFunctionParam("HydroConfig", "TimeSeriesDisplay", "upRatio", "", "")
            If IsNumeric(strValue) Then
                getUpRatio = CDbl(strValue)
            Else
                getUpRatio = 0.1
            End If
            Exit Function
ErrHandler:
            getUpRatio = 0.1
        End Function

        ''' <summary>
        ''' Exports the current extent of pActiveView to a JPEG file at intDPI (85 by default). It
        ''' returns False on any exception and True otherwise. The exporter is released in Finally
        ''' whether or not the export succeeds.
        ''' </summary>
        Public Function Save2Jepg(ByVal sFileName As String, Optional ByVal intDPI As Short = 85) As Boolean
            Dim pJpegExporter As IExporter = Nothing
            Dim pEnv As IEnvelope
            Dim rect As tagRECT
            Dim DeviceContextHandle As Integer
            Dim bReturn As Boolean = True
            Try
                pJpegExporter = New JpegExporterClass

                pEnv = New EnvelopeClass
                rect = pActiveView.ExportFrame
                ' The envelope takes the export frame's pixel corners, so the image has the same
                ' size as the view's frame.
                pEnv.PutCoords(rect.left, rect.top, rect.right, rect.bottom)
                pJpegExporter.PixelBounds = pEnv
                pJpegExporter.ExportFileName = sFileName
                pJpegExporter.Resolution = intDPI
                ' StartExporting returns the device context that Output draws into, so it must run
                ' before Output. FinishExporting must run last to write the file.
                DeviceContextHandle = (pJpegExporter.StartExporting)
                pActiveView.Output(DeviceContextHandle, intDPI, rect, Nothing, Nothing)
                pJpegExporter.FinishExporting()
                bReturn = True
            Catch ex As Exception
                bReturn = False
            Finally
                If Not pJpegExporter Is Nothing Then
                    ' Releasing the COM exporter frees its resources at once instead of waiting
                    ' for garbage collection.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pJpegExporter)
                    pJpegExporter = Nothing
                End If
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Computes the ceiling of iStep / nTSInterval. For example, iStep 25 with interval 10
        ''' gives Int(2.5) = 2, and the remainder 5 adds one, giving 3. iStep 20 gives exactly 2,
        ''' and iStep 0 gives 0.
        ''' </summary>
        Public Function GetTSTBLIndex(ByVal iStep As Short, Optional ByVal nTSInterval As Short = -1) As Short
            'Returns array data index for series with nTSInterval with max step iStep.
            'TSTblSteps will be used if nTSInterval is not specified
            'when GetTSTBLIndex is called.
            Dim iTable As Short = 0
            ' The fallback to TSTblSteps applies for zero as well as negative intervals, so the
            ' division then depends on TSTblSteps being nonzero.
            If nTSInterval <= 0 Then
                nTSInterval = TSTblSteps
            End If
            iTable = Int(iStep / nTSInterval)
            ' A nonzero remainder counts as True, which rounds any partial interval up.
            If (iStep Mod nTSInterval) Then iTable = iTable + 1
            GetTSTBLIndex = iTable
        End Function
#Region "Scale Values"
        ''' <summary>
        ''' For each drainage feature this finds a source series. It first looks up the region ID
        ''' read from RegionIDField, and if that finds nothing it uses DefaultFeatureID. Each source
        ''' value is multiplied by the feature's ScaleField value and written to the target under
        ''' the feature's HYDROID with nTSTypeID_Target. OperationType decides what happens to
        ''' existing target rows. The function returns the number of features in the run, or 0 when
        ''' required fields are missing or the user cancels. sMsg is passed ByVal, so the messages
        ''' built here never reach the caller.
        ''' </summary>
        Public Function ScaleTSValues_Region(ByVal cApLayers As ApFramework.ApLayers,
                                                 ByVal ScaleField As String,
                                                 ByVal nTSTypeID_Source As Integer,
                                                 ByVal nTSTypeID_Target As Integer,
                                                 ByVal sMsg As String,
                                                 ByVal RegionIDField As String,
                                                 Optional ByVal OperationType As OpType = OpType.E_Overwrite,
                                                 Optional ByVal DefaultFeatureID As Integer = 0,
                                                 Optional ByVal oStreamWriter As System.IO.StreamWriter = Nothing) As Short
            'Developed to apply scale for each region within watershed, hydroid boundary.
            On Error Resume Next
            ' Under On Error Resume Next a failing call does not stop the run: execution continues
            ' at the next statement with whatever values the variables hold.
            Dim pFLayer As IFeatureLayer
            Dim pFC As IFeatureClass
            Dim pTSTable As ITable
            Dim pTSTarget As ITable
            Dim pApLayer As ApLayer
            Dim iScaleField, iFeatureIDField, iFeatureIDField_TSTable, iTimeField_TSTable, iTSTypeIDField_TSTable As Short
            Dim iTSValueField_TSTable As Short
            Dim iFeatureIDField_TSTarget, iTimeField_TSTarget, iTSTypeIDField_TSTarget, iTSValueField_TSTarget As Short
            Dim iFeatureID As Integer
            Dim pFCursor As IFeatureCursor
            Dim pCursor As ICursor
            Dim pTSRow, pTSTargetRow As IRow
            Dim pSSet As ISelectionSet
            Dim pFS As IFeatureSelection
            Dim pTargetFeat As IFeature
            Dim sVal As String
            Dim iProcessedCnt As Integer
            Dim dblScale As Double
            Dim bScaleOK As Boolean
            Dim pQF As IQueryFilter
            Dim pDS As IDataset
            Dim pWS As IWorkspace
            Dim pEditor As IWorkspaceEdit
            Dim iCnt As Integer
            Dim pMC As IMouseCursor
            Dim lStart As Long
            ' The start time is in .NET ticks. The 10000000 passed to GetDS at the end is the
            ' number of 100-nanosecond ticks in one second, matching the "s" suffix on the logged
            ' time.
            lStart = System.DateTime.Now.Ticks
            pApLayer = cApLayers.GetApLayerByTagName(LN_DRAINAGEAREA)
            pFLayer = pApLayer.pLayer
            pFC = pFLayer.FeatureClass
            iScaleField = pFC.Fields.FindField(ScaleField)
            iFeatureIDField = pFC.Fields.FindField(HYDROIDFIELDNAME)
            pApLayer = cApLayers.GetApLayerByTagName(LN_TIMESERIES)
            pTSTable = pApLayer.pTable
            pDS = pTSTable
            ' Dataset names are captured only for log lines.
            Dim pDSName_TSTable As String = pDS.Name
            iFeatureIDField_TSTable = pTSTable.Fields.FindField(FD_FEATUREID)
            iTimeField_TSTable = pTSTable.Fields.FindField(FD_TSTIME)
            iTSTypeIDField_TSTable = pTSTable.Fields.FindField(FD_TSVARID)
            iTSValueField_TSTable = pTSTable.Fields.FindField(FD_TSValue)
            pApLayer = cApLayers.GetApLayerByTagName(LN_TSTARGET)
            pTSTarget = pApLayer.pTable
            pDS = pTSTarget
            Dim pDSName_TSTarget As String = pDS.Name
            iFeatureIDField_TSTarget = pTSTarget.Fields.FindField(FD_FEATUREID)
            iTimeField_TSTarget = pTSTarget.Fields.FindField(FD_TSTIME)
            iTSTypeIDField_TSTarget = pTSTarget.Fields.FindField(FD_TSVARID)
            iTSValueField_TSTarget = pTSTarget.Fields.FindField(FD_TSValue)

            Dim iTSCnt As Integer
            Dim iTargetRecExisted As Integer
            Dim iFoundCnt As Integer
            ' The run goes ahead only when the scale field, HYDROID and the source FEATUREID field
            ' are all found. Otherwise nothing is written and the function returns 0.
            If iScaleField >= 0 And iFeatureIDField >= 0 And iFeatureIDField_TSTable >= 0 Then
                pMC = New MouseCursor
                pMC.SetCursor(2)
                pFS = pFLayer
                pSSet = pFS.SelectionSet
                iCnt = pSSet.Count
                ' A selection on the drainage layer limits the run to the selected features. With
                ' no selection, the user must confirm processing every feature.
                If iCnt > 0 Then
                    pSSet.Search(Nothing, False, pFCursor)
                Else
                    Dim lRec As Short
                    iCnt = pFC.FeatureCount(Nothing)
                    lRec = MsgBox("No features are selected in " & pFC.AliasName & vbCrLf & "Please confirm to apply the operation to all " & CStr(iCnt) & " features.", MsgBoxStyle.OkCancel, "Scale SCurve")
                    If lRec = MsgBoxResult.Ok Then
                        pFCursor = pFC.Search(Nothing, False)
                    Else
                        ' Cancelling returns before any edit session or deletion starts, so
                        ' nothing needs to be undone.
                        ScaleTSValues_Region = 0
                        Exit Function
                    End If
                End If
                If Not oStreamWriter Is Nothing Then
                    oStreamWriter.WriteLine("Processing " & CStr(iCnt) & " feature(s) from " & pFC.AliasName)
                End If
                'Perpare edit session
                pDS = pTSTarget
                pWS = pDS.Workspace
                ' The edit session is started without undo/redo, and only for remote database
                ' workspaces. Other workspace types are written outside an edit session.
                If pWS.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pEditor = pWS
                    pEditor.StartEditing(False)
                    pEditor.StartEditOperation()
                End If
                ' E_Clear deletes every target row of the target type, for all features, before
                ' the loop. The per-feature existence check then finds none, so every feature's
                ' rows are added fresh.
                If OperationType = OpType.E_Clear Then
                    pQF = New QueryFilter
                    pQF.WhereClause = FD_TSVARID & "=" & nTSTypeID_Target
                    Dim nRecs As Integer
                    nRecs = pTSTarget.RowCount(pQF)
                    If nRecs > 0 Then
                        pTSTarget.DeleteSearchedRows(pQF)
                        If Not oStreamWriter Is Nothing Then
                            oStreamWriter.WriteLine(CStr(nRecs) & " existing recs are removed from " & pDSName_TSTarget & ", " & pQF.WhereClause)
                        End If
                    End If
                End If
                ' pQF is reused for every feature. Its last where clause, from either the region
                ' lookup or the default lookup, is also the filter for the copy cursor below.
                pQF = New QueryFilter
                Dim pQF_TSTarget As IQueryFilter
                pQF_TSTarget = New QueryFilter
                pTargetFeat = pFCursor.NextFeature
                Dim iRegionIDField As Short
                Dim iRegionID As Integer
                ' An empty RegionIDField or "NULL" in any letter case turns off the region lookup,
                ' so every feature uses DefaultFeatureID.
                If RegionIDField = "" Or UCase(RegionIDField) = "NULL" Then
                    iRegionIDField = -1
                Else
                    iRegionIDField = pFCursor.Fields.FindField(RegionIDField)
                End If
                If Not oStreamWriter Is Nothing Then
                    oStreamWriter.WriteLine("RegionIDField=" & RegionIDField & ", iRegionIDField=" & iRegionIDField)
                    oStreamWriter.WriteLine("ScaleField=" & ScaleField & ", iScaleField=" & iScaleField)
                End If
                pMC = New MouseCursor
                Dim iTSCnt_Target As Integer
                ' The loop body runs once per feature in the cursor, selected or all.
                While Not pTargetFeat Is Nothing
                    iTSCnt_Target = 0
                    If Not pMC Is Nothing Then pMC.SetCursor(2)
                    ' Empty or non-numeric scale text leaves bScaleOK False and dblScale 0. Such a
                    ' feature is only logged and skipped when a source series exists.
                    sVal = "" & pTargetFeat.Value(iScaleField)
                    bScaleOK = IsNumeric(sVal)
                    dblScale = 0
                    If bScaleOK Then dblScale = CDbl(sVal)
                    ' HYDROID becomes the FEATUREID of every target row written for this feature.
                    iFeatureID = pTargetFeat.Value(iFeatureIDField)
                    ' Per-feature values are reset here so a previous feature's region, count or
                    ' message does not carry over.
                    iRegionID = 0
                    iTSCnt = 0
                    sMsg = ""
                    If iRegionIDField >= 0 Then
                        sVal = "" & pTargetFeat.Value(iRegionIDField)
                        ' A non-numeric region value leaves iRegionID at 0, so the lookup then
                        ' searches FEATUREID 0.
                        If IsNumeric(sVal) Then
                            iRegionID = CInt(sVal)
                        End If
                        ' For example, region 12 with source type 3 matches source rows whose
                        ' FEATUREID is 12 and whose type ID is 3.
                        pQF.WhereClause = FD_FEATUREID & "=" & iRegionID & " AND " & FD_TSVARID & "=" & nTSTypeID_Source
                        iTSCnt = pTSTable.RowCount(pQF)
                        If Not oStreamWriter Is Nothing Then
                            If iTSCnt > 0 Then
                                sMsg = "HYDROID=" & iFeatureID & ": " & CStr(iTSCnt) & " recs returned, [" & pQF.WhereClause & "] from " & pDSName_TSTable
                            End If
                        End If
                    End If
                    iTSCnt_Target = 0
                    ' The DefaultFeatureID lookup (0 by default) runs when the region lookup is
                    ' turned off or returned no rows.
                    If iTSCnt = 0 Then
                        pQF.WhereClause = FD_FEATUREID & "=" & DefaultFeatureID & " And " & FD_TSVARID & " = " & nTSTypeID_Source
                        iTSCnt = pTSTable.RowCount(pQF)
                        If Not oStreamWriter Is Nothing Then
                            If iTSCnt > 0 Then
                                sMsg = "HYDROID=" & iFeatureID & ": " & CStr(iTSCnt) & " recs returned, [" & pQF.WhereClause & "] from " & pDSName_TSTable
                            End If
                        End If
                    End If

                    ' There are three outcomes. A series found with a non-numeric scale is logged
                    ' and skipped. A series found with a numeric scale goes through the write
                    ' path. No series found only increments iTargetRecExisted.
                    If iTSCnt > 0 And Not bScaleOK Then
                        If Not oStreamWriter Is Nothing Then
                            oStreamWriter.WriteLine("HYDROID=" & iFeatureID & ": scale value is not numeric, feature skipped")
                        End If
                    ElseIf iTSCnt > 0 Then
                        'First determine if the iFeatureID has existing target TS.
                        pQF_TSTarget.WhereClause = FD_FEATUREID & "=" & iFeatureID & " AND " & FD_TSVARID & "=" & nTSTypeID_Target
                        ' Counts the target rows already stored for this HYDROID and target type.
                        ' OperationType decides what happens to them.
                        iTSCnt_Target = pTSTarget.RowCount(pQF_TSTarget)
                        Dim bAddRecs As Boolean
                        bAddRecs = True
                        If iTSCnt_Target > 0 Then
                            ' When OperationType equals 0, the feature's existing target rows are
                            ' deleted and rewritten. E_Skip keeps them and adds nothing. Any other
                            ' value adds rows next to them; after E_Clear none remain.
                            If OperationType = 0 Then
                                pTSTarget.DeleteSearchedRows(pQF_TSTarget)
                                bAddRecs = True
                                If Not oStreamWriter Is Nothing Then
                                    If sMsg = "" Then
                                        sMsg = CStr(iTSCnt_Target) & " recs overwritten, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                                    Else
                                        sMsg = sMsg & ", " & CStr(iTSCnt_Target) & " recs overwritten, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                                    End If
                                    oStreamWriter.WriteLine(sMsg)
                                End If
                            ElseIf OperationType = OpType.E_Skip Then
                                bAddRecs = False
                                If sMsg = "" Then
                                    sMsg = CStr(iTSCnt_Target) & " recs skipped, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                                Else
                                    sMsg = sMsg & ", " & CStr(iTSCnt_Target) & " recs skipped, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                                End If

                                If Not oStreamWriter Is Nothing Then
                                    oStreamWriter.WriteLine(sMsg)
                                End If
                            End If
                        Else
                            bAddRecs = True
                            If sMsg = "" Then
                                ' This message uses the source count, because the rows about to be
                                ' added are one per source row.
                                sMsg = CStr(iTSCnt) & " recs added, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                            Else
                                sMsg = sMsg & ", " & CStr(iTSCnt) & " recs added, [" & pQF_TSTarget.WhereClause & "] on " & pDSName_TSTarget
                            End If
                            If Not oStreamWriter Is Nothing Then
                                oStreamWriter.WriteLine(sMsg)
                            End If
                        End If
                        ' Counts features that had a source series and a numeric scale, whether
                        ' their rows were written or skipped.
                        iFoundCnt = iFoundCnt + 1
                        If bAddRecs Then
                            iTSCnt_Target = 0
                            ' Each source row becomes one target row: the time is copied, the type
                            ' is replaced by the target type, and the value is multiplied by the
                            ' scale. For example, 120 with scale 0.25 is stored as 30.
                            pCursor = pTSTable.Search(pQF, False)
                            pTSRow = pCursor.NextRow
                            While Not pTSRow Is Nothing
                                iTSCnt_Target = iTSCnt_Target + 1
                                pTSTargetRow = pTSTarget.CreateRow
                                pTSTargetRow.Value(iFeatureIDField_TSTarget) = iFeatureID
                                pTSTargetRow.Value(iTimeField_TSTarget) = pTSRow.Value(iTimeField_TSTable)
                                pTSTargetRow.Value(iTSTypeIDField_TSTarget) = nTSTypeID_Target
                                pTSTargetRow.Value(iTSValueField_TSTarget) = pTSRow.Value(iTSValueField_TSTable) * dblScale
                                pTSTargetRow.Store()
                                pTSRow = pCursor.NextRow
                            End While
                            ' The cursor is released and garbage collection is forced after every
                            ' feature, so COM cursors do not build up over a long run.
                            If Not pCursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                pCursor = Nothing
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End If
                        End If
                    Else
                        iTargetRecExisted = iTargetRecExisted + 1
                    End If
                    ' Counts every feature visited, including skipped ones. This is the "of" count
                    ' in the progress message.
                    iProcessedCnt = iProcessedCnt + 1
                    ' TSCnt is the number of rows written, the existing target count when the
                    ' feature was skipped, or 0 when no source series was found or the scale
                    ' value is not numeric.
                    sMsg = "Process " & CStr(iProcessedCnt) & " of " & CStr(iCnt) & ". Feature: HydroID=" & CStr(iFeatureID) & " TSCnt=" & CStr(iTSCnt_Target)
                    RaiseEvent ShowMsg(sMsg)
                    pTargetFeat = pFCursor.NextFeature
                End While
                If Not pFCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                ' StopEditOperation must come before StopEditing(True), which saves every write
                ' made in the loop as one operation.
                If Not pEditor Is Nothing Then
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(True)
                End If
                ' The elapsed time is added to the local message only. It reaches the outside
                ' solely through the stream writer.
                sMsg = sMsg & vbCrLf & "dt=" & CStr(ApConfigBasic.GetDS(lStart, -1, 10000000)) & "s."
                If Not oStreamWriter Is Nothing Then
                    oStreamWriter.WriteLine("dt=" & CStr(ApConfigBasic.GetDS(lStart, -1, 10000000)) & "s.")
                End If
            End If
            ' Restores the mouse cursor whenever this run changed it.
            If Not pMC Is Nothing Then
                pMC.SetCursor(0)
            End If
            ScaleTSValues_Region = iCnt
        End Function
        ''' <summary>
        ''' This is a simpler variant without a region lookup, an OperationType or a confirmation
        ''' prompt. With no selection it processes all features at once. It returns the feature
        ''' count, or -1 when an exception ends the run.
        ''' </summary>
        Public Function ScaleTSValues(ByVal cApLayers As ApFramework.ApLayers, ByVal ScaleField As String, ByVal nTSTypeID_Source As Integer, ByVal nTSTypeID_Target As Integer, ByVal sMsg As String, Optional ByVal bClearTarget As Boolean = False, Optional ByVal bFeatureRelated As Boolean = True, Optional ByVal ConstFeatureID As Integer = 0) As Short
            'This function is used to scale selected dranage polygon's hydrograph(nTSTypeID_Source) by scale field value and copy result hydrograph to target table with nTSTypeID_Target
            'Parameters: cApLayers=ApLayers collection, 
            'ScaleField= Dranage polygon's field for scaling source TS.
            'nTSTypeID_Source= Source hydrograph TSTypeID
            'nTSTypeID_Target = output value type id
            'sMsg = returned message.

            Dim pFLayer As IFeatureLayer
            Dim pFC As IFeatureClass
            Dim pTSTable As ITable
            Dim pTSTarget As ITable
            Dim iScaleField, iFeatureIDField_Target, iFeatureIDField_TSTable, iTimeField_TSTable, iTSTypeIDField_TSTable, iTSValueField_TSTable As Short
            Dim iFeatureIDField_TSTarget, iTimeField_TSTarget, iTSTypeIDField_TSTarget, iTSValueField_TSTarget As Short
            Dim iFeatureID As Integer
            Dim pFCursor As IFeatureCursor
            Dim pCursor As ICursor
            Dim pTSRow, pTSTargetRow As IRow
            Dim pSSet As ISelectionSet
            Dim pFS As IFeatureSelection
            Dim pTargetFeat As IFeature
            Dim sVal As String
            Dim dblScale As Double
            Dim pQF As IQueryFilter
            Dim pDS As IDataset
            Dim pWS As IWorkspace
            Dim pEditor As IWorkspaceEdit
            Dim iCnt As Integer
            Dim iProcessedCnt As Short
            Dim pMC As IMouseCursor
            Dim lStart As Double
            Dim iTSCnt As Integer
            Dim TSData As Object
            Try
                lStart = System.DateTime.Now.Ticks
                pFLayer = cApLayers.GetApLayerByTagName(LN_DRAINAGEAREA).pLayer
                pFC = pFLayer.FeatureClass
                iScaleField = pFC.Fields.FindField(ScaleField)
                iFeatureIDField_Target = pFC.Fields.FindField(HYDROIDFIELDNAME)
                pTSTable = cApLayers.GetApLayerByTagName(LN_TIMESERIES).pTable
                iFeatureIDField_TSTable = pTSTable.Fields.FindField(FD_FEATUREID)
                iTimeField_TSTable = pTSTable.Fields.FindField(FD_TSTIME)
                iTSTypeIDField_TSTable = pTSTable.Fields.FindField(FD_TSVARID)
                iTSValueField_TSTable = pTSTable.Fields.FindField(FD_TSValue)
                pTSTarget = cApLayers.GetApLayerByTagName(LN_TSTARGET).pTable
                iFeatureIDField_TSTarget = pTSTarget.Fields.FindField(FD_FEATUREID)
                iTimeField_TSTarget = pTSTarget.Fields.FindField(FD_TSTIME)
                iTSTypeIDField_TSTarget = pTSTarget.Fields.FindField(FD_TSVARID)
                iTSValueField_TSTarget = pTSTarget.Fields.FindField(FD_TSValue)

                Dim iTargetRecExisted As Integer
                ' As in the region variant, the scale field, HYDROID and source FEATUREID must all
                ' exist, or the function returns 0 and writes nothing.
                If iScaleField >= 0 And iFeatureIDField_Target >= 0 And iFeatureIDField_TSTable >= 0 Then
                    pMC = New MouseCursor
                    pMC.SetCursor(2)
                    pFS = pFLayer
                    pSSet = pFS.SelectionSet
                    iCnt = pSSet.Count
                    If iCnt > 0 Then
                        pSSet.Search(Nothing, False, pFCursor)
                    Else
                        pFCursor = pFC.Search(Nothing, False)
                        iCnt = pFC.FeatureCount(Nothing)
                    End If
                    pDS = pTSTarget
                    pWS = pDS.Workspace
                    ' Edits are wrapped in a session only for remote database workspaces, and only
                    ' that session is aborted or saved below.
                    If pWS.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                        pEditor = pWS
                        pEditor.StartEditing(False)
                        pEditor.StartEditOperation()
                    End If
                    ' bClearTarget deletes every row in the target table, whatever its type or
                    ' feature.
                    If bClearTarget Then
                        pTSTarget.DeleteSearchedRows(Nothing)
                    End If
                    ' In the constant-feature mode the source series is read only once and reused
                    ' for every feature. The flag stays True until a read finds rows, so an empty
                    ' series is queried again for each feature.
                    Dim bCollectTS As Boolean = True
                    pQF = New QueryFilter
                    pTargetFeat = pFCursor.NextFeature
                    While Not pTargetFeat Is Nothing
                        If Not pMC Is Nothing Then pMC.SetCursor(2)
                        Dim iCnt_TS As Integer
                        sVal = "" & pTargetFeat.Value(iScaleField)
                        ' Empty or non-numeric scale text makes CDbl throw, which ends the whole
                        ' run in the Catch block.
                        dblScale = CDbl(sVal)
                        iFeatureID = pTargetFeat.Value(iFeatureIDField_Target)
                        Dim iRegionExisted As Integer
                        If bFeatureRelated Then
                            iTSCnt = 0

                            ' In the feature-related mode each feature's own HYDROID selects its
                            ' source series of the source type.
                            pQF.WhereClause = FD_FEATUREID & "=" & iFeatureID & " AND " & FD_TSVARID & "=" & nTSTypeID_Source
                            iCnt_TS = pTSTable.RowCount(pQF)
                            If iCnt_TS > 0 Then
                                ' iTargetRecExisted counts features that had a source series, and
                                ' iRegionExisted counts those without one.
                                iTargetRecExisted = iTargetRecExisted + 1
                                pCursor = pTSTable.Search(pQF, False)
                                pTSRow = pCursor.NextRow
                                While Not pTSRow Is Nothing
                                    iTSCnt = iTSCnt + 1
                                    pTSTargetRow = pTSTarget.CreateRow
                                    pTSTargetRow.Value(iFeatureIDField_TSTarget) = iFeatureID
                                    pTSTargetRow.Value(iTimeField_TSTarget) = pTSRow.Value(iTimeField_TSTable)
                                    pTSTargetRow.Value(iTSTypeIDField_TSTarget) = nTSTypeID_Target
                                    ' The value is scaled by this feature's own factor. For
                                    ' example, 10 with scale 1.5 is stored as 15.
                                    pTSTargetRow.Value(iTSValueField_TSTarget) = pTSRow.Value(iTSValueField_TSTable) * dblScale
                                    pTSTargetRow.Store()
                                    pTSRow = pCursor.NextRow
                                End While
                                If Not pCursor Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                    pCursor = Nothing
                                End If
                            Else
                                iRegionExisted = iRegionExisted + 1
                            End If
                        Else 'If bFeatureRelated Then
                            If bCollectTS Then
                                'collect curve data
                                pQF.WhereClause = FD_FEATUREID & "=" & ConstFeatureID & " AND " & FD_TSVARID & "=" & nTSTypeID_Source
                                iCnt_TS = pTSTable.RowCount(pQF)
                                If iCnt_TS > 0 Then
                                    ' Row 0 of TSData holds the times and row 1 the values. For
                                    ' example, 48 source rows give a 2 by 48 array.
                                    ReDim TSData(1, iCnt_TS - 1)
                                    iTSCnt = 0
                                    pCursor = pTSTable.Search(pQF, False)
                                    pTSRow = pCursor.NextRow
                                    While Not pTSRow Is Nothing
                                        TSData(0, iTSCnt) = pTSRow.Value(iTimeField_TSTable)
                                        TSData(1, iTSCnt) = pTSRow.Value(iTSValueField_TSTable)
                                        iTSCnt = iTSCnt + 1
                                        pTSRow = pCursor.NextRow
                                    End While
                                    If Not pCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                        pCursor = Nothing
                                    End If
                                    bCollectTS = False
                                End If
                            End If
                            ' iTSCnt keeps the cached series length across features, so every
                            ' later feature writes the same number of rows from TSData.
                            If iTSCnt > 0 Then
                                Dim k As Integer
                                Dim sTime As String
                                Dim lVal As Double
                                For k = 0 To iTSCnt - 1
                                    pTSTargetRow = pTSTarget.CreateRow
                                    sTime = CStr(TSData(0, k))
                                    lVal = TSData(1, k)
                                    pTSTargetRow.Value(iFeatureIDField_TSTarget) = iFeatureID
                                    pTSTargetRow.Value(iTimeField_TSTarget) = sTime
                                    pTSTargetRow.Value(iTSTypeIDField_TSTarget) = nTSTypeID_Target
                                    ' Each feature reuses the cached values with its own scale.
                                    ' For example, a cached 5 with scale 2 is stored as 10.
                                    pTSTargetRow.Value(iTSValueField_TSTarget) = CDbl(lVal * dblScale)
                                    pTSTargetRow.Store()
                                Next
                            End If
                        End If 'If bFeatureRelated Then
                        iProcessedCnt = iProcessedCnt + 1
                        ' In the feature-related mode nTSCnt is the number of rows written for
                        ' this feature. In the constant mode it is the cached series length.
                        sMsg = "Process " & CStr(iProcessedCnt) & " of " & CStr(iCnt) & ". Feature: HydroID=" & CStr(iFeatureID) & " nTSCnt=" & CStr(iTSCnt)
                        RaiseEvent ShowMsg(sMsg)
                        pTargetFeat = pFCursor.NextFeature
                    End While
                End If
            Catch ex As Exception
                ' Any failure ends the feature loop. The message is logged with code -4303, open
                ' edits are discarded, and the function returns -1.
                ApConfigBasic.write2Log("ScaleTSValues,-4303 " & ex.Message, False)
                If Not pEditor Is Nothing Then
                    ' Checking IsBeingEdited keeps the abort from being called on an edit session
                    ' that is not open.
                    If pEditor.IsBeingEdited() Then
                        pEditor.AbortEditOperation()
                        pEditor.StopEditing(False)
                    End If
                    pEditor = Nothing
                End If
                iCnt = -1
            Finally
                ' After an exception the edit session has already been discarded, so only a
                ' completed run is saved here.
                If Not pEditor Is Nothing Then
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(True)
                End If

                ' Releases whichever COM cursors are still held, whether the run ended normally or
                ' by an exception.
                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                If Not pFCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                sMsg = sMsg & vbCrLf & "dt=" & CStr(System.DateTime.Now.Ticks - lStart) & "s."
                If Not pMC Is Nothing Then pMC.SetCursor(0)
            End Try
            ' Returns the feature count, 0 when required fields were missing, or -1 after an
            ' exception.
            ScaleTSValues = iCnt
        End Function

#End Region
    End Class
End Namespace
