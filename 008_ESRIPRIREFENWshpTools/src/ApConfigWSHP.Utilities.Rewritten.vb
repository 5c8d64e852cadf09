' Shared helper routines for an ArcMap extension: selection-aware cursors, buffering and flashing
' geometry, attribute lookups, input and date checks, personal geodatabase table access, layer
' lookup by name, progress dialogs, editor session control, string parsing, sorting and summary
' statistics. Several map routines reach the focused map or the editor extension through the
' shared application object g_pApp, while GetDocPath and StopEditing take the application as a
' parameter. GetStatistics builds on SimpleSort, which uses Swap, and these expect 1-based arrays
' whose element 0 is ignored. Results come back as function values or through ByRef parameters.
' Most failures are absorbed by On Error handlers that return False, Nothing, 0 or -1 instead of
' raising.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog.DatasetComponentUI
Imports ESRI.ArcGIS.Geoprocessor

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Gives the caller a cursor over the selected rows of pTable, or over every row when nothing
    ''' is selected, and reports through ByRef parameters how many rows that is and whether the
    ''' selection was used. If pTable is neither an IFeatureLayer nor an IStandaloneTable, it
    ''' returns at once and pCursor, numRows and UsingSelection keep what the caller passed, so
    ''' pCursor may still be Nothing.
    ''' </summary>
    Public Shared Sub GetCursorSelNoSel(ByRef pTable As ITable, ByRef pCursor As ICursor, Optional ByRef numRows As Integer = 0, Optional ByRef UsingSelection As Boolean = False)
        If Not (TypeOf pTable Is IFeatureLayer) And Not (TypeOf pTable Is IStandaloneTable) Then Exit Sub
        Dim pSelectionSet As ISelectionSet
        Dim pSelection As ITableSelection
        pSelection = CType(pTable, ITableSelection)

        pSelectionSet = pSelection.SelectionSet
        If pSelectionSet.Count = 0 Then
            'default it to all rows
            pCursor = pTable.Search(Nothing, False)
            numRows = pTable.RowCount(Nothing)
            UsingSelection = False
        Else
            ' ISelectionSet.Search hands its cursor back through the last argument; numRows then
            ' equals the selection count, e.g. 3 selected rows give numRows = 3 and UsingSelection
            ' = True.
            pSelectionSet.Search(Nothing, False, pCursor)
            numRows = pSelectionSet.Count
            UsingSelection = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a polygon graphic element whose geometry is the feature's shape buffered by
    ''' BufferDist, in the shape's own units. The element is returned but is not added to any
    ''' graphics container. When theFeature is Nothing, the function returns Nothing.
    ''' </summary>
    Public Shared Function BufferFeature(ByRef theFeature As IFeature, ByRef BufferDist As Double) As IElement
        Dim docBufferPoly As IElement

        Dim docActiveView As IActiveView
        Dim thegraphicscontainer As IGraphicsContainer
        Dim pMxDoc As IMxDocument
        Dim theGuid As System.Guid
        pMxDoc = CType(g_pApp.Document, IMxDocument)
        docActiveView = CType(pMxDoc.FocusMap, IActiveView)   'Set map
        thegraphicscontainer = CType(pMxDoc.FocusMap, IGraphicsContainer)

        ' The document lookups above run before this test, so g_pApp must hold a map document even
        ' when no feature is given.
        If theFeature Is Nothing Then Exit Function

        Dim theTopo As ITopologicalOperator
        theTopo = CType(theFeature.Shape, ITopologicalOperator)

        theGuid = New System.Guid("3A9767C7-F253-11D0-83A4-080009B996CC")
        ' The element is created from its CLSID and cast to PolygonElement, so that class must be
        ' what the CLSID produces.
        docBufferPoly = CType(Activator.CreateInstance(System.Type.GetTypeFromCLSID(theGuid)), PolygonElement)
        docBufferPoly.Geometry = theTopo.Buffer(BufferDist)

        BufferFeature = CType(docBufferPoly, IElement)
    End Function

    ''' <summary>
    ''' SimpleSort calls this on array elements; because both parameters are ByRef, the elements are
    ''' exchanged inside the array itself.
    ''' </summary>
    Public Shared Sub Swap(ByRef Var1 As Object, ByRef Var2 As Object)
        Dim TempVar As Object
        'use this to interchange 2 variables of the same type.
        TempVar = Var1
        Var1 = Var2
        Var2 = TempVar
    End Sub

    ''' <summary>
    ''' Scans every feature in ToLayer without a filter and returns the first whose ToLyrNextDSField
    ''' value equals the FromFeature value at FromLyrNextDSField; both arguments are field indexes.
    ''' When nothing matches, the loop ends as NextFeature runs out, and Nothing is returned.
    ''' </summary>
    Public Shared Function GetNextDSFeatByAttrib(ByRef FromFeature As IFeature, ByRef FromLyrNextDSField As Integer, ByRef ToLayer As IFeatureLayer, ByRef ToLyrNextDSField As Integer) As IFeature
        'this function will return the feature in ToLayer with matching 
        'ToLyrNextDSField value as the FromFeature's FromLyrNextDSField.
        'QI THE A ON THE newDS SHEET WILL EXPLAIN WHAT YOU MIGHT NEED THIS FOR.
        Dim lastValue As Object
        lastValue = FromFeature.Value(FromLyrNextDSField)
        Dim tempCursor As IFeatureCursor
        Dim tempFeature As IFeature

        tempCursor = ToLayer.Search(Nothing, False)
        tempFeature = tempCursor.NextFeature

        Do While TypeOf tempFeature Is IFeature
            ' With Option Strict Off, the two Object values are compared late-bound.
            If tempFeature.Value(ToLyrNextDSField) = lastValue Then Exit Do

            tempFeature = tempCursor.NextFeature
        Loop
        ' The cursor is released as soon as the scan ends rather than waiting for garbage
        ' collection.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(tempCursor)

        GetNextDSFeatByAttrib = tempFeature
    End Function

    ''' <summary>
    ''' Returns True only for the listed type names, matched case-insensitively through LCase; any
    ''' other name, such as "string", gives False. For "byte", "long" and "double" only IsNumeric is
    ''' required, so their ranges are not checked, e.g. "300" passes as "byte".
    ''' </summary>
    Public Shared Function ValidityCheck(ByRef Value As String, ByRef VariableType As String) As Boolean
        'this function will check if the input can be converted to the 
        'specified variable type.

        On Error GoTo ERROR_HANDLER        'if an error occurs, just return false
        Dim intx As Short
        ValidityCheck = False
        Select Case LCase(VariableType)
            Case "date"
                If IsDate(Value) Then ValidityCheck = True
            Case "byte", "long", "double"
                If IsNumeric(Value) Then ValidityCheck = True
            ' For "integer" the value must fit a 16-bit Short, have no fractional part and not end
            ' with a decimal point. "12" passes. "12.5" fails because CShort rounds it to 12,
            ' which differs from 12.5. "12." fails on the last-character test. "40000" overflows
            ' CShort and ends in the error handler.
            Case "integer"
                If IsNumeric(Value) Then
                    intx = CShort(Value)
                    If intx = CDbl(Value) Then
                        If Mid(Value, Len(Value), 1) <> "." Then
                            ValidityCheck = True
                        End If
                    End If
                End If
            Case Else
                ValidityCheck = False
        End Select

        Exit Function
