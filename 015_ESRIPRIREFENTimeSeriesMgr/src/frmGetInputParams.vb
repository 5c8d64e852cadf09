' Collects the inputs for a time series operation on a drainage area layer: a source and a target
' time series type taken from the variable definition table, a numeric or text field of the layer,
' and whether to overwrite or append. The caller must call initForm before showing the form,
' because initForm resolves the layer and table, fills every combo box and loads the type list. OK
' and Cancel only hide the form, so the caller then reads bCancelled, TSTypeID_S, TSTypeID_T,
' FieldTSValue and OpTypeValue from the still-live instance. cmdAdd can insert a new type row into
' the same table and then refreshes both type combos.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Friend Class frmGetInputParams
	Inherits System.Windows.Forms.Form
	
	
	Private pFLayer As IFeatureLayer
	Private pTableTSType As ITable
    ''' <summary>
    ''' Type entries loaded from pTableTSType; the same collection feeds both type combos and is
    ''' rebuilt after each insert.
    ''' </summary>
    Private dTSTypes As dCollection
	Private pProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Return value of the type-loading call; cmdAdd proposes one more than it as the default id
    ''' for a new type.
    ''' </summary>
    Private nMaxTSType As Integer
    Public FieldTSValue As String
	Public TSTypeID_S As Integer 'bridge between object riverine study and form Sourec TS is one TSTypeid, the target TS is another TSTypeID
    Public TSTypeID_T As Integer

    Public bAppend2TSTarget As Boolean

	''' <summary>
	''' True until OK succeeds, so closing the window any other way also reads as a cancel.
	''' </summary>
	Public bCancelled As Boolean
    Public bFeatureRelated As Boolean
    Public iFeatureIDConst As Short
    Public RegionNotDefined As String
    ''' <summary>
    ''' Holds a TSProcessor.OpType value; the Load handler sets it to Overwrite and chkOverwrite
    ''' updates it after that.
    ''' </summary>
    Public OpTypeValue As Short
	



	
	Private Sub cboTSTypeS_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeS.TextChanged
		
        SetCboToolTip(Me.cboTSTypeS)
		
	End Sub
	
	
	Private Sub cboTSTypeS_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeS.SelectedIndexChanged
		
        SetCboToolTip(Me.cboTSTypeS)
		
	End Sub
	
	
    Private Sub cboTSTypeT_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTSTypeT.SelectedIndexChanged

        SetCboToolTip(Me.cboTSTypeT)

    End Sub
	
	
	Private Sub chkNotFeatureRelated_Click()
				
		
	End Sub
	
    Private Sub SetCtrlsVisible(ByRef b As Boolean)
        

    End Sub
	
	''' <summary>
	''' Only Overwrite and Append can be chosen here; Clear exists only as an item of cboOpType.
	''' </summary>
	Private Sub chkOverwrite_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOverwrite.CheckStateChanged

        ' Unchecked maps to Append, so the existing target data is kept.
        If chkOverwrite.CheckState = System.Windows.Forms.CheckState.Checked Then
            OpTypeValue = TSProcessor.OpType.E_Overwrite
        Else
			
			OpTypeValue = TSProcessor.OpType.E_Append
		End If
	End Sub
	
	
	
	
	Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
		
		Dim sRet As String
		' The reply is expected as "id,description"; for example, if nMaxTSType is 2, the default
		' text offers 3 as the next id.
		sRet = InputBox("Enter a new TSTYPE value in this format [Int,Desc],e.g." & vbCrLf & "3,Design Rainfall", "Enter a new TSTypeValue", CStr(nMaxTSType + 1) & ", DESC of your new TSType")
		
		If sRet <> "" Then
			'Add a new TSTYPE
			On Error Resume Next
			Dim pDS As IDataset
			pDS = pTableTSType
			
			Dim strParsed(1) As String
            Dim retLong As Short
            ' Splits the reply at the comma into strParsed(0) for the id and strParsed(1) for the
            ' description; a non-positive result skips the insert without any message.
            retLong = pProgMgr.pUtils.pUtilsSup.StringParser(sRet, ",", strParsed)
			Dim new_TSTypeID As Integer
			Dim sTypeDesc As String
			
			If retLong > 0 Then
                If IsNumeric(strParsed(0)) Then
                    new_TSTypeID = CInt(strParsed(0))
                    'TSTypeID is numeric
                    sTypeDesc = strParsed(1)
                    Dim pQFilter As IQueryFilter
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    ' Counts rows that already use this VARID; one or more matches means the id is
                    ' reported as taken and no row is written.
                    pQFilter.WhereClause = "VARID=" & new_TSTypeID
                    retLong = pTableTSType.RowCount(pQFilter)

                    If retLong > 0 Then
                        MsgBox(new_TSTypeID & ", the VARID you entered, already exists in " & pDS.Name & ".")
                    Else
                        Dim pWS As IWorkspace
                        Dim pwSEdit As IWorkspaceEdit
                        pWS = pDS.Workspace
                        ' Start editing
                        If pWS.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                            pwSEdit = pWS
                            pwSEdit.StartEditing(False)
                            pwSEdit.StartEditOperation()
                        End If

                        Dim pRow As IRow
                        Dim i As Short
                        pRow = pTableTSType.CreateRow

                        i = pRow.Fields.FindField("VARID")
                        If i >= 0 Then
                            pRow.Value(i) = new_TSTypeID
                        End If
                        i = pRow.Fields.FindField("VARNAME")
                        ' VARNAME is written only when a description was given, so a reply such as
                        ' "3," stores the id alone.
                        If i > 0 And sTypeDesc <> "" Then
                            pRow.Value(i) = sTypeDesc
                        End If

                        ' Store the row
                        pRow.Store()

                        If Not (pwSEdit Is Nothing) Then
                            pwSEdit.StopEditOperation()
                            pwSEdit.StopEditing(True)
                        End If

                        ' Reloads the types so the new row appears. The source combo keeps its
                        ' current text, and the target combo is preselected with text in the form
                        ' "id [desc]", for example "3 [Design Rainfall]".
                        nMaxTSType = PopulateTSTypes(pTableTSType, dTSTypes)
                        ApConfigTSMgr.PopulateCombo(cboTSTypeS, dTSTypes, pProgMgr, True, True, cboTSTypeS.Text)
                        ApConfigTSMgr.PopulateCombo(cboTSTypeT, dTSTypes, pProgMgr, True, True, CStr(new_TSTypeID) & " [" & Trim(sTypeDesc) & "]")
                    End If
                Else
                    MsgBox("The id " & strParsed(0) & " is not of numeric type.")
                End If
            End If
		End If
	End Sub
	
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        ' Hiding instead of closing keeps the public fields readable by the caller.
        bCancelled = True
        Me.Hide()
    End Sub
	
	
	Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click

        Try
            Dim pTopic As String = "Scale Design SCurve"
            pTopic = ESRI.PRIREFEN.ApFramework.ApConfigBasic.ConstructHelpTopic(pTopic)
            ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfigTSMgr.helpFileName, pTopic, "")
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each type combo's Tag holds an Integer array parallel to its items, so SelectedIndex picks
    ''' the type id.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Try
            Dim aryTSTypeS() As Integer
            aryTSTypeS = CType(cboTSTypeS.Tag, Integer())
            ' If no item is selected, SelectedIndex is -1 and GetValue throws. The empty Catch
            ' then leaves the form open with bCancelled still True.
            TSTypeID_S = CInt(aryTSTypeS.GetValue(cboTSTypeS.SelectedIndex))

            Dim aryTSTypeT() As Integer
            aryTSTypeT = CType(cboTSTypeT.Tag, Integer())
            TSTypeID_T = CInt(aryTSTypeT.GetValue(cboTSTypeT.SelectedIndex))

            ' Source and target must differ; on a match the form stays open so the user can pick
            ' again.
            If TSTypeID_S = TSTypeID_T Then
                MsgBox("You cannot select the same Target TSTypeID as the Source TSTypeID.", MsgBoxStyle.OkOnly, "Scale Design Curve")
                Return
            End If

            FieldTSValue = cboDesignFields.Text

            bCancelled = False
            Me.Hide()
        Catch ex As Exception

        End Try
    End Sub
	
	Private Sub Command1_Click()
		
	End Sub
	
	Private Sub Form_Initialize_Renamed()
        ' Sets the "NULL" text that initForm puts first in cboRegionID to stand for no region
        ' field.
        dTSTypes = New dCollection()
        RegionNotDefined = "NULL"
        cmdAdd.Visible = False
    End Sub
	
	Private Sub frmGetInputParams_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' Starts in Overwrite mode so that chkOverwrite and OpTypeValue agree before the user
        ' changes anything.
        chkOverwrite.CheckState = System.Windows.Forms.CheckState.Checked
        OpTypeValue = TSProcessor.OpType.E_Overwrite

        bCancelled = True
    End Sub
	
    Private Sub SetCboToolTip(ByRef cbo As System.Windows.Forms.ComboBox)
        On Error Resume Next
        ' Shows the full text of the current entry as the tooltip; On Error Resume Next makes any
        ' failure here silent.
        Me.ToolTip1.SetToolTip(cbo, cbo.Text)

    End Sub

    ''' <summary>
    ''' Resolves the drainage area layer and the variable definition table through the TSProcessor
    ''' tag names, then fills the field, region, operation and type combos in that order.
    ''' </summary>
    Public Sub initForm(ByRef cApLayers As ApLayers, ByRef pTSProcessor As TSProcessor, Optional ByRef DefaultFieldName As String = "DesignRainfall")

        Try
            Dim pApLayer As ApLayer
            pApLayer = cApLayers.GetApLayerByTagName(pTSProcessor.LN_DRAINAGEAREA)
            pFLayer = pApLayer.pLayer

            Dim pApLayer_VarDef As ApLayer
            pApLayer_VarDef = cApLayers.GetApLayerByTagName(pTSProcessor.LN_VARIABLEDEFINITION)

            pProgMgr = pTSProcessor.pProgworkMgr

            Dim pFClass As IFeatureClass
            pFClass = pFLayer.FeatureClass

            pTableTSType = pApLayer_VarDef.pTable
            Dim pFields As IFields


            pFields = pFClass.Fields

            'fill the combo box with layer field names
            Dim pField As IField
            Dim iField As Short
            Dim lret As Boolean

            cboDesignFields.Items.Clear()
            cboRegionID.Items.Clear()
            cboRegionID.Items.Add(RegionNotDefined)

            ' Offers only integer, small integer, single, double and string fields, and leaves out
            ' the feature class's own area and length fields.
            For iField = 0 To pFields.FieldCount - 1
                pField = pFields.Field(iField)

                ' Restrict fieldnames to numeric and string types and not
                ' fields which are in AreaField and LengthField of FeatureClass

                If pField.Type = esriFieldType.esriFieldTypeInteger Or pField.Type = esriFieldType.esriFieldTypeDouble Or pField.Type = esriFieldType.esriFieldTypeSingle Or pField.Type = esriFieldType.esriFieldTypeSmallInteger Or pField.Type = esriFieldType.esriFieldTypeString Then

                    lret = True

                    ' When exactly one of AreaField and LengthField is Nothing, neither branch
                    ' runs and lret stays True, so that case excludes no field.
                    If pFClass.AreaField Is Nothing And pFClass.LengthField Is Nothing Then
                        lret = True
                    ElseIf (Not pFClass.AreaField Is Nothing) And (Not pFClass.LengthField Is Nothing) Then
                        If pFClass.AreaField.Name <> pField.Name And pFClass.LengthField.Name <> pField.Name Then
                            lret = True
                        Else
                            lret = False
                        End If
                    End If

                    If lret Then
                        cboDesignFields.Items.Add(pField.Name)
                        cboRegionID.Items.Add(pField.Name)
                    End If
                End If
            Next

            ' Index 0 is the RegionNotDefined entry, so by default no region field is selected.
            cboRegionID.SelectedIndex = 0
            If cboDesignFields.Items.Count > 0 Then
                If DefaultFieldName <> "" Then
                    ' Tries to select DefaultFieldName, which is "DesignRainfall" unless the
                    ' caller passes another name; an empty name selects the first field instead.
                    ApConfigG.CboSetText(cboDesignFields, DefaultFieldName, False, False)

                Else
                    cboDesignFields.SelectedIndex = 0
                End If
            End If

            '***
            ' Set up operation types and
            ' append to riveroperations
            Dim opTypes(3) As TSProcessor.OpType

            ' The items are added in the same order as opTypes: 0 is Overwrite, 1 is Append and 2
            ' is Clear.
            cboOpType.Items.Clear()
            cboOpType.Items.Add("OverWrite")
            opTypes(0) = TSProcessor.OpType.E_Overwrite
            cboOpType.Items.Add("Append")
            opTypes(1) = TSProcessor.OpType.E_Append
            cboOpType.Items.Add("Clear")
            opTypes(2) = TSProcessor.OpType.E_Clear

            cboOpType.SelectedIndex = 0
            dTSTypes = New dCollection()
            ' A new collection is created before loading, so calling initForm again does not keep
            ' entries from an earlier load.
            nMaxTSType = ApConfigTSMgr.PopulateTSTypes(pApLayer_VarDef.Name, pTableTSType, dTSTypes)
            ApConfigTSMgr.PopulateCombo(cboTSTypeS, dTSTypes, pProgMgr, True, True, "")
            ApConfigTSMgr.PopulateCombo(cboTSTypeT, dTSTypes, pProgMgr, True, True, "")


            ' Any exception above is reported, though the combos may be left partly filled.
            Exit Sub
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub
	
	Private Sub txtFeatureID_Change()
		
		
	End Sub

End Class
End Namespace
