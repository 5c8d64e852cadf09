' Shared helper routines for ArcMap workflows: they look up map layers and personal geodatabase
' tables, manage the editor session, create shapefiles and insert features, flash geometry on
' screen, summarize numeric arrays, validate dates and typed strings, and split pipe-delimited
' command strings into a keyed collection. They keep no state of their own; GetLayer and
' SetEditWorkspace read the application through the shared g_pApp reference. The editing helpers
' are meant to run in order: SetEditWorkspace opens a session on the target workspace, InsertFeat
' adds features inside that session, and StopEditing ends it. GetStatistics and SimpleSort share a
' 1-based array convention where element 0 is never read.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Math
Imports System.Windows.Forms.Control
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcMapUI.IDocument
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem.tagVARTYPE
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem.UID
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports atcUtility
Imports Microsoft.Office.Interop.Excel
Imports System.Data

Partial Public Class ApConfigWSHP
    Inherits ApConfig

#Region "Global Variables and Constants"

#End Region

    ''' <summary>
    ''' Finds the first feature in ToLayer whose ToLyrNextDSField value equals FromFeature's
    ''' FromLyrNextDSField value, using a linear scan over every feature with no query filter.
    ''' Returns Nothing when no feature matches. The cursor is non-recycling (False), so the
    ''' returned feature object stays valid after the cursor is released.
    ''' </summary>
    Public Shared Function GetNextDSFeatByAttrib(ByRef FromFeature As ESRI.ArcGIS.Geodatabase.IFeature, ByRef FromLyrNextDSField As Integer, ByRef ToLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByRef ToLyrNextDSField As Integer) As ESRI.ArcGIS.Geodatabase.IFeature
        Dim TargetValue As Object
        Dim pFeatCursor As IFeatureCursor
        Dim pFeature As IFeature

        TargetValue = FromFeature.Value(FromLyrNextDSField)
        pFeatCursor = ToLayer.Search(Nothing, False)
        pFeature = pFeatCursor.NextFeature
        Do While Not pFeature Is Nothing
            ' Comparison is late-bound because TargetValue is an Object and Option Strict is Off.
            ' The first match ends the scan, so any later duplicates are never seen.
            If pFeature.Value(ToLyrNextDSField) = TargetValue Then
                Exit Do
            End If
            pFeature = pFeatCursor.NextFeature
        Loop
        ' Release the cursor explicitly so the COM object does not hold the layer's data source
        ' open until garbage collection.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)

        GetNextDSFeatByAttrib = pFeature

    End Function

    ''' <summary>
    ''' Returns True only when Value fits the named type, and False for any unrecognised type name.
    ''' For "byte", "long" and "double", any numeric string passes, with no range or whole-number
    ''' check.
    ''' </summary>
    Public Shared Function ValidityCheck(ByRef Value As String, ByRef VariableType As String) As Boolean
        '   Checks values provided against their required variable type
        On Error GoTo ErrHandler

        ValidityCheck = False
        Select Case LCase(VariableType)
            Case "date"
                If Not IsDate(Value) Then
                    Exit Function
                Else
                    ValidityCheck = True
                    Exit Function
                End If
            Case "byte", "long", "double"
                If Not IsNumeric(Value) Then
                    Exit Function
                Else
                    ValidityCheck = True
                    Exit Function
                End If

            Case "integer"
                ' Accepts whole numbers in the Short range only. "12" passes; "12.5" fails because
                ' CShort rounds to 12, which differs from 12.5. "40000" makes CShort overflow, and
                ' the error handler returns False.
                If (IsNumeric(Value) AndAlso CShort(Value) = CDbl(Value)) Then

                    ' "5." is numeric and converts to 5 both ways, so this extra test is what
                    ' rejects a trailing decimal point.
                    If Not (Mid(Value, Len(Value), 1) = ".") Then
                        'IS an integer here
                        ValidityCheck = True
                    End If
                End If
                Exit Function
        End Select

ErrHandler:

        Exit Function
    End Function

    ''' <summary>
    ''' Checks a day, month and year triple against month lengths, including Gregorian leap-year
    ''' rules. A year divisible by 100 but not by 400 gives February 28 days; a year divisible by
    ''' 400 or otherwise by 4 gives 29. Years below 1 and months outside 1 to 12 fail.
    ''' </summary>
    Public Shared Function DateValidityCheck(ByRef intDay As Short, ByRef intMonth As Short, ByRef intYear As Short) As Boolean
        If intMonth > 12 Or intMonth < 1 Or intDay < 1 Or intYear < 1 Then
            DateValidityCheck = False
        ElseIf (intMonth Mod 2 > 0 And intMonth < 8) Or (intMonth Mod 2 = 0 And intMonth > 7) Then
            'Month has 31 days
            If intDay > 31 Then
                DateValidityCheck = False
            Else
                DateValidityCheck = True
            End If
        ElseIf intDay > 30 Then
            DateValidityCheck = False
        ElseIf intMonth = 2 And intYear Mod 4 > 0 Or (intMonth = 2 And intYear Mod 4 = 0 And intYear Mod 100 = 0 _
         And intYear Mod 400 > 0) Then
            'February and not a leap year
            If intDay > 28 Then
                DateValidityCheck = False
            Else
                DateValidityCheck = True
            End If
        ElseIf intMonth = 2 And intDay > 29 Then
            DateValidityCheck = False
        Else
            DateValidityCheck = True
        End If
    End Function

    ''' <summary>
    ''' Orders two dates by year, then month, then day. Returns 1 when A is later, -1 when A is
    ''' earlier and 0 when they are equal. Note the parameter order is month, day, year for each
    ''' date, unlike DateValidityCheck.
    ''' </summary>
    Public Shared Function CompareDates(ByRef intAMonth As Short, ByRef intADay As Short, ByRef intAYear As Short, ByRef intBMonth As Short, ByRef intBDay As Short, ByRef intBYear As Short) As Short
        If intAYear > intBYear Then
            CompareDates = 1
        ElseIf intAYear < intBYear Then
            CompareDates = -1
        ElseIf intAMonth > intBMonth Then
            CompareDates = 1
        ElseIf intAMonth < intBMonth Then
            CompareDates = -1
        ElseIf intADay > intBDay Then
            CompareDates = 1
        ElseIf intADay < intBDay Then
            CompareDates = -1
        Else
            CompareDates = 0
        End If
    End Function

    ''' <summary>
    ''' Opens folderName\databaseName.mdb as a personal geodatabase and reports whether tableName
    ''' exists. A missing file, a missing table or any other error jumps to theError and gives
    ''' False.
    ''' </summary>
    Public Shared Function CheckForTable(ByRef folderName As String, ByRef databaseName As String, ByRef tableName As String) As Boolean
        On Error GoTo theError
        Dim pFWF As New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory

        If Not CType(pFWF.OpenFromFile(folderName & "\" & databaseName & ".mdb", 0), IFeatureWorkspace).OpenTable(tableName) Is Nothing Then
            CheckForTable = True
            Exit Function
        End If
' OpenTable returning Nothing also falls through to this label, so it yields False as well.
theError:
        CheckForTable = False
    End Function

    ''' <summary>
    ''' Same path building as CheckForTable, but returns the opened table. Any failure gives
    ''' Nothing, so callers must test the result before using it.
    ''' </summary>
    Public Shared Function GetTableByFoldername(ByRef folderName As String, ByRef databaseName As String, ByRef tableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        On Error GoTo theError
        Dim pFWF As New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory
        Dim pTable As ITable

        pTable = CType(pFWF.OpenFromFile(folderName & "\" & databaseName & ".mdb", 0), IFeatureWorkspace).OpenTable(tableName)

        GetTableByFoldername = pTable

        Exit Function
theError:
        GetTableByFoldername = Nothing
    End Function

    ''' <summary>
    ''' Returns the first top-level layer in the focus map whose name matches exactly. Layers nested
    ''' inside group layers are not searched, and the result is Nothing when no name matches.
    ''' </summary>
    Public Shared Function GetLayer(ByRef LayerName As String) As ESRI.ArcGIS.Carto.ILayer
        'Scroll through layers checking layer names
        Dim lngActiveViewLayer As Integer
        Dim pMap As ESRI.ArcGIS.Carto.IMap

        pMap = CType(g_pApp.Document, IMxDocument).FocusMap

        With pMap
            For lngActiveViewLayer = 0 To .LayerCount - 1
                If .Layer(lngActiveViewLayer).Name = LayerName Then
                    GetLayer = .Layer(lngActiveViewLayer)
                    Exit For
                End If
            Next
        End With
    End Function

    ''' <summary>
    ''' Builds a progress dialog and hands it back through the ByRef pStepProgressor and
    ''' pTrackCancel arguments. The caller steps the progressor and polls the cancel tracker, so
    ''' both must be passed as variables.
    ''' </summary>
    Public Shared Sub SetupProgressBar(ByRef pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor, ByRef pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef blnCancelEnabled As Boolean, ByRef strTitle As String, ByRef intAnimation As Short, ByRef lngMin As Integer, ByRef lngMax As Integer, ByRef lngStep As Integer)
        Dim pProgressDialogFact As ESRI.ArcGIS.Framework.IProgressDialogFactory
        Dim pProgressDlg As ESRI.ArcGIS.Framework.IProgressDialog2

        pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
        pProgressDialogFact = New ESRI.ArcGIS.Framework.ProgressDialogFactory

        pProgressDlg = pProgressDialogFact.Create(pTrackCancel, 0)
        pProgressDlg.CancelEnabled = blnCancelEnabled
        pProgressDlg.Title = strTitle
        pProgressDlg.Animation = intAnimation

        ' The dialog itself is used as the step progressor. Clearing pProgressDlg afterwards drops
        ' only this local reference; the dialog stays alive through pStepProgressor.
        pStepProgressor = pProgressDlg
        With pStepProgressor
            .MinRange = lngMin
            .MaxRange = lngMax
            .StepValue = lngStep
        End With
        pProgressDlg = Nothing
    End Sub

    Public Shared Function SetEditWorkspace(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Short
        'Returns failure if anything other than a clean startup
        'Returns 0 - Failed
        '        1 - Success
        '        2 - User Cancel
        'pWorkspace as IWorkspace is a workspace where a feature class is being edited
        'Used to ensure that edit session has only one workspace open for editing
        On Error GoTo ProcFailed
        ' The editor extension is found by its ProgID through FindExtensionByCLSID on the shared
        ' g_pApp application.
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim vResponse As Object

        pUID.Value = "esriEditor.Editor"
        pEditor = g_pApp.FindExtensionByCLSID(pUID)
        'If editor session is closed, open it and return with true
        '************************************************************
        If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
            pEditor.StartEditing(pWorkspace)
            If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                SetEditWorkspace = 1
            Else
                SetEditWorkspace = 0
            End If
            'If editing has already been started and in the current workspace, leave with true
            '*********************************************************************************
        ElseIf pEditor.EditWorkspace Is pWorkspace Then
            SetEditWorkspace = 1
        ElseIf pEditor.HasEdits Then
            '   If haven't started the edit session in the current workspace but there
            '       are edits pending, then the user needs to save or cancel the edits
            'Check for edits in the current edit session.  If edits exist, save or cancel
            'Option to exit entirely (fail)
            '********************************************************************************
            vResponse = MsgBox("There are pending edits in another workspace.  Do you wish to save edits?" & vbCrLf & vbCrLf & "Yes - Save the edits" & vbCrLf & "No - Cancel all the edits" & vbCrLf & "Cancel - Exit and do nothing" & vbCrLf, MsgBoxStyle.YesNoCancel, "Save Edits?")
            If vResponse = MsgBoxResult.Yes Then
                pEditor.StopEditing(True)
                'Start editing
                pEditor.StartEditing(pWorkspace)
                If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    SetEditWorkspace = 1
                Else
                    SetEditWorkspace = 0
                End If
            ElseIf vResponse = MsgBoxResult.No Then
                pEditor.StopEditing(False)
                'Start editing
                pEditor.StartEditing(pWorkspace)
                If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    SetEditWorkspace = 1
                Else
                    SetEditWorkspace = 0
                End If
            Else
                'Exit with no change
                SetEditWorkspace = 2
            End If
        Else
            '   Exit here because no edits are pending on other workspace
            pEditor.StopEditing(False)
            'Start editing in current workspace
            pEditor.StartEditing(pWorkspace)
            If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                SetEditWorkspace = 1
            Else
                SetEditWorkspace = 0
            End If
        End If

        Exit Function
ProcFailed:
        SetEditWorkspace = 0
    End Function

    ''' <summary>
    ''' Uses the error raised by Collection.Item for a missing key as the not-found signal, so any
    ''' error on lookup gives False.
    ''' </summary>
    Public Shared Function KeyInCollection(ByRef theCollection As Collection, ByRef sKey As String) As Boolean
        Dim avalue As Object

        On Error GoTo NotThere
        avalue = theCollection.Item(sKey)
        KeyInCollection = True
        Exit Function
NotThere:
        KeyInCollection = False
    End Function

    ''' <summary>
    ''' Sorts elements 1 to numRows in place, ascending or descending, using a shrinking gap
    ''' (numRows\2, then halved). For each gap, compare-and-swap passes repeat until a pass makes no
    ''' swap. Element 0 is never touched. Multiplying by g = -1 reverses every comparison, so the
    ''' values must be numeric.
    ''' </summary>
    Public Shared Sub SimpleSort(ByRef SortArray() As Object, ByRef numRows As Integer, ByRef Ascending As Boolean)
        Dim i As Integer
        Dim j As Integer
        Dim TopRow As Integer
        Dim step_Renamed As Integer
        Dim g As Short

        If Ascending = True Then
            g = 1
        Else
            g = -1
        End If
        step_Renamed = numRows \ 2
        Do While step_Renamed > 0
            ' TopRow is the last index whose partner i + step still lies within numRows. For
            ' numRows = 5 and step = 2, i runs 1 to 3, comparing against items 3 to 5.
            TopRow = numRows - step_Renamed
            Do
                j = 0
                For i = 1 To TopRow
                    If SortArray(i) * g > SortArray(i + step_Renamed) * g Then
                        Swap(SortArray(i), SortArray(i + step_Renamed))
                        j = i
                    End If
                Next i
                ' j holds the index of the last swap in this pass. Items beyond it are already
                ' ordered for this gap, so the next pass can stop earlier, and a pass with no swap
                ' (j = 0) ends this gap.
                TopRow = j - step_Renamed
            Loop Until j = 0
            step_Renamed = step_Renamed \ 2
        Loop
    End Sub

    ''' <summary>
    ''' Summarizes elements 1 to numValues of dValues. Sum, min, max, mean, count and sample
    ''' standard deviation come from ArcObjects BaseStatistics. Mode and median are computed here
    ''' after SimpleSort, which reorders the caller's array. Any error returns 0, and zero values
    ''' leave the result at 0.
    ''' </summary>
    Public Shared Function GetStatistics(ByRef dValues() As Object, ByRef numValues As Integer, ByRef Operation As ApConfigWSHP.ApSummarizeOperation) As Double
        On Error GoTo ErrHandle
        Dim pStats As ESRI.ArcGIS.esriSystem.IGenerateStatistics
        Dim pStatisticsResults As ESRI.ArcGIS.esriSystem.IStatisticsResults
        Dim i As Integer
        Dim j As Integer
        Dim dblTemp As Double
        Dim dblCurMode As Double
        Dim intCount As Short
        Dim sngMax As Short
        Dim maxCount As Short
        Dim blnCountAtMode As Boolean

        pStats = New ESRI.ArcGIS.esriSystem.BaseStatistics
        pStatisticsResults = pStats

        If numValues = 0 Then GoTo leave
        If numValues = 1 Then
            If Not Operation = ApConfigWSHP.ApSummarizeOperation.ApCount Then
                GetStatistics = CDbl(dValues(1))
            Else
                GetStatistics = 1
            End If
        End If

        If Not (Operation = ApConfigWSHP.ApSummarizeOperation.ApMode) And Not (Operation = ApConfigWSHP.ApSummarizeOperation.ApMedian) Then
            pStats.Reset(True)
            pStats.SimpleStats = True
            ' Sample = True makes the standard deviation use the sample form rather than the
            ' population form.
            pStats.Sample = True
            For i = 1 To numValues
                pStats.AddValue(CDbl(dValues(i)))
            Next i
            pStats.FinalCompute()

            Select Case Operation
                Case ApConfigWSHP.ApSummarizeOperation.ApSum
                    dblTemp = pStatisticsResults.Sum
                Case ApConfigWSHP.ApSummarizeOperation.ApMin
                    dblTemp = pStatisticsResults.Minimum
                Case ApConfigWSHP.ApSummarizeOperation.ApMax
                    dblTemp = pStatisticsResults.Maximum
                Case ApConfigWSHP.ApSummarizeOperation.ApAverage
                    dblTemp = pStatisticsResults.Mean
                Case ApConfigWSHP.ApSummarizeOperation.ApCount
                    dblTemp = pStatisticsResults.Count
                Case ApConfigWSHP.ApSummarizeOperation.ApStandardDeviation
                    dblTemp = pStatisticsResults.StandardDeviation
            End Select
        ElseIf Operation = ApConfigWSHP.ApSummarizeOperation.ApMode Then
            SimpleSort(dValues, numValues, True)
            dblCurMode = 0
            intCount = 0
            sngMax = 0
            ' If no value repeats, the mode defaults to the last element after the ascending sort,
            ' which is the largest value.
            dblTemp = dValues(numValues)
            For i = 2 To numValues
                ' intCount counts repeats after the first occurrence of a run. Because the test is
                ' a strict greater-than, the earliest (smallest) value wins ties. For 1,2,2,3,3:
                ' the run of 2s reaches count 1 and becomes the mode; the run of 3s also reaches 1
                ' and does not replace it.
                If dValues(i - 1) = dValues(i) Then
                    If blnCountAtMode = False Then
                        intCount = 1
                    Else
                        intCount = intCount + 1
                    End If
                    If intCount > sngMax Then
                        sngMax = intCount
                        dblTemp = dValues(i)
                    End If
                    blnCountAtMode = True
                Else
                    blnCountAtMode = False
                End If
            Next i
        ElseIf Operation = ApConfigWSHP.ApSummarizeOperation.ApMedian Then
            SimpleSort(dValues, numValues, True)
            ' For an odd count the middle index is used, e.g. numValues = 5 gives index 3. For an
            ' even count the two middle items are averaged, e.g. numValues = 4 averages items 2
            ' and 3.
            If numValues Mod 2 > 0 Then
                i = (numValues - 1) / 2 + 1
                dblTemp = dValues(i)
            Else
                dblTemp = dValues(numValues / 2)
                ' dblCurMode is reused here only as a holder for the upper middle value.
                dblCurMode = dValues(numValues / 2 + 1)
                dblTemp = (dblTemp + dblCurMode) / 2
            End If
        End If
        GetStatistics = dblTemp
        GoTo leave
ErrHandle:
        Err.Description = Err.Description & ": " & "Error Producing Statistical Results"
        GetStatistics = 0
leave:
        pStats = Nothing
        pStatisticsResults = Nothing
    End Function

    ''' <summary>
    ''' Returns the trimmed lPosition-th field (1-based) of sString, split on a single-character
    ''' delimiter. Example: "a, b ,c" at position 2 gives "b". A position past the last field
    ''' returns Nothing. Because sDelimiter is ByRef, an empty argument is written back to the
    ''' caller as ",".
    ''' </summary>
    Public Shared Function GetItemInString(ByRef sString As String, ByRef lPosition As Integer, Optional ByRef sDelimiter As String = "") As String
        Dim lCount As Integer
        Dim sTemp As String
        Dim lBgn As Integer
        Dim lFound As Integer

        lBgn = 1
        lFound = 0
        If Len(sDelimiter) = 0 Then
            sDelimiter = ","
        End If
        For lCount = 1 To Len(sString)
            ' Mid takes one character, so a delimiter longer than one character never matches and
            ' the whole string is treated as a single field.
            If Mid(sString, lCount, 1) = sDelimiter Then
                lFound = lFound + 1
                If lFound = lPosition Then
                    sTemp = Trim(Mid(sString, lBgn, lCount - lBgn))
                    Exit For
                Else
                    lBgn = lCount + 1
                End If
            ElseIf lCount = Len(sString) Then
                If lFound + 1 = lPosition Then
                    sTemp = Trim(Mid(sString, lBgn, lCount - lBgn + 1))
                End If
            End If
        Next
        GetItemInString = sTemp
    End Function

    ''' <summary>
    ''' True for values equal to their Short conversion. CShort rounds 2.5 to 2, which fails the
    ''' equality. Non-numeric or out-of-range values raise an error and give False.
    ''' </summary>
    Public Shared Function IsInteger(ByRef theInteger As Object) As Boolean
        On Error GoTo NotInteger
        If CShort(theInteger) = theInteger Then
            IsInteger = True
        Else
            IsInteger = False
        End If
        Exit Function
NotInteger:
        IsInteger = False
        Exit Function
    End Function

    ''' <summary>
    ''' Flashes a polyline, polygon, point or multipoint by drawing it twice with a NotXOrPen raster
    ''' operation, pausing lDelay (300) between draws. The second XOR draw restores the original
    ''' pixels, so no redraw is needed. Other geometry types draw nothing, but StartDrawing and
    ''' FinishDrawing are still paired.
    ''' </summary>
    Public Shared Sub FlashGeometry(ByRef pGeo As IGeometry, ByRef pMap As ESRI.ArcGIS.Carto.IMap)
        'Highlight by flash then return to original symbol
        Dim pLineSym As ILineSymbol
        Dim pFillSym As ISimpleFillSymbol
        Dim pMarkSym As ISimpleMarkerSymbol
        Dim pAppColor As IRgbColor

        Dim pFullFeatureExtent As IEnvelope
        Dim pNewFeatureExtent As IEnvelope
        ' Set these for how long to leave label
        Dim lDelay As Short
        Dim pScreenDisplay As IScreenDisplay
        Dim pActiveView As IActiveView

        lDelay = 300
        pAppColor = New RgbColor
        pAppColor.Red = 50
        pAppColor.Blue = 175
        pAppColor.Green = 50

        ' The map is used through its IActiveView interface to reach the screen display.
        pActiveView = pMap
        pScreenDisplay = pActiveView.ScreenDisplay
        pScreenDisplay.StartDrawing(0, ESRI.ArcGIS.Display.esriScreenCache.esriNoScreenCache)
        Select Case pGeo.GeometryType

            Case esriGeometryType.esriGeometryPolyline
                pLineSym = New SimpleLineSymbol
                CType(pLineSym, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pLineSym.Width = 4
                pLineSym.Color = pAppColor
                pScreenDisplay.SetSymbol(pLineSym)
                pScreenDisplay.DrawPolyline(pGeo)
                Sleep(lDelay)
                pScreenDisplay.DrawPolyline(pGeo)

            Case esriGeometryType.esriGeometryPolygon
                pFillSym = New SimpleFillSymbol
                CType(pFillSym, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pFillSym.Color = pAppColor
                pScreenDisplay.SetSymbol(pFillSym)
                pScreenDisplay.DrawPolygon(pGeo)
                Sleep(lDelay)
                pScreenDisplay.DrawPolygon(pGeo)

            Case esriGeometryType.esriGeometryPoint
                pMarkSym = New SimpleMarkerSymbol
                CType(pMarkSym, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pMarkSym.Color = pAppColor
                pMarkSym.Size = 12
                pScreenDisplay.SetSymbol(pMarkSym)
                pScreenDisplay.DrawPoint(pGeo)
                Sleep(lDelay)
                pScreenDisplay.DrawPoint(pGeo)

            Case esriGeometryType.esriGeometryMultipoint
                pMarkSym = New SimpleMarkerSymbol
                CType(pMarkSym, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pMarkSym.Color = pAppColor
                pMarkSym.Size = 12
                pScreenDisplay.SetSymbol(pMarkSym)
                pScreenDisplay.DrawMultipoint(pGeo)
                Sleep(lDelay)
                pScreenDisplay.DrawMultipoint(pGeo)

        End Select
        pScreenDisplay.FinishDrawing()

    End Sub

    ''' <summary>
    ''' Takes the last entry in the application's template list as the document path. On Error
    ''' Resume Next means any failure gives an empty result rather than an error. With
    ''' bJustToDirectory, only the folder part is returned.
    ''' </summary>
    Public Shared Function GetDocPath(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, Optional ByRef bJustToDirectory As Boolean = False) As String
        'Get the current document path without a relative file path.  Trust that it is the last path in the list of templates
        'in the current document
        On Error Resume Next
        Dim pTemps As ITemplates
        Dim strTemp As String

        pTemps = pApp.Templates
        strTemp = pTemps.Item(pTemps.Count - 1)

        If bJustToDirectory Then
            'get to directory only
            GetDocPath = RemoveFileFromPath(strTemp)
        Else
            GetDocPath = strTemp
        End If
    End Function

    ''' <summary>
    ''' Cuts sPath at its last backslash and drops that backslash, e.g. "C:\data\map.mxd" gives
    ''' "C:\data". If the path ended with a single or double quote, that quote is added back so a
    ''' quoted path stays closed.
    ''' </summary>
    Public Shared Function RemoveFileFromPath(ByRef sPath As String) As String
        'Modify an input file name to remove the end directory
        'so that the file name is the start directory 
        Dim i As Short
        Dim sTemp As String
        Dim lQuote As Boolean
        Dim sQuote As String

        'Remove the trailing quote if one exists
        lQuote = (Microsoft.VisualBasic.Right(Trim(sPath), 1) = "'") Or (Microsoft.VisualBasic.Right(Trim(sPath), 1) = Chr(34))
        If lQuote Then sQuote = Microsoft.VisualBasic.Right(Trim(sPath), 1)
        ' When no backslash exists the loop finishes with i = 0. Both that case and a backslash at
        ' position 1 skip the assignment and return Nothing.
        For i = Len(sPath) To 1 Step -1
            If Mid(sPath, i, 1) = "\" Then Exit For
        Next i
        If i > 1 Then
            'Changed this to remove backslash
            sTemp = Mid(sPath, 1, i - 1)
            If lQuote Then sTemp = Trim(sTemp) & sQuote
            RemoveFileFromPath = sTemp
        End If
    End Function

    ''' <summary>
    ''' When no session is open, none of the branches run and the function returns the Short default
    ''' of 0, which matches "not editing" in the codes above.
    ''' </summary>
    Public Shared Function StopEditing(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As Short
        'Ends the edit session based on pApp
        'Options include:
        '   0 - not editing
        '   1 - successful
        '   -1 - Other failure
        '   2 - User Cancel
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim vResponse As Object

        On Error GoTo ProcFailed

        pUID.Value = "esriEditor.Editor"
        pEditor = pApp.FindExtensionByCLSID(pUID)
        'If in edit mode
        If pEditor.EditState <> ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
            'If edits exist, save or cancel
            'Option to exit entirely (fail)
            If pEditor.HasEdits Then
                vResponse = MsgBox("There are pending edits in another workspace.  Do you wish to save edits?" & vbCrLf & vbCrLf & "Yes - Save the edits" & vbCrLf & "No - Cancel all the edits" & vbCrLf & "Cancel - Exit and do nothing" & vbCrLf, MsgBoxStyle.YesNoCancel, "Save Edits?")
                If vResponse = MsgBoxResult.Yes Then
                    pEditor.StopEditing(True)
                    StopEditing = 1
                ElseIf vResponse = MsgBoxResult.No Then
                    pEditor.StopEditing(False)
                    StopEditing = 1
                Else
                    'Exit with no change
                    StopEditing = 2
                End If
            Else
                pEditor.StopEditing(False)
                StopEditing = 1
            End If
        End If

        Exit Function
ProcFailed:
        StopEditing = -1
    End Function
    ''' <summary>
    ''' Any existing dataset with the same name is compared by exact name. It is either deleted and
    ''' recreated, or returned unchanged when bOverwrite is False. sWorkspaceName must be a folder,
    ''' because it is opened with the shapefile workspace factory.
    ''' </summary>
    Public Shared Function CreateNewShapefile(ByRef sWorkspaceName As String, ByRef sShapefileName As String, ByRef pFields As ESRI.ArcGIS.Geodatabase.IFields, Optional ByRef bOverwrite As Boolean = True) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        'Creates a new feature class based on input fields
        'If a feature class with the same name and workspace exists, option to
        'overwrite or simply return a reference to the existing feature class

        Dim pNewFClass As IFeatureClass
        Dim pNewFeatWK As IFeatureWorkspace
        Dim pWkspcFact As IWorkspaceFactory
        Dim ipNewFeature As IFeature
        Dim lNewFeaturesOID As Integer
        Dim lCount As Integer
        Dim sGeoFieldName As String
        Dim pField As IField
        Dim pEnumData As IEnumDataset
        Dim pDataset As IDataset

        'Checks for shape field, if cannot find, exit
        If Not pFields Is Nothing Then
            ' If several geometry fields exist, the last one found becomes the shape field.
            For lCount = 1 To pFields.FieldCount
                pField = pFields.Field(lCount - 1)
                If pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry Then
                    sGeoFieldName = pField.Name
                End If
            Next
        Else
            Err.Description = "No fields found"
            ' There is no local error handler, so Raise passes errors 1319 and 1320 straight to
            ' the caller, and the lines after each Raise do not run.
            Err.Number = 1319
            Err.Raise(Err.Number, , Err.Description)
            CreateNewShapefile = Nothing
            Exit Function
        End If

        If sGeoFieldName = "" Then
            Err.Description = "No shape field found"
            Err.Number = 1320
            Err.Raise(Err.Number, , Err.Description)
        Else
            'Setup a workspace factory with input folder as a workspace
            pWkspcFact = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
            pNewFeatWK = pWkspcFact.OpenFromFile(sWorkspaceName, 0)
            'Check for existence of a feature class name 
            pEnumData = CType(pNewFeatWK, IWorkspace).Datasets(esriDatasetType.esriDTFeatureClass)
            pDataset = pEnumData.Next

            Do Until pDataset Is Nothing
                If pDataset.Name = sShapefileName Then
                    If bOverwrite = True Then
                        pDataset.Delete()
                    Else
                        ' The dataset is returned as a feature class through late binding, which
                        ' Option Strict Off allows.
                        CreateNewShapefile = pDataset
                        Exit Function
                    End If
                End If
                pDataset = pEnumData.Next
            Loop

            pNewFClass = pNewFeatWK.CreateFeatureClass(sShapefileName, pFields, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, sGeoFieldName, "")

            CreateNewShapefile = pNewFClass
        End If
    End Function
    ''' <summary>
    ''' Only the shape is set, so every other field keeps its default value from the feature buffer.
    ''' </summary>
    Public Shared Function InsertFeat(ByRef pFClass As IFeatureClass, ByRef pShape As IGeometry) As IFeature
        'Given Feature Class, input geometry, and attributes, adds a feature to the feature class
        'and returns a reference to it
        'Assumes edit session has begun with appropriate workspace and started feature type
        Dim pCursor As IFeatureCursor
        Dim vNewOID As Object
        Dim pFBuff As IFeatureBuffer

        ' True requests a buffered insert cursor. Flush must run before GetFeature, or the new row
        ' may not yet be readable by its object ID.
        pCursor = pFClass.Insert(True)
        pFBuff = pFClass.CreateFeatureBuffer
        pFBuff.Shape = pShape
        vNewOID = pCursor.InsertFeature(pFBuff)
        pCursor.Flush()
        InsertFeat = pFClass.GetFeature(CInt(vNewOID))
        pFBuff = Nothing
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
    End Function
    ''' <summary>
    ''' Splits "name=value" pairs separated by "|" into dCommands, keyed by name. Example:
    ''' "Cmd=Buffer|Dist=10" returns 2, sets CmdName to "Buffer" and stores "10" under "Dist".
    ''' Pieces that do not split into exactly two parts on "=" are skipped. If the first piece is
    ''' skipped, CmdName is left unchanged. Any error returns 0.
    ''' </summary>
    Public Shared Function ParseCommands(ByVal sCommands As String, ByRef CmdName As String, ByRef dCommands As dCollection) As Short
        'Processes commands and places commands in collection (dCommands)
        'Returns the number of commands in the dCommands collection
        'If Commands are preceded by xml tag, then proceed with other method (ParseCommandsWithXML)
        On Error GoTo ProcFailed

        Dim sParm() As String
        Dim sCmd() As String
        Dim n As Short
        Dim i As Short
        Dim vParm As String
        Dim vParmVal As String
        dCommands = New dCollection

        n = ApConfigBasic.StringParser(sCommands, "|", sParm)
        If n > 0 Then
            For i = 0 To n - 1
                If ApConfigBasic.StringParser(sParm(i), "=", sCmd) = 2 Then
                    vParm = sCmd(0)
                    vParmVal = sCmd(1)
                    If i = 0 Then
                        CmdName = vParmVal
                    End If
                    dCommands.Add(vParmVal, vParm)
                End If
            Next
        End If
        ParseCommands = dCommands.Count

        Exit Function
ProcFailed:
        ParseCommands = 0
    End Function
    Public Shared Function ParseCommandsWithXML(ByVal sCommands As String, ByRef CmdName As String, ByRef dCommands As dCollection) As Short
        'Processes commands preceded by XML tag and places commands in collection (dCommands)
        'Returns the number of commands in the dCommands collection
        'If Commands are NOT preceded by xml tag AND string contains commas, then proceed with the basic ParseCommands method
        On Error GoTo ProcFailed

        Dim sParm() As String
        Dim sCmd() As String
        Dim n As Short
        Dim i As Short
        Dim vParm As String
        Dim vParmVal As String
        Dim sXmlString As String
        Dim sParmString As String
        dCommands = New dCollection

        'Arc 10 adds properties in xml format to each layer file so each command is separated by | and the
        'xml parameter is separated by commas
        'command is first entry
        n = ApConfigBasic.StringParser(sCommands, "|", sParm)
        If n > 0 Then
            For i = 0 To n - 1
                sParmString = sParm(i)
                ' The XML test runs before the "=" split because an XML declaration carries
                ' attributes with "=", which would make the split yield more than two parts. Such
                ' a piece is stored under the key "xml" with its first four characters removed.
                If InStr(sParmString, "<?xml", vbBinaryCompare) > 0 Then
                    vParm = "xml"
                    vParmVal = Microsoft.VisualBasic.Right(sParmString, Len(sParmString) - 4)
                Else
                    If ApConfigBasic.StringParser(sParmString, "=", sCmd) = 2 Then
                        vParm = sCmd(0)
                        vParmVal = sCmd(1)
                        If i = 0 Then
                            CmdName = vParmVal
                        End If
                    Else
                        ' Malformed pieces are skipped without being added, so the returned count
                        ' covers only valid pairs and XML pieces.
                        Continue For
                    End If

                End If
                dCommands.Add(vParmVal, vParm)

            Next
        End If
        ParseCommandsWithXML = dCommands.Count

        Exit Function
ProcFailed:
        ParseCommandsWithXML = 0
    End Function
    ''' <summary>
    ''' An empty strMsgOrg still gets a leading "&lt;BR&gt;", so the first message always follows a
    ''' line break.
    ''' </summary>
    Public Shared Sub AppendMsg(ByRef strMsgOrg As String, ByVal NewMsg As String)
        'Simply append a message to the passed string.  A line break is inserted in between
        'Intended for html output
        strMsgOrg = (strMsgOrg & "<BR>" & NewMsg)
    End Sub

End Class