ERROR_HANDLER:
        ValidityCheck = False
    End Function

    ''' <summary>
    ''' Checks a day against its month's length, using Gregorian leap-year rules for February;
    ''' months outside 1..12 and days or years below 1 fail. The year has no upper limit beyond the
    ''' Short range.
    ''' </summary>
    Public Shared Function DateValidityCheck(ByRef intDay As Short, ByRef intMonth As Short, ByRef intYear As Short) As Boolean
        'this function will check if the values are acceptable date values
        If (intMonth > 12) Or (intMonth < 1) Or (intDay < 1) Or (intYear < 1) Then
            DateValidityCheck = False
        ElseIf ((intMonth Mod 2 > 0) And (intMonth < 8)) Or ((intMonth Mod 2 = 0) And (intMonth > 7)) Then
            If intDay > 31 Then
                DateValidityCheck = False
            Else
                DateValidityCheck = True
            End If
        ElseIf intDay > 30 Then
            DateValidityCheck = False
        ElseIf (intMonth = 2) And ((intYear Mod 4 > 0) Or ((intYear Mod 4 = 0) And (intYear Mod 100) = 0) And (intYear Mod 400 > 0)) Then
            If intDay > 28 Then
                DateValidityCheck = False
            Else
                DateValidityCheck = True
            End If
        ElseIf (intMonth = 2) And (intDay > 29) Then
            DateValidityCheck = False
        Else
            DateValidityCheck = True
        End If
    End Function

    ''' <summary>
    ''' Compares year first, then month, then day, and returns -1, 0 or 1. The parts are compared as
    ''' plain numbers and are not validated, so month 13 simply sorts after month 12.
    ''' </summary>
    Public Shared Function CompareDates(ByRef intAMonth As Short, ByRef intADay As Short, ByRef intAYear As Short, ByRef intBMonth As Short, ByRef intBDay As Short, ByRef intBYear As Short) As Short
        'return -1 if a before b, return 0 if equal, return 1 if a after b
        If intAYear > intBYear Then
            CompareDates = 1
        ElseIf intAYear < intBYear Then
            Return -1
        Else 'the years are equal...must check the months
            If intAMonth > intBMonth Then
                Return 1
            ElseIf intAMonth < intBMonth Then
                Return -1
            Else 'the months are equal...must check the days
                If intADay > intBDay Then
                    Return 1
                ElseIf intADay < intBDay Then
                    Return -1
                Else 'the days are equal...the dates are equal
                    Return 0
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Opens the .mdb through a workspace factory created from its CLSID and then tries to open
    ''' tableName. Any failure in that chain, such as a missing file or table, jumps to Not_There
    ''' and returns False.
    ''' </summary>
    Public Shared Function CheckForTable(ByRef folderName As String, ByRef databaseName As String, ByRef tableName As String) As Boolean
        'this function will return true if the table probably exists (there may be a locks problem if it really does exist).
        'mdb=folderName\databaseName.mdb

        On Error GoTo Not_There        'if an error occurs, the name does not match an existing table name...so return false.

        Dim AccessWorkspaceFactoryClassType As Type
        Dim m_AccessWorkspaceFactory As IWorkspaceFactory
        Dim m_pWorkspace As IWorkspace
        Dim m_pFWorkspace As IFeatureWorkspace
        Dim tempTable As ITable

        AccessWorkspaceFactoryClassType = Type.GetTypeFromCLSID(New System.Guid("DD48C96A-D92A-11d1-AA81-00C04FA33A15"))

        m_AccessWorkspaceFactory = CType(Activator.CreateInstance(AccessWorkspaceFactoryClassType), IWorkspaceFactory)
        ' The path is joined by plain concatenation, so databaseName is given without its
        ' extension: "data" and "wshp" open data\wshp.mdb.
        m_pWorkspace = m_AccessWorkspaceFactory.OpenFromFile(folderName & "\" & databaseName & ".mdb", 0)

        m_pFWorkspace = CType(m_pWorkspace, IFeatureWorkspace)
        tempTable = m_pFWorkspace.OpenTable(tableName)

        If Not tempTable Is Nothing Then
            Return True
        End If

        Return False
Not_There:
        Return False
    End Function

    ''' <summary>
    ''' Follows the same open sequence as CheckForTable but returns the table itself, or Nothing
    ''' when the database or table cannot be opened.
    ''' </summary>
    Public Shared Function GetTableByFoldername(ByRef folderName As String, ByRef databaseName As String, ByRef tableName As String) As ITable
        'this function will return the table of the name specified 
        'within the geodatabase constructed by the input variable text.

        'mdb=folderName\databaseName.mdb

        On Error GoTo Not_There        'if an error occurs, return nothing
        Dim AccessWorkspaceFactoryClassType As Type
        Dim m_AccessWorkspaceFactory As IWorkspaceFactory
        Dim m_pWorkspace As IWorkspace
        Dim m_pFWorkspace As IFeatureWorkspace

        AccessWorkspaceFactoryClassType = Type.GetTypeFromCLSID(New System.Guid("DD48C96A-D92A-11d1-AA81-00C04FA33A15"))

        m_AccessWorkspaceFactory = CType(Activator.CreateInstance(AccessWorkspaceFactoryClassType), IWorkspaceFactory)
        m_pWorkspace = m_AccessWorkspaceFactory.OpenFromFile(folderName & "\" & databaseName & ".mdb", 0)

        m_pFWorkspace = CType(m_pWorkspace, IFeatureWorkspace)

        GetTableByFoldername = m_pFWorkspace.OpenTable(tableName)
        Exit Function
Not_There:
        GetTableByFoldername = Nothing
    End Function

    ''' <summary>
    ''' Returns the first layer in the focused map whose name equals LayerName, or Nothing when none
    ''' matches. IMap.Layer indexes only top-level layers, so layers nested in group layers are not
    ''' found.
    ''' </summary>
    Public Shared Function GetLayer(ByRef LayerName As String) As ILayer
        'this function will return the layer object by name

        Dim pMxDoc As IMxDocument
        Dim idxLyr As Integer

        Dim pMap As IMap

        pMxDoc = CType(g_pApp.Document, IMxDocument)
        pMap = pMxDoc.FocusMap

        For idxLyr = 0 To pMap.LayerCount - 1
            If pMap.Layer(idxLyr).Name = LayerName Then
                GetLayer = pMap.Layer(idxLyr)
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Creates a cancel tracker and a progress dialog, sets the cancel button, title and animation,
    ''' and returns both through ByRef parameters. pTrackCancel is used to check for cancellation.
    ''' pStepProgressor is the same dialog object seen as IStepProgressor and is used for stepping.
    ''' intAnimation is cast straight to esriProgressAnimationTypes, so it must hold one of that
    ''' enum's values.
    ''' </summary>
    Public Shared Sub SetupProgressBar(ByRef pStepProgressor As IStepProgressor, ByRef pTrackCancel As ITrackCancel, ByRef blnCancelEnabled As Boolean, ByRef strTitle As String, ByRef intAnimation As Short, ByRef lngMin As Integer, ByRef lngMax As Integer, ByRef lngStep As Integer)
        'this subroutine will setup a progress bar with specified characteristics

        ' Setup & Display The Progress Dialog
        pTrackCancel = New CancelTracker
        Dim pProgressDialogFactory As ProgressDialogFactory
        Dim pProgressDialog As IProgressDialog2
        pProgressDialogFactory = New ProgressDialogFactory
        ' The second argument is the parent window handle; 0 gives the dialog no owner window.
        pProgressDialog = CType(pProgressDialogFactory.Create(pTrackCancel, 0), IProgressDialog2)
        pProgressDialog.CancelEnabled = blnCancelEnabled
        pProgressDialog.Title = strTitle
        pProgressDialog.Animation = CType(intAnimation, esriProgressAnimationTypes)

        ' Setup Step Progressor
        pStepProgressor = CType(pProgressDialog, IStepProgressor)
        pStepProgressor.MinRange = lngMin
        pStepProgressor.MaxRange = lngMax
        ' Each step advances by lngStep within lngMin..lngMax, so 0, 100 and 1 give 100 steps.
        pStepProgressor.StepValue = lngStep
        ' Clearing these locals does not close the dialog, because the caller still holds it
        ' through pStepProgressor.
        pProgressDialogFactory = Nothing
        pProgressDialog = Nothing

    End Sub

    ''' <summary>
    ''' Puts the editor's session on pWorkspace. If another workspace is being edited, that session
    ''' is stopped first. When that session has pending edits, the user chooses to save them,
    ''' discard them or cancel.
    ''' </summary>
    Public Shared Function SetEditWorkspace(ByRef pWorkspace As IWorkspace) As Short
        'this function will set the workspace being edited

        'returns 0 if failure, 1 if success, 2 if user wants to cancel
        On Error GoTo ERROR_HANDLER

        Dim pEditor As IEditor
        Dim pUID As UID
        Dim intSaveEdits As Object
        Dim strMessage As String
        Dim theGuid As Guid

        theGuid = New Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
        pUID = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), UID)
        pUID.Value = "esriEditor.Editor"
        ' The editor extension is found through a UID created from its CLSID and set to
        ' "esriEditor.Editor". If it is not found, pEditor is Nothing, the next line fails and the
        ' handler returns 0.
        pEditor = CType(g_pApp.FindExtensionByCLSID(pUID), IEditor)

        If pEditor.EditState = esriEditState.esriStateNotEditing Then
            pEditor.StartEditing(pWorkspace)
            ' Success is judged by rereading EditState after StartEditing, not by the call
            ' returning.
            If pEditor.EditState = esriEditState.esriStateEditing Then
                SetEditWorkspace = 1
            Else
                SetEditWorkspace = 0
            End If
            Exit Function
        Else
            ' When the editor already targets pWorkspace, the running session and its pending
            ' edits are left as they are.
            If pEditor.EditWorkspace Is pWorkspace Then
                'the workspace is already being edited
                SetEditWorkspace = 1
                Exit Function
            Else
                'there is a pending edit in another workspace
                If pEditor.HasEdits Then    'there are edits to save...check with the user
                    strMessage = "There are pending edits in another workspace.  Do you wish to save edits?"
                    strMessage = strMessage & Chr(13) & Chr(10)
                    strMessage = strMessage & Chr(13) & Chr(10) & "Yes - Save the edits"
                    strMessage = strMessage & Chr(13) & Chr(10) & "No - Cancel all the edits"
                    strMessage = strMessage & Chr(13) & Chr(10) & "Cancel - Exit and do nothing"
                    strMessage = strMessage & Chr(13) & Chr(10)
                    ' Yes stops the old session with saving and No stops it discarding edits; both
                    ' then start editing pWorkspace. Cancel, or closing the box, returns 2 and
                    ' leaves the old session running.
                    intSaveEdits = MsgBox(strMessage, CType(MsgBoxStyle.YesNoCancel, MsgBoxStyle), "Save Edits?")
                    If intSaveEdits = MsgBoxResult.Yes Then  'save edits and turn off the editing session
                        pEditor.StopEditing(True)
                        pEditor.StartEditing(pWorkspace)
                        If pEditor.EditState = esriEditState.esriStateEditing Then
                            SetEditWorkspace = 1
                        Else
                            SetEditWorkspace = 0
                        End If
                        Exit Function
                    ElseIf intSaveEdits = MsgBoxResult.No Then
                        pEditor.StopEditing(False)
                        pEditor.StartEditing(pWorkspace)
                        If pEditor.EditState = esriEditState.esriStateEditing Then
                            SetEditWorkspace = 1
                        Else
                            SetEditWorkspace = 0
                        End If
                        Exit Function
                    Else    'the user wants to cancel out and save his edits
                        SetEditWorkspace = 2
                        Exit Function
                    End If
                Else    'there are no edits to save.  Just stop editing
                    pEditor.StopEditing(False)
                    pEditor.StartEditing(pWorkspace)
                    If pEditor.EditState = esriEditState.esriStateEditing Then
                        SetEditWorkspace = 1
                    Else
                        SetEditWorkspace = 0
                    End If
                    Exit Function
                End If
            End If
        End If

        Exit Function
ERROR_HANDLER:
        SetEditWorkspace = 0            ' An error occured
        Exit Function

    End Function

    ''' <summary>
    ''' Collection.Item raises an error for a missing key, which the handler turns into False; a key
    ''' whose stored item is Nothing still gives True.
    ''' </summary>
    Public Shared Function KeyInCollection(ByRef theCollection As Collection, ByRef sKey As String) As Boolean
        'this function will check to see if the value is a key in the given collection
        On Error GoTo L0
        Dim tempObject As Object
        tempObject = theCollection.Item(sKey)
        Return True
L0:
        Return False
    End Function

    ''' <summary>
    ''' Sorts elements 1 through numRows of SortArray in place; element 0 is never read or moved.
    ''' The gap starts at numRows \ 2 and halves each round. For each gap, passes compare elements
    ''' that far apart until a pass makes no swap. Descending order comes from multiplying both
    ''' sides by -1, so the elements must be numeric.
    ''' </summary>
    Public Shared Sub SimpleSort(ByRef SortArray() As Object, ByRef numRows As Integer, ByRef Ascending As Boolean)
        'this uses the 'shell sort' as a simple sorting routine. 
        'for ascending=true, the values will be placed in ascending order.  Otherwise they will be in descending order.

        Dim sign As Short
        If Ascending = True Then
            sign = 1
        Else
            sign = -1
        End If
        Dim maxVal As Integer
        Dim i As Integer
        Dim j As Integer
        Dim swapped As Integer

        i = numRows \ 2
        Do While i > 0
            maxVal = numRows - i
            Do
                swapped = 0
                For j = 1 To maxVal
                    If CObj(SortArray(j) * sign) > (SortArray(j + i)) * sign Then
                        ApConfigWSHP.Swap(SortArray(j), SortArray(j + i))
                        swapped = j
                    End If
                Next j
                ' The next pass stops short of the last swap, since nothing beyond it moved. With
                ' 3, 1, 2 and gap 1, the first pass swaps at j = 1 and j = 2, giving 1, 2, 3 and
                ' swapped = 2. maxVal becomes 1, the next pass swaps nothing, and the gap drops to
                ' 0.
                maxVal = swapped - i
            Loop Until swapped = 0

            i = i \ 2
        Loop
    End Sub

    ''' <summary>
    ''' Computes one summary value from elements 1 through numValues of dValues. Sum, minimum,
    ''' maximum, mean, count and standard deviation come from a statistics object created from its
    ''' CLSID. Mode and median instead sort dValues in place with SimpleSort, so the caller's array
    ''' order changes for those two. numValues = 0 returns 0 without computing anything. Any runtime
    ''' error also returns 0 and appends a note to Err.Description.
    ''' </summary>
    Public Shared Function GetStatistics(ByRef dValues() As Object, ByRef numValues As Integer, ByRef Operation As ApSummarizeOperation) As Double
        'this function will return the specified statistics from the input array

        On Error GoTo L0
        Dim tempResults As Double
        Dim pGenerateStatistics As IGenerateStatistics
        Dim pStatisticsResults As IStatisticsResults
        Dim theGuid As Guid

        theGuid = New Guid("B9C4358C-78B8-11D2-AE60-080009EC732A")
        pGenerateStatistics = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), BaseStatistics)

        pStatisticsResults = CType(pGenerateStatistics, IStatisticsResults)
        Dim increment As Integer
        Dim Enter As Boolean
        Dim maxStreak As Short
        Dim curStreak As Short
        Dim dValues1 As Double
        Dim dValues2 As Double
        Dim lValue As Integer

        If numValues = 0 Then GoTo L1
        If numValues = 1 Then
            If Operation <> ApConfigWSHP.ApSummarizeOperation.ApCount Then
                GetStatistics = CType(dValues.GetValue(1), Double)
            Else
                GetStatistics = 1
            End If

        End If
        If (Operation <> ApConfigWSHP.ApSummarizeOperation.ApMode) And (Operation <> ApConfigWSHP.ApSummarizeOperation.ApMedian) Then
            pGenerateStatistics.Reset(True)                     'clean it up and let it know that more values will be added
            pGenerateStatistics.SimpleStats = True            'it doesn't need to do the more complicated stats here
            ' With Sample set, the standard deviation divides by n - 1: values 2, 4, 6 give
            ' variance 8 / 2 = 4 and standard deviation 2.
            pGenerateStatistics.Sample = True             'I want the sample variance and standard deviation...

            For increment = 1 To numValues
                pGenerateStatistics.AddValue(dValues(increment))
            Next increment
            pGenerateStatistics.FinalCompute()            'so it can compute everything I asked for.
            Select Case Operation
                Case ApConfigWSHP.ApSummarizeOperation.ApSum
                    tempResults = pStatisticsResults.Sum
                Case ApConfigWSHP.ApSummarizeOperation.ApMin
                    tempResults = pStatisticsResults.Minimum
                Case ApConfigWSHP.ApSummarizeOperation.ApMax
                    tempResults = pStatisticsResults.Maximum
                Case ApConfigWSHP.ApSummarizeOperation.ApAverage
                    tempResults = pStatisticsResults.Mean
                Case ApConfigWSHP.ApSummarizeOperation.ApCount
                    tempResults = pStatisticsResults.Count
                Case ApConfigWSHP.ApSummarizeOperation.ApStandardDeviation
                    tempResults = pStatisticsResults.StandardDeviation


            End Select
        Else
            ' After an ascending sort, curStreak counts the repeats in the current run. A value
            ' replaces the result only when its run is strictly longer than the best so far, so
            ' ties go to the smallest value. If all values are distinct, the result stays the
            ' largest value, preset from the last element. E.g. 1, 2, 2, 3, 3, 3 sets the result
            ' to 2 at streak 1, then to 3 at streak 2.
            If Operation = ApConfigWSHP.ApSummarizeOperation.ApMode Then
                SimpleSort(dValues, numValues, True)
                'find the longest streak...
                maxStreak = 0
                curStreak = 0
                tempResults = CDbl(dValues.GetValue(numValues))
                For increment = 2 To numValues
                    If dValues(increment - 1) = dValues(increment) Then
                        If Enter = False Then
                            curStreak = 1
                        Else
                            curStreak = curStreak + 1
                        End If
                        If curStreak > maxStreak Then
                            maxStreak = curStreak
                            tempResults = CDbl(dValues.GetValue(increment))
                        End If
                        Enter = True
                    Else
                        Enter = False
                    End If
                Next increment
            ElseIf Operation = ApConfigWSHP.ApSummarizeOperation.ApMedian Then
                SimpleSort(dValues, numValues, True)

                'find the median
                If numValues Mod 2 > 0 Then 'the array size is odd
                    lValue = (numValues - 1) \ 2 + 1         'get the location of the middle value...
                    tempResults = CDbl(dValues.GetValue(lValue))
                Else 'the array size is even
                    dValues1 = CDbl(dValues.GetValue(numValues \ 2))
                    dValues2 = CDbl(dValues.GetValue(numValues \ 2 + 1))
                    tempResults = (dValues1 + dValues2) / 2
                End If
            End If
        End If

        GetStatistics = tempResults
        GoTo L1
