' Holds the configuration and shared state for time-series processing over a map layer. Init reads
' a dParams collection whose keys come from GetParamConst and binds the framework manager and its
' utilities. It then resolves the feature layer, workspace, field names, symbol sizes, margins and
' help settings, and builds the lists of temporal variable IDs and names. The state Init fills is
' left in fields for later use, while initFrameworkOnly sets only the manager and utilities.
' SetClassBreaksRenderer stands apart: it fills a class-breaks renderer with equal-width classes
' colored from a ramp.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports System.Data
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices

Namespace ESRI.PRIREFEN.TimeSeriesMgr
<System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.TimeSeriesMgr.TSProcessor")> Partial Public Class TSProcessor
    ''' <summary>
    ''' WinHelp command codes and the ShowWindow code for a normal window, matching the Win32 values
    ''' of these names; HELP_PARTIALKEY takes a keyword string as its data.
    ''' </summary>
    Const HELP_PARTIALKEY As Integer = &H105
    Const HELP_HELPONHELP As Integer = &H4
    Const HELP_QUIT As Integer = &H2
    Const HELP_INDEX As Integer = &H3
    Const SW_SHOWNORMAL As Short = 1
    Private Declare Function ShellExecute _
            Lib "shell32.dll" Alias "ShellExecuteA" ( _
            ByVal hwnd As Integer, _
            ByVal lpOperation As String, _
            ByVal lpFile As String, _
            ByVal lpParameters As String, _
            ByVal lpDirectory As String, _
            ByVal nShowCmd As Integer _
            ) As Integer

    ''' <summary>
    ''' The same WinHelpA entry point is declared twice so dwData can be marshalled either as an
    ''' integer or as an ANSI string, the latter being what a HELP_PARTIALKEY keyword search needs.
    ''' </summary>
    Private Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As Integer) As Integer
    Private Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer

    Dim m_bCancelAction As Boolean
    Public pProgworkMgr As ApProgworkMgr
    Dim pApUtils As ApUtilsGen
    Dim m_pApLayer As ApLayer
    Dim lTSTypeField As Integer
    Dim lTSValueField As Integer
    Dim pWorkspace As IWorkspace
    Public pFeatureLayer As IFeatureLayer
    Dim bLoading As Boolean
    Dim m_pLinkField As TSLinkField
    Dim sCurrentTimeStep As String
    Public strMsg As String
    Public DispFieldName As String
    Public TSVarIDField As String
    Public TSVarIDVarDefField As String
    Public TSVarNameField As String
    Public TSVarDefTable As String
    Public TSTimeField As String
    Public TSValueField As String
    Public strCon As String
    Public TimeSeriesTableName As String
    Dim bShowMsgText As Boolean
    Public NumberFormat As String
    Public nTSMissingValue As Integer
    Dim pStatusBar As esriSystem.IStatusBar
    Dim pLeadingPoint As IPoint
    Dim pActiveView As IActiveView
    ''' <summary>
    ''' Both collections are rebuilt on each Init call, from the definition table or else from the
    ''' unique VARIDs of the time-series table; dTSTypeIDs holds each VarID and dTSTypeName2ID pairs
    ''' each VarID with its display name.
    ''' </summary>
    Public dTSTypeName2ID As dCollection
    Public dTSTypeIDs As dCollection
    Dim dTimeSteps As dCollection
    Dim intLineSize As Integer
    Dim intPointSize As Integer
    Dim oAdoCon As OleDb.OleDbConnection
    Dim sHelpFileName As String
    Dim sHelpTopic As String
    Dim m_pTextSymbol As ITextSymbol
    ''' <summary>
    ''' Label margins are read only in display mode and only when the parameter text is numeric;
    ''' otherwise they keep their previous value, zero on a new instance.
    ''' </summary>
    Dim sXMargin As Single
    Dim sYMargin As Single
    ''' <summary>
    ''' Reset to CIE Lab on every Init and replaced only by a numeric parameter from 0 to 2.
    ''' </summary>
    Dim iColorRampAlgorithm As esriColorRampAlgorithm
    ''' <summary>
    ''' Zero until set; the TSTblSteps getter turns any value of zero or less into 100.
    ''' </summary>
    Dim mTSTblSteps As Short
    Public ISFGDB As Boolean
    Public iDebug As Short

    Public Event ShowMsg As ShowMsgEventHandler

    ''' <summary>
    ''' Fixed table and field names; none of them is read from dParams.
    ''' </summary>
    Public ReadOnly Property LN_DRAINAGEAREA() As String
        Get
            LN_DRAINAGEAREA = "DrainageArea"
        End Get
    End Property

    Public ReadOnly Property LN_VARIABLEDEFINITION() As String
        Get
            LN_VARIABLEDEFINITION = "VariableDefinition"
        End Get
    End Property

    Public ReadOnly Property LN_TIMESERIES() As String
        Get
            LN_TIMESERIES = "TSTABLE"
        End Get
    End Property

    Public ReadOnly Property LN_TSTARGET() As String
        Get
            LN_TSTARGET = "TSTARGET"
        End Get
    End Property


    Public ReadOnly Property LN_TSSCurveExport() As String
        Get
            LN_TSSCurveExport = "SCurveExport"
        End Get
    End Property

    ''' <summary>
    ''' Resolves to the same table name as LN_TSTARGET.
    ''' </summary>
    Public ReadOnly Property LN_TSSCurveAcc() As String
        Get
            LN_TSSCurveAcc = "TSTARGET"
        End Get
    End Property

    ''' <summary>
    ''' Returns the value of FEATUREIDFIELDNAME rather than a literal.
    ''' </summary>
    Public ReadOnly Property FD_FEATUREID() As String
        Get
            FD_FEATUREID = FEATUREIDFIELDNAME
        End Get
    End Property

    Public ReadOnly Property FD_TSVARID() As String
        Get
            FD_TSVARID = "VARID"
        End Get
    End Property

    ''' <summary>
    ''' Names the VarID column of the definition table, which Init looks up there, while FD_TSVARID
    ''' ("VARID") names the column in the time-series table.
    ''' </summary>
    Public ReadOnly Property FD_TSVARID_DEFVARTABLE() As String
        Get
            FD_TSVARID_DEFVARTABLE = HYDROIDFIELDNAME
        End Get
    End Property

    Public ReadOnly Property FD_TSTIME() As String
        Get
            FD_TSTIME = "TSTIME"
        End Get
    End Property

    Public ReadOnly Property FD_TSValue() As String
        Get
            FD_TSValue = "TSVALUE"
        End Get
    End Property

    Public ReadOnly Property FD_TSVARNAME() As String
        Get
            FD_TSVARNAME = "VARNAME"
        End Get
    End Property

    Public Property ADOCON() As OleDb.OleDbConnection
        Get
            ADOCON = oAdoCon
        End Get
        Set(ByVal value As OleDb.OleDbConnection)
            oAdoCon = value
        End Set
    End Property

    Public Property ProgworkMgr() As ApProgworkMgr
        Get
            ProgworkMgr = pProgworkMgr
        End Get
        Set(ByVal value As ApProgworkMgr)
            pProgworkMgr = value
        End Set
    End Property

    Public Property LinkField() As TSLinkField
        Get
            LinkField = m_pLinkField
        End Get
        Set(ByVal value As TSLinkField)
            m_pLinkField = value
        End Set
    End Property

    Public Property CurrentTimeStep() As String
        Get
            CurrentTimeStep = sCurrentTimeStep
        End Get
        Set(ByVal value As String)
            sCurrentTimeStep = value
        End Set
    End Property

    Public Property Message() As String
        '--------------------------------------------------------------------------------
        ' reading the error message
        '--------------------------------------------------------------------------------
        Get
            Message = strMsg
        End Get
        Set(ByVal value As String)

            strMsg = value
        End Set
    End Property

    Public Property ShowMsgText() As Boolean
        Get
            ShowMsgText = bShowMsgText
        End Get
        Set(ByVal value As Boolean)

            bShowMsgText = value

            ' Setting the flag redraws at once: True calls DrawText and False calls EraseText with
            ' the current strMsg, then the active view is refreshed, so pActiveView must refer to
            ' a view before this setter runs.
            If bShowMsgText Then
                DrawText(strMsg)
            Else
                EraseText(strMsg)
            End If

            pActiveView.Refresh()
        End Set
    End Property

    Public Property CancelAction() As Boolean
        Get
            CancelAction = m_bCancelAction
        End Get
        Set(ByVal value As Boolean)
            m_bCancelAction = value
        End Set
    End Property

    Public Property TSTblSteps() As Short
        Get
            ' Any error while reading falls through to the default, and a stored value of zero or
            ' less, such as one set to 0 or -5, is replaced by 100 and written back, so the getter
            ' never returns less than 1.
            On Error GoTo L0
            If mTSTblSteps > 0 Then GoTo L1
            mTSTblSteps = 100
            GoTo L1
