' Shows a dialog that lets the user pick a polygon feature layer from the map (other than the
' subbasin layer) and one of its numeric, editable fields. The caller must set m_map and
' m_subbasinName before the form loads. Loading fills the layer list, and selecting its first
' entry fires the handler that fills the field list. OK only hides the form, so m_bOK and both
' selections stay readable afterwards. Cancel, or a close by the user, clears the shared
' HMSParamsVectorForms.ParamsVectorForm reference instead.
Imports System.Data
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry

Public Class frmSubbasinParamsFromVector

    ''' <summary>
    ''' Set to True only by OK; Cancel and closing leave it as it was.
    ''' </summary>
    Public m_bOK As Boolean
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Subbasin_Parameters_from_Features"

    Public m_map As IMap
    Public m_subbasinName As String

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clearing the shared reference before closing stops later code from reusing the disposed
        ' form.
        HMSParamsVectorForms.ParamsVectorForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click
        apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfig.helpFileName & _
                                   m_helptopic, "", "")
    End Sub

    Private Sub frmHMSParamsVector_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close clears the reference; the Hide done by OK raises no closing event.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSParamsVectorForms.ParamsVectorForm = Nothing
        End If
    End Sub

    Private Sub frmHMSParamsVector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            AddPolyLayersToMap(cboParamLayer)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The comparison ignores case, so an alias of "SUBBASIN" is left out when m_subbasinName is
    ''' "Subbasin".
    ''' </summary>
    Private Sub AddPolyLayersToMap(ByVal cbo As ComboBox)
        Try
            Dim i As Integer
            Dim pFLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pMapLayer As ILayer

            For i = 0 To m_map.LayerCount - 1
                pMapLayer = m_map.Layer(i)
                Try
                If TypeOf pMapLayer Is IFeatureLayer Then
                    pFLayer = pMapLayer

                    If pFLayer.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        pFeatureClass = pFLayer.FeatureClass
                        If StrComp(pFeatureClass.AliasName, m_subbasinName, CompareMethod.Text) <> 0 Then
                            cbo.Items.Add(pFeatureClass.AliasName)
                        End If
                    End If
                End If
                Catch layerEx As Exception
                    ' A layer whose data cannot be read is skipped; the rest are still offered.
                End Try
            Next

            ' Setting index 0 raises SelectedIndexChanged, which fills the field list; if no layer
            ' qualified, this throws and the outer Catch leaves both lists empty.
            cbo.SelectedIndex = 0
        Catch ex As Exception
        End Try
    End Sub
    Private Sub cboParamLayer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboParamLayer.SelectedIndexChanged
        Try
            Dim fc As IFeatureClass
            Dim flayer As IFeatureLayer
            Dim fld As IField

            Dim i As Integer
            ' Clearing first keeps fields from an earlier layer choice from piling up.
            cboParamField.Items.Clear()
            ' The combo holds alias names, so the lookup is made with the alias text.
            flayer = HMSConfig.ReturnFeatureLayerByDatabaseName(m_map, cboParamLayer.Text)
            fc = flayer.FeatureClass

            For i = 0 To fc.Fields.FieldCount - 1
                fld = fc.Fields.Field(i)
                ' esriFieldType places SmallInteger, Integer, Single and Double before String, so
                ' this keeps numeric fields that can be edited.
                If fld.Type < esriFieldType.esriFieldTypeString AndAlso fld.Editable Then
                    If fld.Name <> fc.ShapeFieldName Then
                        cboParamField.Items.Add(fld.Name)
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
