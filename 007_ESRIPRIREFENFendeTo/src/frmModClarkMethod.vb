' Collects grid settings: an SHG or HRAP choice, a cell size and a spatial reference. m_sr starts
' as the constructor's spatial reference and is replaced only when the ArcGIS spatial reference
' editor returns one. On load the cell-size list is filled with a default, and the SHG and HRAP
' options enable or disable the cell-size and projection controls. OK hides the form, so its
' fields stay readable. Cancel, and any close the user starts, clear the shared
' HMSModClarkMethodForms.ModClarkMethodForm reference.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices

Public Class frmModClarkMethod
    ''' <summary>
    ''' Public so callers can read the chosen spatial reference after the form hides.
    ''' </summary>
    Public m_sr As ESRI.ArcGIS.Geometry.ISpatialReference
    ''' <summary>
    ''' Appended to the help file path so help opens at this topic.
    ''' </summary>
    Dim m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Grid_Cell_Processing"

    Public Sub New(ByVal sr As ESRI.ArcGIS.Geometry.ISpatialReference)
        m_sr = sr
        InitializeComponent()
    End Sub

    Private Sub cmdChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChange.Click
        Dim pISpatialReferenceDlg3 As ISpatialReferenceDialog3
        Dim pCurrSr As ISpatialReference

        Try
            pISpatialReferenceDlg3 = New ESRI.ArcGIS.CatalogUI.SpatialReferenceDialog
            ' Opens the editor modally, owned by this form's window. A Nothing result, such as a
            ' cancelled edit, leaves m_sr unchanged.
            pCurrSr = pISpatialReferenceDlg3.DoModalEdit3(m_sr, False, Me.Handle.ToInt32)
            If Not pCurrSr Is Nothing Then
                m_sr = pCurrSr
            End If

            ' Runs even when m_sr is unchanged, so the box always shows the current name. Any
            ' exception here goes to the catch.
            txtProjection.Text = m_sr.Name

            pISpatialReferenceDlg3 = Nothing
            pCurrSr = Nothing

        Catch ex As Exception
            ' Errors are shown instead of rethrown, so the form stays open.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            ' Holds an object only when the try block failed before it was cleared.
            ' ReleaseComObject drops the COM reference at once instead of waiting for garbage
            ' collection.
            If Not pISpatialReferenceDlg3 Is Nothing Then
                Marshal.ReleaseComObject(pISpatialReferenceDlg3)
                pISpatialReferenceDlg3 = Nothing
            End If

            If Not pISpatialReferenceDlg3 Is Nothing Then
                Marshal.ReleaseComObject(pCurrSr)
                pCurrSr = Nothing
            End If
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSModClarkMethodForms.ModClarkMethodForm = Nothing
        Me.Close()
    End Sub
    Private Sub optSHG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSHG.CheckedChanged
        Me.cboCellSize.Enabled = True
        Me.txtProjection.Enabled = True
        Me.cmdChange.Enabled = True
    End Sub

    Private Sub optHRAP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optHRAP.CheckedChanged
        ' Choosing HRAP disables the cell-size and projection controls; choosing SHG enables them
        ' again.
        Me.cboCellSize.Enabled = False
        Me.txtProjection.Enabled = False
        Me.cmdChange.Enabled = False
    End Sub

    Private Sub ModClarkMethod_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            HMSModClarkMethodForms.ModClarkMethodForm = Nothing
        End If
    End Sub

    Private Sub ModClarkMethod_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oItemsArray() As Object = {10, 20, 50, 100, 200, 500, 1000, 2000, 5000, 10000}
        Me.cboCellSize.Items.AddRange(oItemsArray)
        ' Index 7 of the list 10, 20, 50, 100, 200, 500, 1000, 2000… selects 2000 as the default
        ' cell size.
        Me.cboCellSize.SelectedIndex = 7
        ' The controls start enabled whichever option is checked at load.
        Me.cboCellSize.Enabled = True
        Me.txtProjection.Enabled = True
        Me.cmdChange.Enabled = True
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & ApConfig.helpFileName & m_helptopic, "", "")

    End Sub
End Class