L0:
            mTSTblSteps = 100
L1:
            If mTSTblSteps <= 0 Then mTSTblSteps = 100
            TSTblSteps = mTSTblSteps
        End Get
        Set(ByVal value As Short)
            ' Stores the value unchecked; the getter applies the default when the value is read.
            mTSTblSteps = value
        End Set
    End Property


    '------------------------------------------------------------------------------------------
    Public Function GetParamConst(ByVal inParam As ParameterConst) As String
        ' Maps each ParameterConst value to the key string used to look it up in a dParams
        ' collection, as Init does with GetValueString and GetValue; an enum value not listed
        ' yields an empty key.
        Select Case inParam
            Case ParameterConst.E_TSPROCESSORNAME
                GetParamConst = "TSPROCESSOR"

            Case ParameterConst.E_TSVARIABLEDEFINITIONTABLE
                GetParamConst = "TSVARIABLEDEFINITIONTABLE"

            Case ParameterConst.E_TSVARIDFIELD
                GetParamConst = "TSVarIDField"

            Case ParameterConst.E_TSVARIDVARDEFFIELD
                GetParamConst = "TSVarIDVarDefField"

            Case ParameterConst.E_TSVARNAMEFIELD
                GetParamConst = "TSVarNameField"

            Case ParameterConst.E_TSVALUEFIELD
                GetParamConst = "TSValueField"

            Case ParameterConst.E_TSTIMEFIELD
                GetParamConst = "TSTimeField"

            Case ParameterConst.E_LINKFIELDS
                GetParamConst = "LinkFields"

            Case ParameterConst.E_LINKFIELD
                GetParamConst = "LinkField"

            Case ParameterConst.E_STRCON
                GetParamConst = "STRADOCON"

            Case ParameterConst.E_DISPFIELD
                GetParamConst = "DISPFIELD"

            Case ParameterConst.E_FROMFIELD
                GetParamConst = "FromField"

            Case ParameterConst.E_TOFIELD
                GetParamConst = "ToField"

            Case ParameterConst.E_TIMESERIESTABLE
                GetParamConst = "TimeSeriesTable"

            Case ParameterConst.E_XMARGIN
                GetParamConst = "XMargin"

            Case ParameterConst.E_YMARGIN
                GetParamConst = "YMargin"

            Case ParameterConst.E_NUMBERFORMAT
                GetParamConst = "NumberFormat"

            Case ParameterConst.E_FEATUREIDFIELD
                ' This case and E_TSINDEXHD return shared constants instead of literals, so their
                ' keys follow whatever FEATUREIDFIELDNAME and TSINDEXHD hold.
                GetParamConst = FEATUREIDFIELDNAME

            Case ParameterConst.E_TSDISPLAY
                GetParamConst = "TSDISPLAY"

            Case ParameterConst.E_COLORRAMPALGORITHM
                GetParamConst = "ColorRampAlgorithm"

            Case ParameterConst.E_LineSize
                GetParamConst = "LineSize"

            Case ParameterConst.E_PointSize
                GetParamConst = "PointSize"

            Case ParameterConst.E_ApProgMgr
                GetParamConst = "ApProgmgr"

            Case ParameterConst.E_Workspace
                GetParamConst = "WorkSpace"

            Case ParameterConst.E_WorkspacePath
                GetParamConst = "WorkspacePath"

            Case ParameterConst.E_TSToFeatureClass
                GetParamConst = "TSToFeatureClass"

            Case ParameterConst.E_TSFromFeatureClass
                GetParamConst = "TSFromFeatureClass"

            Case ParameterConst.E_TSIntFeatureClass
                GetParamConst = "TSIntFeatureClass"

            Case ParameterConst.E_Debug
                GetParamConst = "Debug"

            Case ParameterConst.E_TypeIDValue
                GetParamConst = "TypeIDValue"

            Case ParameterConst.E_TSTableName
                GetParamConst = "TSTableName"

            Case ParameterConst.E_TSTargetTableName
                GetParamConst = "TSTargetTableName"

            Case ParameterConst.E_IsIntensiveProperty
                GetParamConst = "TSIntensiveProperty"

            Case ParameterConst.E_TSFromField
                GetParamConst = "TSFromField"

            Case ParameterConst.E_TSToField
                GetParamConst = "TSToField"

            Case ParameterConst.E_TSAppend
                GetParamConst = "TSAppend"

            Case ParameterConst.E_TSINDEXHD
                GetParamConst = TSINDEXHD

            Case Else
                GetParamConst = ""

        End Select
    End Function
    '------------------------------------------------------------------------------------------

    Function initFrameworkOnly( _
                    ByVal pProgMgr As ApProgworkMgr) As Boolean
        ' Binds only the framework manager and its utilities, leaving layer, field and variable
        ' state untouched; if pProgMgr is Nothing, reading pUtils raises, the function returns
        ' False and pProgworkMgr is left as Nothing.
        On Error GoTo L0
        pProgworkMgr = pProgMgr
        pApUtils = pProgworkMgr.pUtils
        initFrameworkOnly = True
        Exit Function
