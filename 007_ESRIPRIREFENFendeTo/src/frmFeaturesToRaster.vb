' Collects a list of feature classes to convert to rasters, along with a reference dataset and a
' cell size. Each grid row holds a tag, a feature class path, a numeric field and an output raster
' name. The shared m_paramFields must be set before the form loads, because it supplies the tag
' choices. A single combobox is laid over column 2 to pick the field. Browsing fills it in
' ShowGxDialogFC, clicking column 2 fills it in PopulateComboBox, and its Validating handler
' writes the choice into the row at m_currRowIndex. OK only hides the form, so the caller can
' still read the grid, while Cancel or a user close clears
' HMSFeaturesToRasterForms.FeaturesSelection.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.ComponentModel

Public Class frmFeaturesToRaster
    Public Shared m_paramFields As ApFields
    Private Shared m_pGxDialog As IGxDialog
    ''' <summary>
    ''' One combobox is reused for every row. WithEvents lets its TextChanged and Validating
    ''' handlers fire.
    ''' </summary>
    Private WithEvents m_combobox As New ComboBox
    Private m_gpUtilities As GPUtilities = New GPUtilitiesClass
    ''' <summary>
    ''' Validating writes the chosen field into this row, not the grid's current row, so it must be
    ''' updated on each click.
    ''' </summary>
    Private m_currRowIndex As Long
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#Features_to_Raster"


    Private Sub dgrdFeatures_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgrdFeatures.CellMouseClick

        Dim gridView As DataGridView = CType(sender, DataGridView)
        ' The row is recorded before anything else, because the combobox may lose focus after the
        ' user has moved on.
        m_currRowIndex = gridView.CurrentRow.Index
        ' PopulateComboBox returns False only when it throws, for example when no numeric field
        ' exists.
        If dgrdFeatures.CurrentCell.ColumnIndex = 2 Then
            If PopulateComboBox(gridView.CurrentRow.Index) Then
                m_combobox.Visible = True
            End If
        End If
        ' A click in the path column opens the browser straight away.
        If dgrdFeatures.CurrentCell.ColumnIndex = 1 Then
            ShowGxDialogFC(gridView.CurrentRow.Index)
        End If
    End Sub
    Private Sub ShowGxDialogFC(ByVal rowIndex As Long)
        Try
            Dim pGxFilter As IGxObjectFilter = New GxFilterFeatureClasses
            m_pGxDialog = New GxDialog
            m_pGxDialog.ObjectFilter = pGxFilter
            Dim pEnumGxObject As IEnumGxObject
            m_pGxDialog.DoModalOpen(Me.Handle, pEnumGxObject)
            Dim pGxDataset As IGxDataset = pEnumGxObject.Next
            If pGxDataset IsNot Nothing Then
                Dim row As System.Windows.Forms.DataGridViewRow = dgrdFeatures.Rows(rowIndex)
                Dim workspaceStr As String = pGxDataset.DatasetName.WorkspaceName.PathName
                Dim datasetStr As String = pGxDataset.DatasetName.Name
                ' For feature classes in a file-system workspace, the code appends ".shp" to the
                ' dataset name, but not for coverage feature classes. The stored path, such as
                ' C:\data plus rivers giving C:\data\rivers.shp, is what PopulateComboBox later
                ' reopens.
                If pGxDataset.Dataset.Workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                    Dim pDsFC As IFeatureClass = pGxDataset.Dataset
                    If TypeOf pDsFC Is ICoverageFeatureClass = False Then
                        datasetStr = datasetStr & ".shp"
                    End If
                End If
                row.Cells(1).Value = workspaceStr & "\" & datasetStr
                ' The old field name is cleared so it cannot stay paired with the new feature
                ' class.
                row.Cells(2).Value = Nothing

                Dim pFC As IFeatureClass = pGxDataset.Dataset
                m_combobox.Items.Clear()
                For i As Long = 0 To pFC.Fields.FieldCount - 1
                    Dim pField As IField = pFC.Fields.Field(i)
                    ' This keeps the numeric field types (small integer, integer, single and
                    ' double), which come before text in esriFieldType.
                    If pField.Type < 4 Then
                        m_combobox.Items.Add(pField.Name)
                    End If
                Next

                ' The combobox is a child of the grid, so the cell's display rectangle can be used
                ' as its position directly.
                m_combobox.Left = dgrdFeatures.GetCellDisplayRectangle(2, rowIndex, False).Left
                m_combobox.Top = dgrdFeatures.GetCellDisplayRectangle(2, rowIndex, False).Top
                ' Throws when no field passes the filter. The catch below then leaves column 1 set
                ' and the field cell empty.
                m_combobox.SelectedIndex = 0
                m_combobox.Width = dgrdFeatures.Columns(2).Width
                ' Setting SelectedIndex raises TextChanged, whose handler hides the combobox, so
                ' visibility is restored only after the selection.
                m_combobox.Visible = True
                ' The first numeric field becomes the default value for the cell.
                row.Cells(2).Value = m_combobox.Text
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub frmFeaturesToRaster_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close clears the selection. Hiding through OK raises no FormClosing, so the
        ' selection survives.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSFeaturesToRasterForms.FeaturesSelection = Nothing
        End If
    End Sub

    Private Sub frmFeaturesToRaster_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' m_paramFields must already be assigned by the caller.
            For Each paramField As ApField In m_paramFields.Values
                Me.colTag.Items.Add(paramField.TagName)
            Next
            m_combobox.Name = "Field"
            m_combobox.Visible = False
            ' DropDownList limits the choice to the listed fields.
            m_combobox.DropDownStyle = ComboBoxStyle.DropDownList
            m_combobox.CausesValidation = True
            dgrdFeatures.Controls.Add(m_combobox)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clearing the shared selection is how the caller learns that nothing was chosen.
        HMSFeaturesToRasterForms.FeaturesSelection = Nothing
        Me.Close()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' The table is keyed by row index and holds the tag as its value. With tags A, B, A, the
        ' third row fails the ContainsValue check.
        Dim table As New Hashtable
        For i As Integer = 0 To dgrdFeatures.RowCount - 1 Step 1
            ' The grid's empty new-row placeholder is not a row the user filled in.
            If dgrdFeatures.Rows(i).IsNewRow Then Continue For
            ' Columns 0 to 3 hold the tag, the feature class path, the field and the output raster
            ' name.
            For j As Integer = 0 To 3 Step 1
                If dgrdFeatures.Rows(i).Cells(j).Value Is Nothing Then
                    MsgBox("Values can not be empty!", MsgBoxStyle.Information, Text)
                    Exit Sub
                End If
            Next
            ' A name of 14 characters, such as "subbasin_grid1", is rejected.
            If dgrdFeatures.Rows(i).Cells(3).Value.ToString.Length > 13 Then
                MsgBox("Ouput raster name can not be moe than 13 character long!", MsgBoxStyle.Information, Text)
                Exit Sub
            End If
            If table.ContainsValue(dgrdFeatures.Rows(i).Cells(0).Value) = True Then
                MsgBox("Tag names should be unique!", MsgBoxStyle.Information, Text)
                Exit Sub
            Else
                table.Add(i, dgrdFeatures.Rows(i).Cells(0).Value)
            End If

        Next
        ' Hide keeps the form and its grid alive for the caller to read.
        Me.Hide()

    End Sub

    Private Sub m_combobox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_combobox.TextChanged
        ' Choosing an item ends the edit.
        m_combobox.Visible = False
    End Sub

    Private Sub m_combobox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_combobox.Validating
        ' m_currRowIndex is used because focus may already be on another row.
        Dim row As DataGridViewRow = dgrdFeatures.Rows(m_currRowIndex)
        row.Cells(2).Value = m_combobox.Text
        m_combobox.Visible = False
    End Sub
    Private Function PopulateComboBox(ByVal rowIndex As Long) As Boolean
        Try
            Dim row As System.Windows.Forms.DataGridViewRow = dgrdFeatures.Rows(rowIndex)
            ' The feature class is reopened from the path text that ShowGxDialogFC wrote into
            ' column 1.
            Dim pFC As IFeatureClass = m_gpUtilities.OpenFeatureClassFromString(CStr(row.Cells(1).Value))
            If pFC IsNot Nothing Then
                m_combobox.Items.Clear()
                For i As Long = 0 To pFC.Fields.FieldCount - 1
                    Dim pField As IField = pFC.Fields.Field(i)
                    If pField.Type < 4 Then
                        m_combobox.Items.Add(pField.Name)
                    End If
                Next

                m_combobox.Left = dgrdFeatures.GetCellDisplayRectangle(2, rowIndex, False).Left
                m_combobox.Top = dgrdFeatures.GetCellDisplayRectangle(2, rowIndex, False).Top
                ' If the list is empty this throws, so the catch returns False and the click
                ' handler leaves the combobox hidden.
                m_combobox.SelectedIndex = 0
                m_combobox.Width = dgrdFeatures.Columns(2).Width
                row.Cells(2).Value = m_combobox.Text

            End If
            ' Also True when the path opens to Nothing, leaving the items and position from the
            ' last fill.
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub dgrdFeatures_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgrdFeatures.Scroll
        ' The overlay does not move with its cell, so it is hidden on scroll.
        m_combobox.Visible = False
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        Try
            Dim pGxDataset As IGxDataset
            Dim pGxFilter As IGxObjectFilter

            ' This filter accepts any dataset, and the type check below keeps only feature classes
            ' and raster datasets.
            pGxFilter = New GxFilterDatasets
            m_pGxDialog = New GxDialog
            m_pGxDialog.ObjectFilter = pGxFilter

            Dim pEnumGxObject As IEnumGxObject

            m_pGxDialog.DoModalOpen(Me.Handle, pEnumGxObject)
            pGxDataset = pEnumGxObject.Next
            If pGxDataset IsNot Nothing Then
                Dim pDataset As IDataset = pGxDataset.Dataset
                If TypeOf pDataset Is IFeatureClass Or TypeOf pDataset Is IRasterDataset Then
                    Dim workspaceStr As String = pGxDataset.DatasetName.WorkspaceName.PathName
                    Dim datasetStr As String = pGxDataset.DatasetName.Name
                    If TypeOf pGxDataset.Dataset Is IRasterDataset Then
                        Dim selectedInfor As String = ""
                        Dim pRasterDataset As IRasterDataset = pDataset
                        Dim pGeoDataset As IGeoDataset = pRasterDataset.CreateDefaultRaster
                        ' The mean cell size is copied into the cell size box only when
                        ' GetMeanCellSize leaves selectedInfor empty. Otherwise the box keeps its
                        ' text.
                        Dim CellSize As Double = RasterHelper.GetMeanCellSize(pGeoDataset, selectedInfor)
                        If selectedInfor = "" Then
                            txtCellsize.Text = CStr(CellSize)
                        End If

                    ElseIf pGxDataset.Dataset.Workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                        Dim pfc As IFeatureClass = pGxDataset.Dataset
                        If TypeOf pfc Is ICoverageFeatureClass = False Then
                            datasetStr = pGxDataset.DatasetName.Name & ".shp"
                        End If
                    End If
                    ' Both rasters and feature classes become the reference dataset path.
                    txtRefRaster.Text = workspaceStr & "\" & datasetStr
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' The path is AppPath, then helpFileName, then m_helptopic. Its "::/" part selects a page
        ' inside the compiled help file.
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath + ApConfig.helpFileName + m_helptopic, "", "")
    End Sub
End Class