L0:
        Err.Description = Err.Description & ": Error Producing Statistical Results"
        GetStatistics = 0
L1:
        pGenerateStatistics = Nothing
        pStatisticsResults = Nothing
    End Function
    ''' <summary>
    ''' Returns the lPosition-th item, counting from 1, of a string split on a one-character
    ''' delimiter, with spaces trimmed. "a, b ,c" gives "b" at position 2 and "c" at position 3. A
    ''' position past the last item returns Nothing, as does the empty item after a trailing
    ''' delimiter.
    ''' </summary>
    Public Shared Function GetItemInString(ByRef sString As String, ByRef lPosition As Integer, Optional ByRef sDelimiter As String = "") As String
        Dim iPosition As Integer
        Dim iCtr As Integer
        Dim iOccurrence As Integer

        iPosition = 1
        iOccurrence = 0
        ' Because sDelimiter is ByRef, a variable passed in as an empty string is also set to ","
        ' for the caller.
        If Len(sDelimiter) = 0 Then sDelimiter = ","

        For iCtr = 1 To Len(sString)
            If Mid(sString, iCtr, 1) = sDelimiter Then
                iOccurrence = iOccurrence + 1

                If iOccurrence = lPosition Then
                    GetItemInString = Trim(Mid(sString, iPosition, iCtr - iPosition))
                    Exit Function
                Else
                    iPosition = iCtr + 1
                End If
            ElseIf iCtr = Len(sString) Then
                If (iOccurrence + 1) = lPosition Then
                    GetItemInString = Trim(Mid(sString, iPosition, iCtr - iPosition + 1))
                End If
            End If
        Next

        Exit Function

    End Function

    ''' <summary>
    ''' True when the value converts to a Short, -32768 to 32767, and equals the converted value. 7
    ''' and "7" pass. 7.5 fails because CShort rounds it to 8. 40000 and non-numeric text fail
    ''' through the error handler.
    ''' </summary>
    Public Shared Function IsInteger(ByRef theInteger As Object) As Boolean
        'this function will return true if the input can be converted to an integer without truncating precision.

        On Error GoTo L0

        Dim temp As Short
        temp = CShort(theInteger)
        If temp = theInteger Then
            IsInteger = True
            Exit Function
        Else
            IsInteger = False
            Exit Function
        End If
L0:
        IsInteger = False
        Exit Function
    End Function
    ''' <summary>
    ''' Flashes a geometry on the map's screen display using the reversible NotXOrPen raster
    ''' operation, with a pause of lDelay between the paired draws. Polylines get a 4-wide line,
    ''' polygons a fill, and points and multipoints a size-12 marker, all in the same color. Other
    ''' geometry types draw nothing.
    ''' </summary>
    Public Shared Sub FlashGeometry(ByRef pGeo As IGeometry, ByRef pMap As IMap)

        Dim lDelay As Short

        lDelay = 300

        Dim pActiveView As IActiveView
        pActiveView = CType(pMap, IActiveView)
        Dim pRGBcolor As IRgbColor
        Dim theGuid As Guid
        theGuid = New Guid("7EE9C496-D123-11D0-8383-080009B996CC")
        pRGBcolor = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), RgbColor)
        pRGBcolor.Red = 50
        pRGBcolor.Blue = 175
        pRGBcolor.Green = 50

        Dim pScreenDisplay As IScreenDisplay
        Dim pSymbol As ISymbol
        pScreenDisplay = pActiveView.ScreenDisplay
        ' Every geometry type passes through both StartDrawing and FinishDrawing, including types
        ' that match no case.
        pScreenDisplay.StartDrawing(0, -1)
        'kScreenCache
        Select Case pGeo.GeometryType
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                Dim pLineSym As ILineSymbol
                theGuid = New Guid("7914E5F9-C892-11D0-8BB6-080009EE4E41")
                pLineSym = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), SimpleLineSymbol)
                pSymbol = CType(pLineSym, ISymbol)
                pSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen

                pLineSym.Width = 4
                pLineSym.Color = pRGBcolor
                pScreenDisplay.SetSymbol(CType(pLineSym, ISymbol))
                pScreenDisplay.DrawPolyline(pGeo)
                'draw it twice to leave original screen unchanged  
                Sleep(lDelay)
                pScreenDisplay.DrawPolyline(pGeo)

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                Dim pFillSym As ISimpleFillSymbol
                theGuid = New Guid("7914E603-C892-11D0-8BB6-080009EE4E41")
                pFillSym = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), SimpleFillSymbol)
                pSymbol = CType(pFillSym, ISymbol)
                pSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen

                pFillSym.Color = pRGBcolor
                pScreenDisplay.SetSymbol(CType(pFillSym, ISymbol))
                pScreenDisplay.DrawPolygon(pGeo)
                'draw it twice to leave original screen unchanged  
                Sleep(lDelay)
                pScreenDisplay.DrawPolygon(pGeo)

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                Dim pMarkerSym As ISimpleMarkerSymbol
                theGuid = New Guid("7914E5FE-C892-11D0-8BB6-080009EE4E41")
                pMarkerSym = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), SimpleMarkerSymbol)
                pSymbol = CType(pMarkerSym, ISymbol)
                pSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pMarkerSym.Color = pRGBcolor
                pMarkerSym.Size = 12
                pScreenDisplay.SetSymbol(CType(pMarkerSym, ISymbol))
                pScreenDisplay.DrawPoint(pGeo)
                'draw it twice to leave original screen unchanged  
                Sleep(lDelay)
                pScreenDisplay.DrawPoint(pGeo)

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                Dim pMarkerSym As ISimpleMarkerSymbol
                theGuid = New Guid("7914E5FE-C892-11D0-8BB6-080009EE4E41")
                pMarkerSym = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), SimpleMarkerSymbol)
                pSymbol = CType(pMarkerSym, ISymbol)
                pSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen
                pMarkerSym.Color = pRGBcolor
                pMarkerSym.Size = 12
                pScreenDisplay.SetSymbol(CType(pMarkerSym, ISymbol))
                pScreenDisplay.DrawMultipoint(pGeo)
                'draw it twice to leave original screen unchanged  
                Sleep(lDelay)
                pScreenDisplay.DrawMultipoint(pGeo)
        End Select

        pScreenDisplay.FinishDrawing()

    End Sub

    ''' <summary>
    ''' Returns the last entry in the application's Templates list, or only its directory when
    ''' bJustToDirectory is True. Under On Error Resume Next a failure is skipped, so an empty list
    ''' yields Nothing instead of an error.
    ''' </summary>
    Public Shared Function GetDocPath(ByRef pApp As IApplication, Optional ByRef bJustToDirectory As Boolean = False) As String
        'this function will return the path to the currently opened map document.
        'if bJustToDirectory, just the directory portion will be returned

        On Error Resume Next
        Dim pListOfTemplates As ITemplates
        Dim tempString As String
        Dim finalString As String

        pListOfTemplates = pApp.Templates
        tempString = pListOfTemplates.Item(pListOfTemplates.Count - 1)

        If bJustToDirectory Then
            finalString = ApConfigWSHP.RemoveFileFromPath(tempString)
        Else
            finalString = tempString
        End If

        Return finalString

    End Function

    ''' <summary>
    ''' Returns everything before the last backslash, so x\y\z.mdb gives x\y. If the trimmed path
    ''' ends in a single or double quote, that quote is added back, so 'x\y\z.mdb' gives 'x\y. A
    ''' path with no backslash, or whose only backslash is its first character, returns Nothing.
    ''' </summary>
    Public Shared Function RemoveFileFromPath(ByRef sPath As String) As String
        'this function will remove the fileneme from a string that contains a directory path
        'and a file: C:\Data\data.mdb   or "C:\Data\A Test.mdb"

        Dim bQuotesPresent As Boolean, sQuote As String, sTempString As String, lPointer As Short

        bQuotesPresent = Right(Trim(sPath), 1) = "'" Or Right(Trim(sPath), 1) = """"
        If bQuotesPresent Then sQuote = Right(Trim(sPath), 1)

        ' When no backslash is found, the loop leaves lPointer at 0, and the test below handles
        ' that like a leading backslash.
        For lPointer = Len(sPath) To 1 Step -1
            sTempString = Mid(sPath, lPointer, 1)
            If sTempString = "\" Then Exit For
        Next

        If lPointer > 1 Then
            RemoveFileFromPath = Mid(sPath, 1, lPointer - 1)
            If bQuotesPresent Then RemoveFileFromPath = Trim(RemoveFileFromPath) & sQuote
        End If

    End Function

    ''' <summary>
    ''' Ends the current edit session, asking the user to save, discard or cancel when there are
    ''' pending edits. Returns 1 once the session is stopped and 2 when the user cancels and it
    ''' keeps running. Returns -1 on an error and 0, the default, when no session was active.
    ''' </summary>
    Public Shared Function StopEditing(ByRef pApp As IApplication) As Short
        'this function will stop the current editing session
        'returns 0 if failure, 1 if success, 2 if user wants to cancel

        On Error GoTo ERROR_HANDLER

        Dim pEditor As IEditor
        Dim pUID As UID
        Dim intSaveEdits As Object
        Dim strMessage As String
        Dim theGuid As Guid

        theGuid = New Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
        pUID = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(theGuid)), UID)
        pUID.Value = "esriEditor.Editor"
        pEditor = CType(pApp.FindExtensionByCLSID(pUID), IEditor)

        ' Unlike SetEditWorkspace, no new session is started afterwards, and the editor is found
        ' through pApp rather than g_pApp.
        If pEditor.EditState <> esriEditState.esriStateNotEditing Then
            If pEditor.HasEdits Then    'there are edits to save...check with the user
                strMessage = "There are pending edits in another workspace.  Do you wish to save edits?"
                strMessage = strMessage & Chr(13) & Chr(10)
                strMessage = strMessage & Chr(13) & Chr(10) & "Yes - Save the edits"
                strMessage = strMessage & Chr(13) & Chr(10) & "No - Cancel all the edits"
                strMessage = strMessage & Chr(13) & Chr(10) & "Cancel - Exit and do nothing"
                strMessage = strMessage & Chr(13) & Chr(10)
                intSaveEdits = MsgBox(strMessage, CType(MsgBoxStyle.YesNoCancel, MsgBoxStyle), "Save Edits?")
                If intSaveEdits = MsgBoxResult.Yes Then  'save edits and turn off the editing session
                    pEditor.StopEditing(True)
                    StopEditing = 1
                    Exit Function
                ElseIf intSaveEdits = MsgBoxResult.No Then
                    pEditor.StopEditing(False)
                    StopEditing = 1
                    Exit Function
                Else    'the user wants to cancel out and save his edits
                    StopEditing = 2
                    Exit Function
                End If
            Else    'there are no edits to save.  Just stop editing
                pEditor.StopEditing(False)
                StopEditing = 1
                Exit Function
            End If
        End If

        Exit Function
ERROR_HANDLER:
        StopEditing = -1        ' An Error Occured
        Exit Function

    End Function

End Class