L0:
        initFrameworkOnly = False
    End Function
    ''' <summary>
    ''' Returns 0 on success and 1 on any failure. bForDisplay selects display mode, which needs a
    ''' layer node, a definition table and margins; otherwise the time-series tables come from the
    ''' APLAYERTSTO and APLAYERTS keys. m_caption titles the message box shown when no variable is
    ''' found.
    ''' </summary>
    Public Function Init( _
                    ByVal pProgMgr As ApProgworkMgr, _
                    ByVal dParams As dCollection, _
                    ByVal bForDisplay As Boolean, _
                    ByVal m_caption As String) As Short
        Dim pDataset As IDataset
        Dim pTSWorkspace As IWorkspace
        Dim sVal As String
        Dim dVal As Double
        Dim pApLayerDefVariables As ApLayer
        Dim pDefTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pDefCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pDefRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim iVarIDDef As Short, iVarNameDef As Short
        Dim sVarID As String, sVarName As String
        Dim pApLayerTS As ApLayer
        Dim pTSTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pStatDef As ESRI.ArcGIS.Geodatabase.IDataStatistics
        Dim pCursorDef As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sVar As String
        Dim sMsg As String = ""
        Dim sMsgName As String = ""
        Dim bthrowWorkspace As Boolean 'determine to throw workSpace !nothing exception

        Try
            ' Every early exit and any caught exception leave this value of 1 in place; only the
            ' last step of the Try sets 0.
            Init = 1 ' initialize return value to failure
            '   start the initialization process
            pProgworkMgr = pProgMgr
            'set the utility functions interface
            pApUtils = pProgworkMgr.pUtils
            pStatusBar = pProgMgr.pApp.StatusBar
            ' Missing keys fall back to the empty string passed as the default to GetValueString.
            strCon = dParams.GetValueString(GetParamConst(ParameterConst.E_STRCON), "")
            If bForDisplay = True Then

                ' Under Option Strict Off the value from GetValue is converted to ApLayer at run
                ' time; a value of another type raises into the Catch and Init returns 1.
                m_pApLayer = dParams.GetValue(pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_LayerNode))
                ' Display mode cannot proceed without a layer node, so it fails with 1.
                If m_pApLayer Is Nothing Then
                    bthrowWorkspace = True
                    Init = 1
                    Exit Function
                End If
                DispFieldName = dParams.GetValueString(GetParamConst(ParameterConst.E_DISPFIELD), "")
                pFeatureLayer = m_pApLayer.pLayer
                ' A layer node whose pLayer is Nothing does not fail here; pWorkspace then keeps
                ' its previous value.
                If Not pFeatureLayer Is Nothing Then
                    ' The layer has to be drawn for display, so a hidden layer is switched on.
                    If pFeatureLayer.Visible = False Then
                        pFeatureLayer.Visible = True
                    End If
                    ' An invalid layer, one whose data source cannot be reached, fails Init with 1
                    ' before any workspace is read.
                    If pFeatureLayer.Valid = True Then

                        pDataset = pFeatureLayer.FeatureClass
                        pWorkspace = pDataset.Workspace
                    Else
                        bthrowWorkspace = True
                        Init = 1
                        Exit Function
                    End If
                End If
                sVal = dParams.GetValueString(GetParamConst(ParameterConst.E_XMARGIN), "")
                ' IsNumeric guards the CSng conversion, so a blank or non-numeric margin keeps the
                ' field's previous value.
                If IsNumeric(sVal) Then
                    sXMargin = CSng(sVal)
                End If
                sVal = dParams.GetValueString(GetParamConst(ParameterConst.E_YMARGIN), "")
                If IsNumeric(sVal) Then
                    sYMargin = CSng(sVal)
                End If

            End If

            'take this information for next revision
            m_pLinkField = dParams.GetValue(GetParamConst(ParameterConst.E_LINKFIELD))


            ' The link field's ToTable names the time-series table; without a link field the name
            ' defaults to TIMESERIES.
            If Not m_pLinkField Is Nothing Then
                TimeSeriesTableName = m_pLinkField.ToTable
            Else
                TimeSeriesTableName = "TIMESERIES"
            End If
            If bForDisplay Then
                ' The definition table is looked up only in display mode; in the other mode
                ' pDefTable stays Nothing and the variable list is built from the time-series
                ' table instead.
                pApLayerDefVariables = dParams.GetValue(GetParamConst(ParameterConst.E_TSVARIABLEDEFINITIONTABLE))

                If Not pApLayerDefVariables Is Nothing Then
                    pDefTable = pApLayerDefVariables.pTable
                End If
            End If
            ' The table name is always the fixed LN_VARIABLEDEFINITION value and is not taken from
            ' dParams.
            TSVarDefTable = LN_VARIABLEDEFINITION
            TSVarIDVarDefField = dParams.GetValueString(GetParamConst(ParameterConst.E_TSVARIDVARDEFFIELD), "")
            TSVarNameField = dParams.GetValueString(GetParamConst(ParameterConst.E_TSVARNAMEFIELD), "")

            TSTimeField = dParams.GetValueString(GetParamConst(ParameterConst.E_TSTIMEFIELD), "")
            TSValueField = dParams.GetValueString(GetParamConst(ParameterConst.E_TSVALUEFIELD), "")
            sVal = dParams.GetValueString(GetParamConst(ParameterConst.E_COLORRAMPALGORITHM), "")
            ' CIE Lab is the default; only a numeric value from 0 to 2 replaces it, and CInt
            ' rounds half to even, so "1.4" gives 1 and "1.5" gives 2, while "3" or "-1" keep the
            ' default.
            iColorRampAlgorithm = esriColorRampAlgorithm.esriCIELabAlgorithm
            If IsNumeric(sVal) Then
                dVal = CDbl(sVal)
                If dVal >= 0 And dVal <= 2 Then
                    iColorRampAlgorithm = CInt(dVal)
                End If
            End If
            sVal = dParams.GetValueString(GetParamConst(ParameterConst.E_PointSize), "")
            ' Sizes keep their previous value unless the text is numeric; CInt rounds fractional
            ' input, so "2.5" becomes 2.
            If IsNumeric(sVal) = True Then intPointSize = CInt(sVal)
            sVal = dParams.GetValueString(GetParamConst(ParameterConst.E_LineSize), "")
            If IsNumeric(sVal) = True Then intLineSize = CInt(sVal)
            sHelpTopic = dParams.GetValueString(pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), "")
            sHelpFileName = dParams.GetValueString(pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName), "")
            NumberFormat = dParams.GetValueString(GetParamConst(ParameterConst.E_NUMBERFORMAT), "")
            InitEvents()
            '   if we got this far then everything is okay
            bthrowWorkspace = True
            ' Both layer keys are read in this order, so when APLAYERTS has a table its workspace
            ' replaces the one taken from APLAYERTSTO.
            If Not bForDisplay Then
                'output table as a layer
                pApLayerDefVariables = dParams.GetValue("APLAYERTSTO")
                If Not pApLayerDefVariables Is Nothing Then
                    pDataset = pApLayerDefVariables.pTable
                    If Not pDataset Is Nothing Then
                        pTSWorkspace = pDataset.Workspace
                    End If
                End If
                'import table as a layer
                pApLayerDefVariables = dParams.GetValue("APLAYERTS")
                If Not pApLayerDefVariables Is Nothing Then
                    pDataset = pApLayerDefVariables.pTable
                    If Not pDataset Is Nothing Then
                        pTSWorkspace = pDataset.Workspace
                    End If
                End If
            End If
            ' New collections on every call discard any variables left from an earlier Init.
            dTSTypeName2ID = New dCollection
            dTSTypeIDs = New dCollection
            dTSTypeName2ID = New dCollection

            If Not pDefTable Is Nothing Then
                ' Column indexes are resolved once, before the cursor loop reads each row.
                iVarIDDef = pDefTable.Fields.FindField(Me.FD_TSVARID_DEFVARTABLE)
                iVarNameDef = pDefTable.Fields.FindField(Me.FD_TSVARNAME)
                ' A non-recycling cursor with no filter walks every row of the definition table.
                pDefCursor = pDefTable.Search(Nothing, False)
                pDefRow = pDefCursor.NextRow
                While Not pDefRow Is Nothing
                    ' Concatenating with "" forces each field value to a string before the
                    ' comparisons below.
                    sVarID = "" & pDefRow.Value(iVarIDDef)
                    sVarName = "" & pDefRow.Value(iVarNameDef)
                    ' Counts taken before each Add let the loop spot a duplicate, which it takes
                    ' to be the case when Add leaves a count unchanged; for rows (A, Flow) and (A,
                    ' Flow) the second Add keeps both counts at 1, so A is reported in both
                    ' messages.
                    Dim iCountVar As Integer = dTSTypeIDs.Count
                    Dim iCountName As Integer = dTSTypeName2ID.Count
                    ' A blank name falls back to the VarID, so a row with VarID 7 and no name is
                    ' listed as 7.
                    If sVarName = "" Then sVarName = sVarID
                    ' Rows with a blank VarID are skipped entirely and never counted as
                    ' duplicates.
                    If sVarID <> "" Then
                        'Add to varid list
                        dTSTypeIDs.Add(sVarID, sVarID)
                        If iCountVar = dTSTypeIDs.Count Then
                            If sMsg = "" Then
                                sMsg = "Duplicate VarID(s) found: " & sVarID
                            Else
                                sMsg &= ", " & sVarID
                            End If
                        Else
                            iCountVar = dTSTypeIDs.Count
                        End If
                        dTSTypeName2ID.Add(sVarID, sVarName)
                        If iCountName = dTSTypeName2ID.Count Then
                            If sMsgName = "" Then
                                sMsgName = "Duplicate VarName(s) found: " & sVarID & " - " & sVarName
                            Else
                                sMsgName &= ", " & sVarID & " - " & sVarName
                            End If
                        Else
                            iCountName = dTSTypeName2ID.Count
                        End If
                    End If
                    pDefRow = pDefCursor.NextRow
                End While
                ' Cursor and row are released as soon as the scan ends and set to Nothing, so the
                ' Finally block does not release them a second time.
                If Not pDefCursor Is Nothing Then
                    Marshal.ReleaseComObject(pDefCursor)
                    pDefCursor = Nothing
                End If
                If Not pDefRow Is Nothing Then
                    Marshal.ReleaseComObject(pDefRow)
                    pDefRow = Nothing
                End If
                ' Any duplicate ID or name fails Init with 1, after showing both lists in one
                ' message box.
                If sMsg <> "" Or sMsgName <> "" Then
                    MsgBox(sMsg & vbCrLf & sMsgName, MsgBoxStyle.OkOnly, "Display Time Series")
                    Init = 1
                    Exit Function
                End If
            Else
                'Time series table is the definition table
                If bForDisplay = False Then
                    ' With no definition table, the unique VARID values of the time-series table
                    ' serve as both the IDs and their names; the table comes from the APLAYERTS
                    ' key outside display mode and from TSTABLE in display mode.
                    pApLayerTS = dParams.GetValue("APLAYERTS")
                Else
                    pApLayerTS = dParams.GetValue("TSTABLE")
                End If
                If Not pApLayerTS Is Nothing Then
                    pTSTable = pApLayerTS.pTable
                    If Not pTSTable Is Nothing Then
                        'identify unique varid
                        pStatDef = New DataStatistics

                        ' DataStatistics over a cursor that SubFields limits to the VARID column
                        ' yields each distinct value once, so no duplicate check is needed on this
                        ' path.
                        pStatDef.Field = FD_TSVARID '"VARID"
                        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                        pQFilter = New QueryFilter
                        pQFilter.SubFields = FD_TSVARID
                        pCursorDef = pTSTable.Search(pQFilter, False)
                        pStatDef.Cursor = pCursorDef
                        With pStatDef.UniqueValues
                            .Reset()
                            ' Reset positions the enumerator before the first value; each Current
                            ' is converted to a string and blank values are skipped.
                            While .MoveNext
                                sVar = .Current
                                If sVar <> ""
                            'Add to varid list
                                    dTSTypeIDs.Add(sVar, sVar)
                            'Add varid to varid list, so unique varid list can be used to connect the time series table to definition table when needed
                            'But keep unique varnames in the definition table
                            'They will show up as the TS table title
                                    dTSTypeName2ID.Add(sVar, sVar)
                                End If
                            End While
                        End With
                    End If
                End If

            End If
            ' Whichever source was used, an empty variable list fails Init with 1 and a message
            ' box titled with m_caption.
            If dTSTypeIDs.Count = 0 Then
                MsgBox("No temporal variable found.", MsgBoxStyle.OkOnly, m_caption)
                Init = 1
                Exit Function
            End If
            Init = 0

        Catch ex As System.Exception
            ' NOTES:what if this is thrown after connect new ?
            If bthrowWorkspace = False Then
                Init = 1
            End If

        Finally
            ' Releases whichever COM cursors and rows are still held on every exit path, including
            ' the early Exit Function returns inside the Try.
            If Not pDefCursor Is Nothing Then
                Marshal.ReleaseComObject(pDefCursor)
                pDefCursor = Nothing
            End If
            If Not pDefRow Is Nothing Then
                Marshal.ReleaseComObject(pDefRow)
                pDefRow = Nothing
            End If
            If Not pCursorDef Is Nothing Then
                Marshal.ReleaseComObject(pCursorDef)
                pCursorDef = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills an IClassBreaksRenderer with equal-width classes between nMinValue and nMaxValue, one
    ''' solid symbol per class colored from the ramp. Returns True, or False if any step raises,
    ''' including when pRenderer does not implement IClassBreaksRenderer.
    ''' </summary>
    Public Function SetClassBreaksRenderer(ByVal pRenderer As IFeatureRenderer, _
                ByVal sFieldName As String, _
                ByVal nBreaksCount As Short, _
                ByVal nMaxValue As Double, _
                ByVal nMinValue As Double, _
                Optional ByVal pColorRamp As IAlgorithmicColorRamp = Nothing, _
                Optional ByVal sSeperator As String = "-", _
                Optional ByVal sFormat As String = "0.0000", _
                Optional ByVal ShapeType As esriShapeType = esriShapeType.esriShapePolygon) As Boolean

        On Error GoTo L0
        Dim i As Short
        Dim pSymbol As ISymbol
        Dim pPtMarkerSym As SimpleMarkerSymbol
        Dim pPolyMarkerSym As SimpleFillSymbol
        SetClassBreaksRenderer = True
        ' A count below 1 is raised to 2, so the break width is never divided by zero.
        If nBreaksCount < 1 Then nBreaksCount = 2
        ' Without a ramp, one is requested from CreateColorRamp with as many colors as breaks and
        ' the CIE Lab algorithm; the class's iColorRampAlgorithm field is not used here.
        If pColorRamp Is Nothing Then
            pColorRamp = CreateColorRamp(nBreaksCount, Nothing, Nothing, "", esriColorRampAlgorithm.esriCIELabAlgorithm)
        End If
        With pRenderer
            Dim pClassBreaksRenderer As IClassBreaksRenderer
            ' The assignment performs the interface cast; a renderer of another kind jumps to L0
            ' and the function returns False.
            pClassBreaksRenderer = pRenderer
            pClassBreaksRenderer.MinimumBreak = nMinValue
            pClassBreaksRenderer.Field = sFieldName
            pClassBreaksRenderer.BreakCount = nBreaksCount
            ' Color(i) is read for each i from 0 to nBreaksCount - 1, so the ramp must hold at
            ' least that many colors.
            For i = 0 To nBreaksCount - 1
                ' Polygon shapes get fill symbols and line shapes get line symbols. Every other
                ' shape type gets a marker symbol.
                If ShapeType = esriShapeType.esriShapeGeneralPolygon Or ShapeType = esriShapeType.esriShapePolygon Then
                    pPolyMarkerSym = New SimpleFillSymbol
                    pPolyMarkerSym.Color = pColorRamp.Color(i)
                    pSymbol = pPolyMarkerSym
                ElseIf ShapeType = esriShapeType.esriShapeGeneralPolyline Or ShapeType = esriShapeType.esriShapePolyline Then
                    Dim pLineSym As SimpleLineSymbol = New SimpleLineSymbol
                    pLineSym.Color = pColorRamp.Color(i)
                    pSymbol = pLineSym
                Else
                    pPtMarkerSym = New SimpleMarkerSymbol
                    pPtMarkerSym.Color = pColorRamp.Color(i)
                    pSymbol = pPtMarkerSym

                End If
                pClassBreaksRenderer.Symbol(i) = pSymbol
                ' Each break is the upper bound of class i: with min 0, max 10 and 4 breaks they
                ' are 2.5, 5, 7.5 and 10, so the last break always equals nMaxValue.
                pClassBreaksRenderer.Break(i) = nMinValue + (i + 1) * (nMaxValue - nMinValue) / nBreaksCount

                ' The first label starts from nMinValue unformatted and later ones from the
                ' previous break; with the defaults the example gives "0-2.5000", "2.5000-5.0000",
                ' "5.0000-7.5000" and "7.5000-10.0000".
                If i = 0 Then
                    pClassBreaksRenderer.Label(i) = nMinValue & sSeperator & Format(pClassBreaksRenderer.Break(i), sFormat)
                Else
                    pClassBreaksRenderer.Label(i) = Format(pClassBreaksRenderer.Break(i - 1), sFormat) & sSeperator & Format(pClassBreaksRenderer.Break(i), sFormat)
                End If
            Next i

        End With
        Exit Function
L0:
        SetClassBreaksRenderer = False
    End Function

End Class
End Namespace
