' Asks the user to choose a key field in a source and a target feature class for transferring IDs.
' Call init before showing the form: it fills the two combo boxes with eligible field names and
' preselects a default in each. The buttons set the public bOK flag and then hide the form instead
' of closing it. The caller can therefore read bOK and both combo selections afterwards.
#Region "Imports statements"
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.Framework
Imports System.math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports ESRI.PRIREFEN.ApFramework.ApDatabaseAccess
Imports System.Data
#End Region

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Friend Class frmKeyFields
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Result flag read by the caller. It is True only after OK, and set False by Cancel and on
    ''' load.
    ''' </summary>
    Public bOK As Boolean

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Hiding instead of closing keeps this instance and its selections available to the
		' caller.
		bOK = False : Me.Hide()
	End Sub

	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		bOK = True
		Me.Hide()
    End Sub

    ''' <summary>
    ''' A user close is refused unless OK was pressed, so the title-bar close does nothing; only Hide
    ''' from the buttons dismisses the form, keeping its combo selections readable afterwards.
    ''' </summary>
    Private Sub frmKeyFields_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        ' Closes for any reason other than UserClosing, such as application shutdown, are never
        ' blocked, and once bOK is True a user close goes through too.
        If Not bOK AndAlso UnloadMode = System.Windows.Forms.CloseReason.UserClosing Then Cancel = True

        eventArgs.Cancel = Cancel
    End Sub
    Private Sub frmKeyFields_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Starts each load as cancelled, so bOK is only True if OK is pressed.
        bOK = False
    End Sub
    ''' <summary>
    ''' Returns False and changes nothing on the form when either feature class is Nothing.
    ''' Otherwise it returns True even if no eligible field was found.
    ''' </summary>
    Public Function init(ByRef pFCFrom As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
           ByRef pFCTo As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
           Optional ByRef DefaultKey As String = "HYDROID") As Boolean
        init = True
        ' Comparison binds tighter than Not, so each side tests for a non-Nothing class. And
        ' evaluates both sides.
        If ((Not (pFCFrom) Is Nothing) And (Not (pFCTo) Is Nothing)) Then
            Dim PField As ESRI.ArcGIS.Geodatabase.IField
            Dim PFields As IFields
            Dim FieldsCount As Integer
            Me.Text = "Select Key Fields For ID Transfer"
            Me.lblKeyFrom.Text = "From Layer (" & pFCFrom.AliasName & "):"
            Me.lblKeyTo.Text = "To Layer (" & pFCTo.AliasName & "):"
            PFields = pFCFrom.Fields : FieldsCount = PFields.FieldCount

            cboFromKeyField.Items.Clear()
            For i As Integer = 0 To FieldsCount - 1
                PField = PFields.Field(i)
                ' Blob, Date, Double, Single and Geometry fields are skipped. For example, an
                ' integer HYDROID field or a text field is listed, while a Double LENGTH field is
                ' not.
                Select Case PField.Type
                    Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
                        ' do nothing
                    Case Else
                        cboFromKeyField.Items.Add(PField.Name)
                End Select
            Next i
            ' The default is applied only when there is at least one candidate, so an empty list
            ' is left with no selection.
            If cboFromKeyField.Items.Count > 0 Then
                ApConfigG.CboSetText(cboFromKeyField, DefaultKey, False, False)
            End If
            PFields = pFCTo.Fields : FieldsCount = PFields.FieldCount
            cboToKeyField.Items.Clear()
            For i As Integer = 0 To FieldsCount - 1
                PField = PFields.Field(i)
                ' Uses the same type filter as the From list, so both combos offer the same kinds
                ' of field.
                Select Case PField.Type
                    Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry, _
                         ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
                        ' do nothing
                    Case Else
                        cboToKeyField.Items.Add(PField.Name)
                End Select
            Next i
            If cboToKeyField.Items.Count > 0 Then
                ' Both combos receive the same DefaultKey, which is "HYDROID" unless the caller
                ' passes another name.
                ApConfigG.CboSetText(cboToKeyField, DefaultKey, False, False)
            End If
        Else
            init = False
        End If
        Return init
    End Function
End Class
End Namespace
