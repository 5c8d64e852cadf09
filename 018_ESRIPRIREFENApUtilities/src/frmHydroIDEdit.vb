' Shows one geodatabase row in a small dialog so the user can edit it, then validates the input
' and writes it back to the row. The caller must call init first: it picks the layout by table
' name, shows only the fields it recognises, and stores each field's index in the Tag of its text
' box. OK checks the visible boxes, copies their text into the row through those Tag indexes,
' stores the row and raises EditCompleted(True). Cancel deletes the row if it was newly added.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB

Friend Class frmHydroIDEdit
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Raised with True after a successful Store and with False on cancel and on every close.
	''' </summary>
	Public Event EditCompleted(ByRef bOK As Boolean)
    Private pRow As IRow
	Dim TableName As String
	Dim OIDFldName As String
	''' <summary>
	''' True when the caller passes a freshly created row, so Cancel removes it instead of leaving
	''' an empty record.
	''' </summary>
	Dim bAdd As Boolean
	Dim bOK As Boolean
	
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' An existing row is left untouched on cancel because nothing has been written to it yet.
        If bAdd Then
            pRow.Delete()
            RaiseEvent EditCompleted(False)
        End If
		pRow = Nothing
		Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim FieldName As String
        Dim ctl As Control
        Dim txt As TextBox

        bOK = True
        ' Stops at the first blank visible box and reports the field whose index is stored in that
        ' box's Tag.
        For Each ctl In Me.Controls
            If TypeOf ctl Is TextBox Then
                txt = CType(ctl, TextBox)
                If txt.Visible Then
                    bOK = Not Trim(txt.Text) = ""
                    If Not bOK Then
                        FieldName = pRow.Fields.Field(CShort(txt.Tag)).Name
                        DispMsg(FieldName)
                        Exit For
                    End If
                End If
            End If
        Next ctl

        On Error GoTo ErrHandler
        If bOK Then
            'validate "LastID" entry. Must be within range
            If Me.Label2.Text = "LASTID" Then
                ' The bounds passed are 0 and 2^31 (2147483648); how the ends are treated depends
                ' on ChkInputRange.
                bOK = ApConfigUtils.ChkInputRange(Text2.Text, 0, (2 ^ 31))
                If bOK = False Then
                    MsgBox(Text2.Text & " is not a valid entry for " & Label2.Text)
                End If
            Else
                bOK = Not Trim(Me.Text2.Text) = ""
                If Not bOK Then
                    FieldName = Me.Label2.Text
                    DispMsg(FieldName)
                End If
            End If
        End If
        If bOK Then
            'validate "Type" entry. Must be a whole number
            If Me.Label3.Text = "IDTYPE" Then
                bOK = IsNumeric(Me.Text3.Text)
                If bOK Then
                    ' CShort rounds, so "3.5" becomes 4 and fails the match while "7" passes; a
                    ' value outside the Short range, such as 40000, raises an overflow that
                    ' ErrHandler reports.
                    If CDbl(Me.Text3.Text) = CShort(Me.Text3.Text) Then
                        bOK = True
                    Else
                        bOK = False
                    End If
                End If
                If bOK = False Then
                    MsgBox(Text3.Text & " is not a valid entry for " & Label3.Text)
                End If
            Else
                bOK = Not Trim(Me.Text3.Text) = ""
                If Not bOK Then
                    FieldName = Me.Label3.Text
                    DispMsg(FieldName)
                End If
            End If
        End If

        If bOK Then
            For Each ctl In Me.Controls
                If TypeOf ctl Is TextBox Then
                    txt = CType(ctl, TextBox)
                    If txt.Visible Then
                        ' Text3 is hidden for APUNIQUEID, so only the boxes init set up are
                        ' written, each to the column whose index is in its Tag.
                        pRow.Value(CShort(txt.Tag)) = txt.Text
                    End If
                End If
            Next ctl
            ' Store saves the edits to the table before listeners are told the edit succeeded.
            pRow.Store()
            RaiseEvent EditCompleted(True)
            Me.Close()
        End If
        Exit Sub
ErrHandler:
        bOK = False
        MsgBox(Err.Description)
    End Sub

    Private Sub DispMsg(ByRef FieldName As String)
        MsgBox("Entry for " & FieldName & " cannot be blank.")
    End Sub

    Public Sub init(ByRef pRowIn As IRow, ByRef TableNameIn As String, ByRef OIDFldNameIn As String, ByRef bAddIn As Boolean)
        ' The shorter height fits the two-row layout used when the third label and box are hidden.
        Dim height1 As Short = 112
        Dim height2 As Short = 83

        bAdd = bAddIn
        pRow = pRowIn
        TableName = TableNameIn
        OIDFldName = OIDFldNameIn

        Me.Text = "Edit " & TableName & " table"
        If TableName = "APUNIQUEID" Then
            Me.Height = height2
            Label3.Visible = False
            Text3.Visible = False
        Else
            Me.Height = height1
            Label3.Visible = True
            Text3.Visible = True
        End If

        Dim pFld As IField
        Dim i As Short

        If Not pRow Is Nothing Then
            For i = 0 To pRow.Fields.FieldCount - 1
                pFld = pRow.Fields.Field(i)
                ' The object ID field is never shown, so it can't be edited.
                If pFld.Name <> OIDFldName Then
                    If TableName = "APUNIQUEID" Then
                        ' UCase makes the match ignore case, but the label still shows the field
                        ' name as stored.
                        Select Case UCase(pFld.Name)
                            Case "LASTID"
                                Me.Label2.Text = CStr(IIf(pFld.Name = Nothing, "", pFld.Name))
                                ' Concatenating with "" turns a null database value into an empty
                                ' string, so the box is never given DBNull.
                                If "" & pRow.Value(i) = "" Then
                                    Text2.Text = "" & pRow.Value(i)
                                Else
                                    Text2.Text = CStr(pRow.Value(i))
                                End If
                                ' The field index is kept as text in Tag; cmdOK_Click turns it
                                ' back with CShort to find the field.
                                Text2.Tag = CStr(i)
                            Case "IDNAME"
                                Me.Label1.Text = CStr(IIf(pFld.Name = Nothing, "", pFld.Name))
                                Text1.Text = "" & pRow.Value(i)
                                Text1.Tag = CStr(i)
                        End Select
                    Else
                        Select Case UCase(pFld.Name)
                            Case "LAYERNAME"
                                Me.Label1.Text = pFld.Name
                                Text1.Text = "" & pRow.Value(i)
                                Text1.Tag = CStr(i)
                            Case "IDFLDNAME"
                                Me.Label2.Text = pFld.Name
                                Text2.Text = "" & pRow.Value(i)
                                Text2.Tag = CStr(i)
                            Case "LAYERKEY"
                                Me.Label3.Text = pFld.Name
                                Text3.Text = "" & pRow.Value(i)
                                Text3.Tag = CStr(i)
                        End Select
                    End If
                End If
            Next i
        End If
    End Sub


    Private Sub frmHydroIDEdit_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    End Sub
    ''' <summary>
    ''' This runs on every close, including the one after OK, so listeners get EditCompleted(True)
    ''' and then EditCompleted(False).
    ''' </summary>
    Private Sub frmHydroIDEdit_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RaiseEvent EditCompleted(False)
    End Sub

    Private Sub Text2_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text2.TextChanged

    End Sub
End Class
