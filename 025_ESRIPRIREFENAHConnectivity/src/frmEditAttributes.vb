' Builds an editable two-column grid of attribute names and values for one HEP feature, from
' shared fields the caller sets before showing the form. The Load handler reads each ApField's
' AdditionalParams to decide where the value comes from, whether the row is read-only, and whether
' it takes its value from a coded-value domain. Clicking a domain row calls PopulateComboBox,
' which fills and positions one shared ComboBox over the value cell. The ComboBox writes its text
' back to the row in m_currRowIndex when it validates. OK only hides the form, so the instance and
' its public m_attributesTable stay alive.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApHydro.Common
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.GDBHelper
Imports ESRI.ArcGIS.esriSystem

Public Class frmEditAttributes

    ''' <summary>
    ''' The Shared fields below are read by the Load handler and by PopulateComboBox, so they must
    ''' be set before the form loads. Because they are Shared, every instance of the form sees the
    ''' same values.
    ''' </summary>
    Public Shared m_apFields As ApFields
    Public Shared m_map As IMap
    Public Shared m_upstream As Boolean
    Public Shared m_hepApLayer As ApLayer
    Public Shared m_elevation As Double
    ''' <summary>
    ''' Declared without a type, so it can hold a number or DBNull. It is recomputed only on
    ''' upstream loads; otherwise it keeps whatever an earlier load left in it.
    ''' </summary>
    Public Shared m_subelementIndexCount
    Public Shared m_selectedFeature As IFeature
    Public Shared m_hydroID As Int64
    Public Shared m_usFeature As IFeature
    Public Shared m_dsFeature As IFeature
    Public Shared m_hepLineFeature As IFeature
    Public Shared m_objectClass As IObjectClass

    ''' <summary>
    ''' One ComboBox is reused for every domain row; it is moved over whichever value cell was
    ''' clicked.
    ''' </summary>
    Private WithEvents m_combobox As New ComboBox
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

    Public m_attributesTable As DataTable

    Private WithEvents m_dataSet As DataSet
    ''' <summary>
    ''' Row indices whose value is picked from a coded-value domain; key and value are the same
    ''' index. Only rows listed here open the ComboBox.
    ''' </summary>
    Private m_comboHash As New Hashtable
    ''' <summary>
    ''' Row that the ComboBox currently edits; the Validating handler writes its text into column 1
    ''' of this row.
    ''' </summary>
    Private m_currRowIndex As Int64

    ''' <summary>
    ''' Grid row holding the SubElementType value; PointType domains are looked up under the subtype
    ''' named in that row.
    ''' </summary>
    Private m_subtypeRowNumber As Int64
    Private m_pointtypeRowNumber As Int64
    Dim m_helptopic As String = "::/ARCHYDRO_rtf/Create_HEP"
    ''' <summary>
    ''' Maps a row index, stored as a string, to a workspace domain name for Domain rows whose field
    ''' has no domain of its own.
    ''' </summary>
    Private m_domainHash As New Hashtable

    ''' <summary>
    ''' Any exception is swallowed, so a failed lookup just leaves the ComboBox hidden. The ComboBox
    ''' becomes visible only after population, because selecting an item fires TextChanged, which
    ''' hides it.
    ''' </summary>
    Private Sub dgrdFeatures_CellMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgrdFeatures.CellMouseClick
        Try
            Dim dgrdFeaturesTemp As DataGridView = CType(sender, DataGridView)
            m_currRowIndex = dgrdFeaturesTemp.CurrentRow.Index

            If m_comboHash.Contains(dgrdFeatures.CurrentCell.RowIndex) Then
                If PopulateComboBox(dgrdFeaturesTemp.CurrentRow.Index) Then
                    If m_combobox.Items.Count > 0 Then
                        m_combobox.Visible = True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True even when no domain is found; the list is then empty and the caller keeps the
    ''' ComboBox hidden. Returns False only on an exception.
    ''' </summary>
    Private Function PopulateComboBox(ByVal rowIndex As Int64) As Boolean
        Dim workspaceDomain As IWorkspaceDomains = Nothing
        Try
            If m_combobox IsNot Nothing Then
                m_combobox.Items.Clear()
            End If

            Dim dgrdViewRow As DataGridViewRow = dgrdFeatures.Rows(rowIndex)

            Dim codedValDomain As ICodedValueDomain
            ' The point-type row's domain depends on the chosen subtype, so it is resolved through
            ' ISubtypes rather than from the field.
            If TypeOf m_objectClass Is IFeatureClass AndAlso rowIndex = m_pointtypeRowNumber Then
                Dim subtypes As Esri.ArcGIS.Geodatabase.ISubtypes = CType(m_objectClass, Esri.ArcGIS.Geodatabase.ISubtypes)

                Dim subtypeName As String = Nothing
                ' For the point-type row of a feature class the list comes from the point-type
                ' field's domain under the current subtype.
                Dim subtypeCode As Int64 = ReturnSubTypeCode(subtypes, m_attributesTable.Rows(m_subtypeRowNumber)("ATTRIBUTE VALUE"), subtypeName)
                codedValDomain = CType(subtypes.Domain(subtypeCode, m_attributesTable.Rows(m_pointtypeRowNumber)("ATTRIBUTE NAME")), ICodedValueDomain)
            Else
                ' Other rows locate their field by the attribute name shown in column 0.
                Dim fieldIndex As Int64 = m_objectClass.Fields.FindField(CType(dgrdViewRow.Cells(0).Value, String))
                codedValDomain = CType(m_objectClass.Fields.Field(fieldIndex).Domain, ICodedValueDomain)
            End If

            Dim domainKey As String

            ' Rows that the Load handler registered in m_domainHash get their list from a
            ' workspace-level domain looked up by name.
            If codedValDomain Is Nothing Then
                domainKey = ApConfigBasic.HashtableGetString(m_domainHash, CStr(rowIndex), "")
                If domainKey <> "" Then
                    Dim workSpace As IFeatureWorkspace = CType(CType(m_objectClass, Esri.ArcGIS.Geodatabase.IDataset).Workspace, IFeatureWorkspace)

                    workspaceDomain = CType(workSpace, IWorkspaceDomains)
                    codedValDomain = workspaceDomain.DomainByName(domainKey)
                End If
            End If

            If Not codedValDomain Is Nothing Then
                Dim i As Integer
                For i = 0 To codedValDomain.CodeCount - 1
                    m_combobox.Items.Add(codedValDomain.Name(i))
                Next i

                ' A cell text that is not in the list, including an empty or null cell, falls back
                ' to the first coded name.
                Dim currentIndex As Integer = m_combobox.Items.IndexOf(Convert.ToString(dgrdViewRow.Cells(1).Value))
                If currentIndex < 0 Then currentIndex = 0
                m_combobox.SelectedIndex = currentIndex

                ' The ComboBox is a child of the grid, so the cell rectangle's grid-relative
                ' coordinates place it directly over the value cell.
                m_combobox.Left = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Left
                m_combobox.Top = dgrdFeatures.GetCellDisplayRectangle(1, rowIndex, False).Top
                m_combobox.SelectedIndex = currentIndex
                m_combobox.Width = dgrdFeatures.Columns(1).Width
                ' Opening the dropdown writes the selected coded name to the cell.
                dgrdViewRow.Cells(1).Value = m_combobox.Text
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not workspaceDomain Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspaceDomain)
                workspaceDomain = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Builds one table row per ApField in m_apFields.Values order. Any exception, including
    ''' malformed AdditionalParams or an empty field list, is shown in a message box and stops the
    ''' rest of the setup.
    ''' </summary>
    Private Sub frmFeaturesToRaster_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cursor As ICursor = Nothing
        Dim workspace As IWorkspace = Nothing
        Dim rowIndexCount As Integer = 0
        Dim editCellDictionary As Hashtable = New Hashtable
        Try
            ' This feature class is used only for the sub-element index query; domain lookups use
            ' the Shared m_objectClass instead.
            Dim objectClass As IFeatureClass = CType(m_hepApLayer.pLayer, IFeatureLayer).FeatureClass
            workspace = CType(objectClass, IDataset).Workspace
            Dim workspaceDomain As IWorkspaceDomains2 = CType(workspace, IWorkspaceDomains2)

            m_dataSet = New DataSet("FormDataSet")

            m_attributesTable = New DataTable("HEPRows")
            m_attributesTable.Columns.Add("ATTRIBUTE NAME")
            m_attributesTable.Columns.Add("ATTRIBUTE VALUE")
            m_dataSet.Tables.Add(m_attributesTable)

            For Each apField As ApField In m_apFields.Values
                Dim attributeRow As DataRow = m_attributesTable.NewRow

                attributeRow("ATTRIBUTE NAME") = apField.Name

                ' AdditionalParams must contain at least three semicolon-separated key=value
                ' entries, and only the text after the first '=' is used. For example,
                ' "A=Domain;B=FType;C=False" gives value type "Domain", source field "FType" and
                ' read-only flag "False".
                Dim paramList As String() = apField.AdditionalParams.Split(";"c)
                Dim valueType As String = ((paramList(0)).Split("="c))(1)
                Dim sourceFieldName As String = ((paramList(1)).Split("="c))(1)

                If valueType = "Selection" Then
                    If Not m_selectedFeature Is Nothing Then
                        Dim index As Int64 = m_selectedFeature.Fields.FindField(sourceFieldName)
                        If index <> -1 Then
                            attributeRow("ATTRIBUTE VALUE") = m_selectedFeature.Value(index)
                        End If

                        ' A junction id only applies to a point selection and a hydro edge id only
                        ' to a polyline selection; any other geometry gets the literal text
                        ' "Null".
                        If apField.TagName = "JUNCTIONID" Then
                            If m_selectedFeature.Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                                attributeRow("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If

                        If apField.TagName = "HYDROEDGEID" Then
                            If m_selectedFeature.Shape.GeometryType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                                attributeRow("ATTRIBUTE VALUE") = "Null"
                            End If
                        End If
                    End If

                ElseIf valueType = "SubElementType" Then
                    attributeRow("ATTRIBUTE VALUE") = ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text
                    ' PointType rows read the subtype row recorded here, so this field has to come
                    ' earlier in m_apFields. If it does not, m_subtypeRowNumber still holds its
                    ' previous value (0 on a new form).
                    m_subtypeRowNumber = rowIndexCount
                ElseIf valueType = "PointType" Then
                    ' Pipe, barrel and weir elements get a fixed point type; any other element
                    ' gets a domain-driven, editable point type that defaults to the first coded
                    ' name.
                    If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or _
                        StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then

                        If m_upstream = True Then
                            attributeRow("ATTRIBUTE VALUE") = "Upstream Invert of Culvert"
                        Else
                            attributeRow("ATTRIBUTE VALUE") = "Downstream Invert of Culvert"
                        End If

                    ElseIf StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then
                        attributeRow("ATTRIBUTE VALUE") = "Weir Crest"
                    Else
                        m_comboHash.Add(rowIndexCount, rowIndexCount)
                        m_pointtypeRowNumber = rowIndexCount

                        If TypeOf m_objectClass Is IFeatureClass Then
                            Dim subtypes As Esri.ArcGIS.Geodatabase.ISubtypes = CType(m_objectClass, Esri.ArcGIS.Geodatabase.ISubtypes)

                            Dim subtypeName As String = Nothing
                            Dim subtypeCode As Int64 = ReturnSubTypeCode(subtypes, m_attributesTable.Rows(m_subtypeRowNumber)("ATTRIBUTE VALUE"), subtypeName)
                            Dim codedValDomain = CType(subtypes.Domain(subtypeCode, apField.Name), ICodedValueDomain)

                            If Not codedValDomain Is Nothing Then
                                attributeRow("ATTRIBUTE VALUE") = codedValDomain.Name(0)
                            End If
                        End If
                    End If

                ElseIf valueType = "Max" Then
                    ' The next sub-element index is the highest SUBELEMENT_INDEX_CNT among
                    ' features sharing the selected feature's HYDROCODE, plus one. For example,
                    ' existing indices 1, 2 and 3 give 4, and no matching feature gives 1.
                    Dim huc12ApField As ApField = m_hepApLayer.Fields.GetApFieldByTagName("HYDROCODE")
                    Dim subElementIndexCntApField As ApField = m_hepApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")

                    Dim huc12FieldValue = m_selectedFeature.Value(m_selectedFeature.Fields.FindField(huc12ApField.Name))
                    If Not IsDBNull(huc12FieldValue) Then
                        If m_upstream = True Then
                            Dim queryFilter As IQueryFilter
                            Dim tableSortClass As ITableSort = New TableSortClass

                            tableSortClass.Fields = subElementIndexCntApField.Name
                            tableSortClass.Ascending(subElementIndexCntApField.Name) = False

                            queryFilter = New QueryFilterClass
                            ' Single quotes in the code value are doubled so the value stays one
                            ' string literal in the where clause.
                            queryFilter.WhereClause = huc12ApField.Name & " = '" & CStr(huc12FieldValue).Replace("'", "''") & "'"

                            tableSortClass.QueryFilter = queryFilter
                            tableSortClass.Table = objectClass
                            tableSortClass.Sort(Nothing)

                            cursor = tableSortClass.Rows
                            Dim feature As IFeature = cursor.NextRow
                            If Not feature Is Nothing Then
                                m_subelementIndexCount = feature.Value(feature.Fields.FindField(subElementIndexCntApField.Name))

                                ' A null maximum stays DBNull, and the row is then left without a
                                ' value.
                                If Not IsDBNull(m_subelementIndexCount) Then
                                    m_subelementIndexCount += 1
                                End If
                            Else
                                m_subelementIndexCount = 1
                            End If

                            If Not cursor Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                                cursor = Nothing
                            End If
                        End If

                        If Not IsDBNull(m_subelementIndexCount) Then
                            attributeRow("ATTRIBUTE VALUE") = m_subelementIndexCount
                        End If
                    End If

                ElseIf valueType = "RawDEM" Then
                    attributeRow("ATTRIBUTE VALUE") = m_elevation
                ElseIf valueType = "HydroID" Then
                    attributeRow("ATTRIBUTE VALUE") = m_hydroID
                ElseIf valueType = "Domain" Then
                    ' A field-level coded domain is used first; otherwise ApField.DomainName is
                    ' resolved in the workspace and remembered in m_domainHash so PopulateComboBox
                    ' can find it again.
                    Dim domainFieldIndex As Int64 = m_objectClass.Fields.FindField(sourceFieldName)
                    Dim codedValDomain = CType(m_objectClass.Fields.Field(domainFieldIndex).Domain, ICodedValueDomain)

                    If Not codedValDomain Is Nothing Then
                        attributeRow("ATTRIBUTE VALUE") = codedValDomain.Name(0)
                        m_comboHash.Add(rowIndexCount, rowIndexCount)
                    Else
                        Dim domainName As String = apField.DomainName
                        If domainName <> "" Then
                            codedValDomain = CType(workspaceDomain.DomainByName(domainName), ICodedValueDomain)
                            If Not codedValDomain Is Nothing Then
                                attributeRow("ATTRIBUTE VALUE") = codedValDomain.Name(0)
                                m_comboHash.Add(rowIndexCount, rowIndexCount)
                                ApConfigBasic.HashtableAddValue(m_domainHash, CStr(rowIndexCount), domainName, True)
                            End If
                        End If

                    End If
                ElseIf valueType = "USHEP" Or valueType = "HEP" Then
                    If Not m_usFeature Is Nothing Then
                        Dim hepFieldIndex As Int64 = m_usFeature.Fields.FindField(sourceFieldName)
                        If hepFieldIndex <> -1 Then
                            attributeRow("ATTRIBUTE VALUE") = m_usFeature.Value(hepFieldIndex)
                        End If
                    End If

                ElseIf valueType = "DSHEP" Then
                    If Not m_dsFeature Is Nothing Then
                        Dim hepFieldIndex As Int64 = m_dsFeature.Fields.FindField(sourceFieldName)
                        If hepFieldIndex <> -1 Then
                            attributeRow("ATTRIBUTE VALUE") = m_dsFeature.Value(hepFieldIndex)
                        End If
                    End If
                ElseIf valueType = "HEPLine" Then
                    ' The length field name is tried in both spellings, SHAPE_LENGTH and
                    ' SHAPE.LEN, so either naming resolves.
                    Dim lineFieldIndex As Int64 = m_hepLineFeature.Fields.FindField(sourceFieldName)
                    If lineFieldIndex = -1 Then
                        Select Case Trim(UCase(sourceFieldName))
                            Case "SHAPE_LENGTH"
                                lineFieldIndex = m_hepLineFeature.Fields.FindField("SHAPE.LEN")
                            Case "SHAPE.LEN"
                                lineFieldIndex = m_hepLineFeature.Fields.FindField("SHAPE_LENGTH")
                        End Select
                    End If

                    If lineFieldIndex <> -1 Then
                        If Not m_hepLineFeature Is Nothing Then
                            Dim featureValue = m_hepLineFeature.Value(lineFieldIndex)

                            ' Only non-integer numbers are rounded, to the ApField's Decimals. For
                            ' example, 12.3456 with 2 decimals becomes 12.35, while 12.0 stays 12.
                            If IsNumeric(featureValue) Then
                                If Int(featureValue) <> CDbl(featureValue) Then
                                    featureValue = Math.Round(CDbl(featureValue), apField.Decimals)
                                End If
                            End If

                            attributeRow("ATTRIBUTE VALUE") = featureValue
                        End If
                    End If
                End If

                Dim isReadOnly As String = ((paramList(2)).Split("="c))(1)

                m_attributesTable.Rows.Add(attributeRow)
                ' Committing each row marks it unchanged, so later grid edits are the only changes
                ' the table records.
                m_attributesTable.AcceptChanges()
                dgrdFeatures.Refresh()

                ' A read-only PointType row is locked only for pipe, barrel and weir, whose value
                ' is fixed; other point types stay editable through the ComboBox.
                If isReadOnly = "True" Then
                    If valueType = "PointType" Then
                        If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or _
                            StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Or _
                        StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then

                            editCellDictionary.Add(rowIndexCount, True)
                        Else
                            editCellDictionary.Add(rowIndexCount, False)
                        End If
                    Else
                        editCellDictionary.Add(rowIndexCount, True)
                    End If
                Else
                    editCellDictionary.Add(rowIndexCount, False)
                End If

                rowIndexCount += 1
            Next

            m_combobox.Name = "Field"
            ' Hide the combo box.
            m_combobox.Visible = False
            m_combobox.DropDownStyle = ComboBoxStyle.DropDownList
            m_combobox.CausesValidation = True
            ' Adding the ComboBox to the grid's controls makes it float over the cells and be
            ' positioned in grid coordinates.
            dgrdFeatures.Controls.Add(m_combobox)

            Dim dataView As DataView = New DataView(m_dataSet.Tables("HEPRows"))
            ' Blocking add and delete keeps exactly one grid row per field, so grid row indices
            ' match the table row indices stored in the hashtables.
            dataView.AllowDelete = False
            dataView.AllowNew = False
            dgrdFeatures.DataSource = dataView

            dgrdFeatures.Columns("ATTRIBUTE NAME").Width = 250
            dgrdFeatures.Columns("ATTRIBUTE VALUE").Width = 250

            Dim colorIndex As Integer
            ' Read-only flags are applied only after the DataSource is bound, because the grid
            ' rows do not exist before that.
            For colorIndex = 0 To editCellDictionary.Count - 1
                Dim readOnlyValue As String = CStr(editCellDictionary.Item(colorIndex))
                dgrdFeatures.Rows.Item(colorIndex).ReadOnly = CBool(readOnlyValue)
                If CBool(readOnlyValue) Then
                    dgrdFeatures.Rows.Item(colorIndex).Cells(1).Style.BackColor = Color.LightGray
                End If
            Next

            ' The grid is sized at 30 pixels per row and the form 125 pixels taller. For example,
            ' 8 rows give a 240-pixel grid and a 365-pixel form.
            dgrdFeatures.CurrentCell = dgrdFeatures.Rows.Item(rowIndexCount - 1).Cells(1)
            dgrdFeatures.Height = rowIndexCount * 30
            Me.Height = dgrdFeatures.Height + 125
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The cursor is normally released inside the loop; this handles an exception thrown
            ' before that point. The workspace taken from the feature class is released here as
            ' well.
            If Not cursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If Not workspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspace)
                workspace = Nothing
            End If
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears both form references held in ApConfigLANVANEX before closing.
        ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = Nothing
        ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = Nothing
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Hides rather than closes, keeping the instance and its attribute table alive.
        Me.Hide()
    End Sub

    Private Sub m_combobox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_combobox.TextChanged
        ' Any change of selection hides the ComboBox; CellMouseClick shows it again only after
        ' PopulateComboBox has finished setting the selection.
        m_combobox.Visible = False
    End Sub

    Private Sub m_combobox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles m_combobox.Validating
        Try
            ' Errors are ignored, for example when m_currRowIndex no longer names a grid row.
            dgrdFeatures.Rows(m_currRowIndex).Cells(1).Value = m_combobox.Text
            m_combobox.Visible = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub dgrdFeatures_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgrdFeatures.Scroll
        ' The ComboBox sits at the cell's position from the moment it was shown, so it is hidden
        ' when the grid scrolls away from that position.
        m_combobox.Visible = False
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' Opens the topic in m_helptopic from the help file under the application path.
        ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath & ApConfigLANVANEX.helpFileName, m_helptopic, "")
    End Sub
End Class
