' Shows, in a docked window, the selected features of the layer picked in the HEP layers list. It
' also shows the features related to them by hydrocode in up to two related layers and the
' matching rows of subelement tables, then deletes the rows left flagged. LoadDataGrids fills four
' grids and records in member hashtables which feature class or table backs each grid, calling
' CheckSubElementTables for each hydraulic element point feature to find and open the subelement
' tables its subtype points to. btnDelete_Click reads those hashtables and grids, deletes
' selected-layer rows, then related-layer rows, then subelement rows, and finally clears all state
' and hides the window, so LoadDataGrids must run again before another delete. Clicking a row
' header flashes that feature on the map.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem.EngineInitializer
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Grid rows follow a fixed layout: column 0 holds a flag that btnDelete_Click compares with "1",
''' column 1 the object ID, and later columns the configured attribute values as text. The
''' subelement grid differs: its column 1 names the source table and its OID sits in column 2.
''' </summary>
Public Class frmDeleteHEPs

    ''' <summary>
    ''' Application handle; FlashFeature reaches the map document through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Host dock window, hidden by Cancel and at the end of every delete attempt.
    ''' </summary>
    Private m_windock As IDockableWindow
    ''' <summary>
    ''' Maps a grid's Name to the feature class whose rows it shows; read by the delete and flash
    ''' handlers and cleared after a delete.
    ''' </summary>
    Private m_htDataGridViewLayer As Hashtable
    ''' <summary>
    ''' Maps the numbers 1 and 2 to the two related-layer grids, in the order related layers are met
    ''' in the configuration.
    ''' </summary>
    Private m_htDataGridViewRel As Hashtable
    ''' <summary>
    ''' Maps each subelement table name to its opened table; CheckSubElementTables fills it so each
    ''' table is opened once per load.
    ''' </summary>
    Private m_htSubElemTable As Hashtable
    ''' <summary>
    ''' Selection of the chosen layer, kept so the deleted object IDs can be taken out of it after
    ''' the delete.
    ''' </summary>
    Dim m_featureSelection As IFeatureSelection

    ''' <summary>
    ''' Takes the application from the program manager and keeps the dock window; any exception is
    ''' swallowed, leaving the fields as they were.
    ''' </summary>
    Public Sub init(ByVal pApprogmrgr As ApProgworkMgr, _
                    ByVal pwindock As IDockableWindow)
        Try
            m_app = pApprogmrgr.pApp
            m_windock = pwindock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every grid from the current selection. errorCode and exMessage are written only on
    ''' failure (20001 for an empty selection, 20003 otherwise), so the caller must pass errorCode
    ''' as 0; a nonzero value would end the load after the first CheckSubElementTables call.
    ''' apLayersXML holds the configured layers and apLayers the live map layers; apLayersXML is
    ''' ByRef and is replaced with the subelement configuration near the end.
    ''' </summary>
    Public Sub LoadDataGrids(ByRef apLayersXML As ApLayers, _
                             ByRef apLayers As ApLayers, _
                             ByRef errorCode As Integer, _
                             ByRef exMessage As String)

        Dim numOfTables As Integer
        Dim included As Boolean = False
        Dim pGeoLayerName As String
        Dim pApLayer As ApLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pApFieldIndex As Integer
        Dim pSelectionCount As Long
        Dim pFeatureSelection As IFeatureSelection
        Dim pSelectionSet As ISelectionSet
        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pApFieldSelLayer As ApField
        Dim pIndex As Integer
        Dim hydrocode As String
        Dim strFeatures As String
        Dim quote As String = "'"
        Dim pQueryFilterRel As IQueryFilter
        Dim pRelQfeatureCursor As IFeatureCursor = Nothing
        Dim pRelQfeature As IFeature
        Dim pSubElementTypeNode As XmlNode
        Dim DbSchema As String = Nothing
        Dim pApLayerSubElem As ApLayer = Nothing
        Dim layerName As String
        Dim pTable As ITable
        Dim pSubElemHydrocodeFieldName As String
        Dim pWKSPACE As IWorkspace = Nothing
        Dim htSubElemHydroCodeFieldName As Hashtable
        Dim htSubTypeNames As New Hashtable
        Dim relatedFeatureCount As Integer
        Dim pQueryFilter As IQueryFilter
        Dim pSubtypes As ISubtypes = Nothing
        Dim iSubElemSubElementTypeFieldIndex As Integer = 0
        Dim pApLayerSubElemXML As ApLayers = Nothing
        Dim pApFieldSubElem As ApField
        Dim pHastableSubElemOIDs As Hashtable = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow
        Dim tmpApLayer As ApLayer
        Dim pApLayerRelated As ApLayer
        Dim pFeatureClassRel As IFeatureClass
        Dim featureCount As Integer
        Dim pApFieldRelTable As ApField
        Dim pDataGridViewRelLayer As DataGridView
        Dim pDictLabelRel As Hashtable
        Dim pApFieldsSelLayer As Integer
        Dim pApFieldsRelLayer As Integer
        Dim pApLayersSelLayer As ApLayer
        Dim column As Integer
        Dim pDictColumnIdxTableIdx As Hashtable
        Dim pApLayersHashTable As Hashtable
        Dim pDictCounter As Integer
        Dim rowProps() As Object
        Dim tmpValue As Object
        Dim pApFieldRelLayer As ApField
        Dim rowPropsRel() As Object
        Dim valuePropsRel As Object

        Try
            ' Rows from an earlier load are cleared so their flags and OIDs cannot reach the
            ' delete handler.
            Me.DataGridViewSelLayer.Rows.Clear()
            Me.DataGridViewRelLayer1.Rows.Clear()
            Me.DataGridViewRelLayer2.Rows.Clear()
            Me.DataGridViewSubElem.Rows.Clear()

            ' The related and subelement grids stay hidden unless later steps find something to
            ' show in them.
            Me.DataGridViewRelLayer1.Hide()
            Me.DataGridViewRelLayer2.Hide()
            Me.DataGridViewSubElem.Hide()

            Me.lblRelLayer1.Hide()
            Me.lblRelLayer2.Hide()
            Me.lblSubElementTables.Hide()


            ' New tables for this load; the delete and flash handlers depend on them matching the
            ' grids filled below.
            m_htDataGridViewLayer = New Hashtable
            m_htSubElemTable = New Hashtable
            Me.lblSelectedLayer.Text = ""
            Me.lblRelLayer1.Text = ""
            Me.lblRelLayer2.Text = ""
            Me.lblSubElementTables.Text = "Related SubElements"

            htSubTypeNames = New Hashtable
            htSubElemHydroCodeFieldName = New Hashtable

            ' included becomes true only when the configured layers contain
            ' HYDRAULIC_ELEMENT_POINT, and it gates all subelement work below.
            If Not apLayersXML Is Nothing Then
                numOfTables = apLayersXML.Count
                If Not (apLayersXML.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT") Is Nothing) Then
                    numOfTables += 1
                    included = True
                End If
            End If

            m_htDataGridViewRel = New Hashtable
            pDictLabelRel = New Hashtable

            ' Related grids and labels are picked by a running counter, so only two related layers
            ' can be given a grid.
            ApConfigBasic.HashtableAddValue(m_htDataGridViewRel, 1, Me.DataGridViewRelLayer1, False)
            ApConfigBasic.HashtableAddValue(m_htDataGridViewRel, 2, Me.DataGridViewRelLayer2, False)

            ApConfigBasic.HashtableAddValue(pDictLabelRel, 1, Me.lblRelLayer1, False)
            ApConfigBasic.HashtableAddValue(pDictLabelRel, 2, Me.lblRelLayer2, False)

            ' The layer to delete from is the one picked in the HEP layers combo box, matched to a
            ' live layer by its description.
            pGeoLayerName = ApConfigLANVANEX.FRM_HEPLAYERSLIST.cboHEPLayers.Text

            pApLayer = apLayers.GetApLayerByDesc(pGeoLayerName)

            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the live feature class before the HYDROCODE
            ' index is read.
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            pApFieldIndex = pApLayer.Fields.GetApFieldByTagName("HYDROCODE").index

            pFeatureSelection = pFeatureLayer
            pSelectionSet = pFeatureSelection.SelectionSet
            pSelectionCount = pSelectionSet.Count

            If pSelectionCount = 0 Then
                exMessage = "There are no selected features in the active layer " & pApLayer.Name & "."
                errorCode = 20001
                Exit Sub
            End If

            ' Kept only after the selection is known to be non-empty; btnDelete_Click later
            ' removes deleted OIDs from it.
            m_featureSelection = pFeatureSelection

            ApConfigBasic.HashtableAddValue(m_htDataGridViewLayer, Me.DataGridViewSelLayer.Name, pFeatureClass, False)
            ' Label shows the class alias and the selection count, for example "... - 3 selected
            ' feature(s)".
            lblSelectedLayer.Text = pFeatureClass.AliasName & " - " & pSelectionCount & " selected feature(s)"

            ' The grid's current column count is compared with the field count that apLayersXML
            ' configures for the same layer; the grid needs that count plus 2 for the flag and OID
            ' columns.
            pApFieldsSelLayer = Me.DataGridViewSelLayer.ColumnCount()
            pApLayersSelLayer = apLayersXML.GetApLayerByDesc(pGeoLayerName)
            pApFieldsRelLayer = pApLayersSelLayer.Fields.Count

            ' merge the columns in DataViewGrid columns
            ' with the number of fields in the apLayer according
            ' to the configLayers.xml

            If pApFieldsSelLayer > pApFieldsRelLayer + 2 Then

                ' Surplus columns are removed from the end: with 5 columns and 2 fields, 4 are
                ' needed, so column 1 removes index 4.
                For column = 1 To pApFieldsSelLayer - (pApFieldsRelLayer + 2)
                    Me.DataGridViewSelLayer.Columns.RemoveAt(pApFieldsSelLayer - column)
                Next column

            ElseIf pApFieldsSelLayer < pApFieldsRelLayer + 2 Then

                ' Missing columns are appended: with 3 columns and 4 fields, 6 are needed, so
                ' columns 3, 4 and 5 are added.
                For column = pApFieldsSelLayer To pApFieldsRelLayer + 1
                    Me.DataGridViewSelLayer.Columns.Add("column" + CStr(column) + "_selLayer", "column" + CStr(column) + "_selLayer")
                Next column

            End If

            ' Maps each grid column to a field index in the live feature class, so each row fill
            ' reads the right attribute.
            pDictColumnIdxTableIdx = New Hashtable
            pApLayersHashTable = New Hashtable
            ' Fill the values of attributes in DataGridViewSelLayer
            column = 2
            ' Configured fields fill columns from 2 in order; with HYDROCODE then NAME, column 2
            ' maps to HYDROCODE's index and column 3 to NAME's, and their Desc becomes the header.
            For Each pApFieldSelLayer In pApLayersSelLayer.Fields.Values
                pIndex = pApLayer.Fields.GetApFieldByTagName(pApFieldSelLayer.TagName).index
                Me.DataGridViewSelLayer.Columns().Item(column).HeaderText = pApFieldSelLayer.Desc
                ApConfigBasic.HashtableAddValue(pDictColumnIdxTableIdx, column, pIndex, False)

                column = column + 1

                If Not pApFieldSelLayer.ApLayers Is Nothing Then
                    ApConfigBasic.HashtableAddValue(pApLayersHashTable, pApFieldSelLayer.TagName, pIndex, False)
                End If

            Next

            If included Then ' If "HYDRAULIC_ELEMENT_POINT" table is in the geodatabase
                ' Subelement setup only applies when the chosen layer is itself the hydraulic
                ' element point layer.
                If Trim(UCase(pApLayer.TagName)) = "HYDRAULIC_ELEMENT_POINT" Then
                    ' The feature class serves as its own subtypes source, so
                    ' CheckSubElementTables can turn subtype codes into names.
                    pSubtypes = pFeatureClass
                    iSubElemSubElementTypeFieldIndex = pApLayer.Fields.GetApFieldByTagName("SUBELEMENT_TYPE").index
                    ' The workspace is where subelement tables are opened later; DbSchema starts
                    ' empty, so local workspaces open tables by bare name.
                    pWKSPACE = CType(pFeatureClass, IDataset).Workspace
                    DbSchema = ""

                    ' Fix of bug 5379. This piece of code is repeated because the ApFw searchs for the params node
                    ' to read the configuration of subelement tables for deleting only by layer name without the
                    ' dataset name.
                    If pWKSPACE.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                        ' Fills DbSchema from the layer name split on "."; a trailing dot is added
                        ' so the value can be put directly in front of subelement table names when
                        ' they are opened.
                        ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pApLayer.Name, ".", DbSchema)
                        If DbSchema <> "" Then
                            DbSchema += "."
                        End If
                    End If

                    ' Reads the HEPDataEntry ApLayers configuration that lists the subelement
                    ' tables; without it the load stops with code 20003.
                    pSubElementTypeNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "", "")
                    If pSubElementTypeNode Is Nothing Then
                        exMessage = "HEPDataEntry/ApLayers Node not defined!"
                        errorCode = 20003
                        Exit Sub
                    End If

                    ' Configured subelement layers keyed by tag name, which CheckSubElementTables
                    ' matches against each subtype's table name.
                    pApLayerSubElemXML = ApConfigWork.apProgMgr.GetApLayers(pSubElementTypeNode, "TagName")

                End If
            End If

            strFeatures = ""

            ' Searches the whole selection set with no filter and no cursor recycling.
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature

            While Not pFeature Is Nothing

                ' Concatenating with an empty string turns a null HYDROCODE into an empty string;
                ' single quotes are then doubled, so O'Neil enters the list as 'O''Neil'.
                hydrocode = "" & pFeature.Value(pApFieldIndex)
                hydrocode = Replace(hydrocode, "'", "''")

                ' Builds the IN list used for related layers and subelement tables: hydrocodes A1
                ' and B2 give ('A1','B2') once the closing parenthesis is added after the loop.
                If strFeatures = "" Then
                    strFeatures = "(" & quote & hydrocode & quote
                Else
                    strFeatures = strFeatures & "," & quote & hydrocode & quote
                End If

                ' Column 0 starts as 1, so every row is flagged for deletion by default; column 1
                ' carries the OID used by the delete and flash handlers.
                ReDim rowProps(DataGridViewSelLayer.ColumnCount)
                rowProps.SetValue(1, 0)
                rowProps.SetValue(pFeature.OID, 1)

                ' Fill attributes in DataGridView
                For column = 2 To Me.DataGridViewSelLayer.ColumnCount - 1
                    tmpValue = ""

                    pIndex = ApConfigBasic.HashtableGetValue(pDictColumnIdxTableIdx, column, Nothing, True)
                    ' An index of -1 means the field was not found, and the cell is left as an
                    ' empty string.
                    If pIndex > -1 Then
                        tmpValue = "" & pFeature.Value(pIndex)
                    End If
                    rowProps.SetValue(tmpValue, column)
                Next
                Me.DataGridViewSelLayer.Rows.Add(rowProps)

                If included Then ' If "HYDRAULIC_ELEMENT_POINT" table is in the geodatabase
                    If Trim(UCase(pApLayer.TagName)) = "HYDRAULIC_ELEMENT_POINT" Then

                        ' Registers any subelement table used by this feature's subtype, opening
                        ' it once per load.
                        CheckSubElementTables(pFeature, pSubtypes, pApLayerSubElemXML, iSubElemSubElementTypeFieldIndex, _
                                            htSubTypeNames, htSubElemHydroCodeFieldName, pWKSPACE, DbSchema, _
                                            exMessage, errorCode)
                        If errorCode <> 0 Then
                            Exit Sub
                        End If
                    End If

                End If
                pFeature = pFeatureCursor.NextFeature
            End While

            ' The cursor is released as soon as the loop ends; the Finally block also releases it
            ' if an exception interrupts the loop.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' add closing parentheses for the array of related to selection features
            If strFeatures <> "" Then
                strFeatures = strFeatures & ")"
            End If

            ' Fill data values on Related Layers data grids and
            ' read linked subelement tables
            pDictCounter = 0
            ' Each configured field of the selected layer that carries its own ApLayers names
            ' related layers, which are joined on that field's tag name.
            For Each pApFieldSelLayer In pApLayersSelLayer.Fields.Values
                If Not pApFieldSelLayer.ApLayers Is Nothing Then
                    For Each tmpApLayer In pApFieldSelLayer.ApLayers.Values
                        pDictCounter = pDictCounter + 1

                        ' The related layer is found among the live layers by its configured tag
                        ' name, and its field indexes are refreshed the same way as the selected
                        ' layer's.
                        pApLayerRelated = apLayers.GetApLayerByTagName(tmpApLayer.TagName)
                        pFeatureClassRel = CType(pApLayerRelated.pLayer, IFeatureLayer).FeatureClass
                        pApLayerRelated.Fields.UpdateFieldsIndex(pFeatureClassRel)

                        ' The join field in the related layer is the one sharing the selected
                        ' field's tag name, giving a clause such as HYDROCODE in ('A1','B2').
                        pApFieldRelTable = pApLayerRelated.Fields.GetApFieldByTagName(pApFieldSelLayer.TagName)
                        pQueryFilterRel = New QueryFilter
                        pQueryFilterRel.WhereClause = pApFieldRelTable.Name & " in " & strFeatures

                        ' Matches are counted before any rows are read, so the label can show the
                        ' count.
                        featureCount = pFeatureClassRel.FeatureCount(pQueryFilterRel)

                        ' Counter 1 picks the first related grid and label, counter 2 the second.
                        pDataGridViewRelLayer = ApConfigBasic.HashtableGetValue(m_htDataGridViewRel, pDictCounter, Nothing, True)
                        pDataGridViewRelLayer.Show()
                        Dim pLabelRel As Label = ApConfigBasic.HashtableGetValue(pDictLabelRel, pDictCounter, Nothing, True)
                        pLabelRel.Text = pFeatureClassRel.AliasName & " - " & featureCount & " related feature(s)"
                        pLabelRel.Show()

                        ' Recording the grid's feature class lets the delete handler find which
                        ' class to delete from.
                        ApConfigBasic.HashtableAddValue(m_htDataGridViewLayer, pDataGridViewRelLayer.Name, pFeatureClassRel, False)

                        ' The same column sizing as for the selected grid, counted here from the
                        ' related layer's configured fields.
                        pApFieldsRelLayer = tmpApLayer.Fields.Count

                        pApFieldsSelLayer = pDataGridViewRelLayer.ColumnCount

                        ' merge the columns in DataViewGrid columns
                        ' with the number of fields in the apLayer according
                        ' to the configLayers.xml
                        If pApFieldsSelLayer > pApFieldsRelLayer + 2 Then
                            For column = 1 To (pApFieldsSelLayer - (pApFieldsRelLayer + 2))
                                pDataGridViewRelLayer.Columns.RemoveAt(pApFieldsSelLayer - column)
                            Next column
                        ElseIf pApFieldsSelLayer < pApFieldsRelLayer + 2 Then
                            For column = pApFieldsSelLayer To pApFieldsRelLayer + 1
                                pDataGridViewRelLayer.Columns.Add("column" + CStr(column) + "_relLayer" + CStr(pDictCounter), "column" + CStr(column) + "_relLayer" + CStr(pDictCounter))
                            Next column
                        End If

                        ' A new column map is made for this related layer, since its fields differ
                        ' from the selected layer's.
                        pDictColumnIdxTableIdx = New Hashtable

                        column = 2
                        For Each pApFieldRelLayer In tmpApLayer.Fields.Values
                            pIndex = pApLayerRelated.Fields.GetApFieldByTagName(pApFieldRelLayer.TagName).index
                            pDataGridViewRelLayer.Columns().Item(column).HeaderText = pApFieldRelLayer.Desc
                            ApConfigBasic.HashtableAddValue(pDictColumnIdxTableIdx, column, pIndex, False)
                            column = column + 1

                            If Not pApFieldRelLayer.ApLayers Is Nothing Then
                                ApConfigBasic.HashtableAddValue(pApLayersHashTable, pApFieldSelLayer.TagName, pIndex, False)
                            End If

                        Next

                        ' Rows are read and subelement checks made only when the related layer has
                        ' matches.
                        If featureCount > 0 Then

                            ' If "HYDRAULIC_ELEMENT_POINT" table is in the geodatabase
                            If included Then
                                ' When the related layer is the hydraulic element point layer, its
                                ' features also feed subelement discovery, using its own subtypes,
                                ' workspace and schema prefix.
                                If Trim(UCase(tmpApLayer.TagName)) = "HYDRAULIC_ELEMENT_POINT" Then
                                    pSubtypes = pFeatureClassRel
                                    iSubElemSubElementTypeFieldIndex = pApLayerRelated.Fields.GetApFieldByTagName("SUBELEMENT_TYPE").index
                                    pWKSPACE = CType(pFeatureClassRel, IDataset).Workspace
                                    DbSchema = ""

                                    ' Fix of bug 5379. This piece of code is repeated because the ApFw searchs for the params node
                                    ' to read the configuration of subelement tables for deleting only by layer name without the
                                    ' dataset name.
                                    If pWKSPACE.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                                        ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pApLayerRelated.Name, ".", DbSchema)
                                        If DbSchema <> "" Then
                                            DbSchema += "."
                                        End If
                                    End If

                                    pSubElementTypeNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "", "")
                                    If pSubElementTypeNode Is Nothing Then
                                        exMessage = "HEPDataEntry/ApLayers Node not defined!"
                                        errorCode = 20003
                                        Exit Sub
                                    End If

                                    pApLayerSubElemXML = ApConfigWork.apProgMgr.GetApLayers(pSubElementTypeNode, "TagName")

                                End If
                            End If

                            ' Uses the same filter as the count, so the rows shown match the
                            ' number in the label.
                            pRelQfeatureCursor = pFeatureClassRel.Search(pQueryFilterRel, False)
                            pRelQfeature = pRelQfeatureCursor.NextFeature

                            While Not pRelQfeature Is Nothing

                                ' Same row layout as the selected grid: flag 1 in column 0, OID in
                                ' column 1.
                                ReDim rowPropsRel(pDataGridViewRelLayer.ColumnCount)
                                rowPropsRel.SetValue(1, 0)
                                rowPropsRel.SetValue(pRelQfeature.OID, 1)

                                For column = 2 To pDataGridViewRelLayer.ColumnCount - 1

                                    valuePropsRel = ""

                                    pIndex = ApConfigBasic.HashtableGetValue(pDictColumnIdxTableIdx, column, Nothing, True)
                                    If pIndex > -1 Then
                                        valuePropsRel = "" & pRelQfeature.Value(pIndex)
                                    End If

                                    rowPropsRel.SetValue(valuePropsRel, column)
                                Next
                                pDataGridViewRelLayer.Rows.Add(rowPropsRel)

                                ' If "HYDRAULIC_ELEMENT_POINT" table is in the geodatabase
                                If included Then
                                    If Trim(UCase(tmpApLayer.TagName)) = "HYDRAULIC_ELEMENT_POINT" Then

                                        ' Subelement tables reached through related features go
                                        ' into the same member table as those found from the
                                        ' selected layer.
                                        CheckSubElementTables(pRelQfeature, pSubtypes, pApLayerSubElemXML, iSubElemSubElementTypeFieldIndex, _
                                                            htSubTypeNames, htSubElemHydroCodeFieldName, pWKSPACE, DbSchema, _
                                                            exMessage, errorCode)
                                        If errorCode <> 0 Then
                                            Exit Sub
                                        End If

                                    End If
                                End If

                                pRelQfeature = pRelQfeatureCursor.NextFeature
                            End While

                            ' Fix bug 6199: Release com object must be called here because the QueryFilter is preserved in a hash table
                            ' in ApFramework.
                            If Not pRelQfeatureCursor Is Nothing Then
                                Marshal.ReleaseComObject(pRelQfeatureCursor)
                                pRelQfeatureCursor = Nothing
                            End If

                        End If

                    Next

                End If

            Next

            ' The subelement grid is set up only when hydraulic element points are configured.
            If included Then
                ' Load apLayers for SUBELEMENTTABLE regardless of the call
                ' from HEPDataEntry command or DetachHEPs command.
                pSubElementTypeNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDelete", "ApLayers[@TagName='SUBELEMENTTABLE']", "", "")
                ' The caller's apLayersXML is replaced, through ByRef, by the HEPDelete subelement
                ' configuration.
                apLayersXML = ApConfigWork.apProgMgr.GetApLayers(pSubElementTypeNode, "TagName")

                ' Then work as just one SubElementTable is contained on apLayersXML
                pApLayerSubElem = apLayersXML.GetApLayerByTagName("SUBELEMENTTABLE")

                ' The subelement grid keeps three leading columns (flag, table name, OID), so it
                ' needs the field count plus 3.
                pApFieldsRelLayer = pApLayerSubElem.Fields.Count
                pApFieldsSelLayer = Me.DataGridViewSubElem.ColumnCount

                ' merge the columns in DataViewGrid columns
                ' with the number of fields in the apLayer according
                ' to the configLayers.xml

                If pApFieldsSelLayer > pApFieldsRelLayer + 3 Then

                    ' With 6 columns and 2 fields, 5 are needed, so column 1 removes index 5.
                    For column = 1 To pApFieldsSelLayer - (pApFieldsRelLayer + 3)
                        Me.DataGridViewSubElem.Columns.RemoveAt(pApFieldsSelLayer - column)
                    Next column

                ElseIf pApFieldsSelLayer < pApFieldsRelLayer + 3 Then

                    For column = pApFieldsSelLayer To pApFieldsRelLayer + 2
                        Me.DataGridViewSubElem.Columns.Add("column" + CStr(column) + "_subElem", "column" + CStr(column) + "_subElem")
                    Next column

                End If

                ' Fill the values of attributes in DataGridViewSubElem
                pHastableSubElemOIDs = New Hashtable
                ' Each field's tag name is mapped to its grid column, starting at 3, so every
                ' subelement table fills the same columns whatever its own field names are.
                column = 3
                For Each pApFieldSubElem In pApLayerSubElem.Fields.Values

                    Me.DataGridViewSubElem.Columns().Item(column).HeaderText = pApFieldSubElem.Desc
                    ApConfigBasic.HashtableAddValue(pHastableSubElemOIDs, pApFieldSubElem.TagName, column, False)

                    column = column + 1
                Next

            End If

            ' Running total of matching rows over all subelement tables, shown in the label at the
            ' end.
            relatedFeatureCount = 0

            ' Each subelement table found during the load is searched with its own hydrocode field
            ' name and the same IN list of hydrocodes.
            For Each layerName In m_htSubElemTable.Keys
                pTable = ApConfigBasic.HashtableGetValue(m_htSubElemTable, layerName, Nothing, True)
                pSubElemHydrocodeFieldName = ApConfigBasic.HashtableGetString(htSubElemHydroCodeFieldName, layerName, "")
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = pSubElemHydrocodeFieldName & " in " & strFeatures
                relatedFeatureCount = pTable.RowCount(pQueryFilter) + relatedFeatureCount

                If relatedFeatureCount > 0 Then

                    pDictColumnIdxTableIdx = New Hashtable

                    For Each pApFieldSubElem In pApLayerSubElem.Fields.Values
                        ' The column map is rebuilt for each table by trying the configured Name,
                        ' then AliasName, then TagName; a field matching none stays -1 and its
                        ' cells stay empty.
                        pIndex = pTable.FindField(pApFieldSubElem.Name)
                        If pIndex = -1 Then
                            pIndex = pTable.FindField(pApFieldSubElem.AliasName)
                        End If
                        If pIndex = -1 Then
                            pIndex = pTable.FindField(pApFieldSubElem.TagName)
                        End If
                        ' The column comes from the tag-name map built above, so a given
                        ' configured field lands in the same column for every table.
                        column = ApConfigBasic.HashtableGetValue(pHastableSubElemOIDs, pApFieldSubElem.TagName, Nothing, True)
                        ApConfigBasic.HashtableAddValue(pDictColumnIdxTableIdx, column, pIndex, False)
                    Next

                    ' Rows come from the same filter the count used.
                    pCursor = pTable.Search(pQueryFilter, False)
                    pRow = pCursor.NextRow

                    While Not pRow Is Nothing

                        ' Row layout: flag 1, the table name the delete handler uses to sort rows
                        ' by table, then the OID.
                        ReDim rowProps(DataGridViewSubElem.ColumnCount)
                        rowProps.SetValue(1, 0)
                        rowProps.SetValue(layerName, 1)
                        rowProps.SetValue(pRow.OID, 2)

                        For column = 3 To DataGridViewSubElem.ColumnCount - 1
                            pIndex = ApConfigBasic.HashtableGetValue(pDictColumnIdxTableIdx, column, Nothing, True)
                            Dim tmpValue1 As Object = ""
                            If pIndex > -1 Then
                                tmpValue1 = "" & pRow.Value(pIndex)
                            End If
                            rowProps.SetValue(tmpValue1, column)
                        Next
                        Me.DataGridViewSubElem.Rows.Add(rowProps)

                        pRow = pCursor.NextRow
                    End While
                    ' Fix bug 6199: Release com object must be called here because the QueryFilter is preserved in a hash table
                    ' in ApFramework.
                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End If
            Next

            ' The label shows the total over all tables; two tables with 3 and 1 matches give "4
            ' related row(s)".
            Me.lblSubElementTables.Text = "Related SubElements - " & relatedFeatureCount & " related row(s)"

            ' The label text is set in every case, but the label and grid are shown only when
            ' hydraulic element points are configured.
            If included Then
                Me.lblSubElementTables.Show()
                Me.DataGridViewSubElem.Show()
            End If


        Catch ex As Exception
            ' Any failure reports the full exception text with code 20003, and the Finally block
            ' releases whichever cursors are still held.
            exMessage = ex.ToString
            errorCode = 20003
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pRelQfeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pRelQfeatureCursor)
                pRelQfeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Sub

    '---------------------------------------------------------------------------------------------
    ' Gets the table connected to each HEP in the form of Lakes, Streams, Outfall, Wetlands...
    ' The subelement tables and their HydroCode field names are stored in hashtables keyed by
    ' the subelement table name
    '---------------------------------------------------------------------------------------------
    Private Sub CheckSubElementTables(ByRef relFeature As IFeature, _
                                    ByRef subtypes As ISubtypes, _
                                    ByRef apLayersSubElemXML As ApLayers, _
                                    ByVal ihepSubElementTypeFieldIndex As Integer, _
                                    ByRef htSubTypeNames As Hashtable, _
                                    ByRef htSubElemHydroCodeFieldName As Hashtable, _
                                    ByRef workspace As IWorkspace, _
                                    ByRef dbSchema As String, _
                                    ByRef exmessage As String, _
                                    ByRef errorCode As Integer)

        ' An exception sets errorCode to 20003 and puts its text in exmessage, so the caller stops.
        Try
            Dim subtypeValue As Object
            Dim subtypeName As String
            Dim subElementTable As String
            Dim sSubtypeNames As String = Nothing
            Dim apSubElemLayer As ApLayer
            Dim subelemHCfield As ApField
            Dim subElementTableObj As ITable
            Dim pSubElemXMLNode As XmlNode

            ' Reads the subtype code from the SUBELEMENT_TYPE field index the caller passes; a
            ' null or non-numeric value skips the feature without error.
            subtypeValue = relFeature.Value(ihepSubElementTypeFieldIndex)
            If IsNumeric(subtypeValue) Then

                ' The code is turned into its subtype name, which keys both the dedup table and
                ' the configuration lookup.
                subtypeName = GDBHelper.ReturnSubTypeName(subtypes, _
                                                          subtypeValue, exmessage)
                ' htSubTypeNames is shared by all calls within one load, so each subtype name is
                ' looked up in the configuration only once, however many features use it.
                If Not htSubTypeNames.ContainsKey(subtypeName) Then

                    If sSubtypeNames = "" Then
                        sSubtypeNames = subtypeName
                    Else
                        sSubtypeNames = sSubtypeNames & "," & subtypeName
                    End If

                    ' Only the key matters here; the value stored is the hashtable itself.
                    ApConfigBasic.HashtableAddValue(htSubTypeNames, subtypeName, htSubTypeNames, False)

                    ' The HEPType node for this subtype name must exist; its SubElementTable
                    ' attribute names the table for the subtype, and a missing node ends the call
                    ' with 20003.
                    pSubElemXMLNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & subtypeName & "']", "", "")
                    If pSubElemXMLNode Is Nothing Then
                        exmessage = "HEPDataEntry Node not defined for " & subtypeName & "!"
                        errorCode = 20003
                        Exit Sub
                    End If

                    subElementTable = pSubElemXMLNode.Attributes.GetNamedItem("SubElementTable").Value

                    ' The text "None", in any letter case, means the subtype has no subelement
                    ' table.
                    If StrComp(subElementTable, "None", CompareMethod.Text) <> 0 Then

                        ' Tables already registered are skipped, since several subtypes may share
                        ' one table.
                        If Not m_htSubElemTable.ContainsKey(subElementTable) Then

                            ' The table must be configured in the ApLayers the caller read, and it
                            ' must open in the feature's workspace under the schema prefix; prefix
                            ' "OWNER." and table X open OWNER.X. Either failure sets 20003.
                            apSubElemLayer = apLayersSubElemXML.GetApLayerByTagName(subElementTable)
                            If Not apSubElemLayer Is Nothing Then
                                subElementTableObj = ApConfigWork.pApProgMgr.pUtils.OpenTable(workspace, dbSchema & subElementTable, "")
                                If subElementTableObj Is Nothing Then
                                    exmessage = "Subelement table " & subElementTable & " associated to subtype " & subtypeName & _
                                                " does not exist in workspace " & workspace.PathName & "."
                                    errorCode = 20003
                                    Exit Sub
                                End If
                            Else
                                exmessage = "Subelement table ApLayer not properly defined for subelement table " & subElementTable & "."
                                errorCode = 20003
                                Exit Sub
                            End If

                            ' The table is registered before its hydrocode field is checked, so a
                            ' missing field still leaves it in m_htSubElemTable, with errorCode
                            ' set for the caller to stop on.
                            ApConfigBasic.HashtableAddValue(m_htSubElemTable, subElementTable, subElementTableObj, False)

                            ' The hydrocode field name is found by trying Name, AliasName and
                            ' TagName in turn; the first one present in the table is stored for
                            ' building the IN query.
                            subelemHCfield = apSubElemLayer.Fields.GetApFieldByTagName("HYDROCODE")
                            If Not subelemHCfield Is Nothing Then
                                If subElementTableObj.Fields.FindField(subelemHCfield.Name) > -1 Then
                                    ApConfigBasic.HashtableAddValue(htSubElemHydroCodeFieldName, subElementTable, subelemHCfield.Name, False)
                                ElseIf subElementTableObj.Fields.FindField(subelemHCfield.AliasName) > -1 Then
                                    ApConfigBasic.HashtableAddValue(htSubElemHydroCodeFieldName, subElementTable, subelemHCfield.AliasName, False)
                                ElseIf subElementTableObj.Fields.FindField(subelemHCfield.TagName) > -1 Then
                                    ApConfigBasic.HashtableAddValue(htSubElemHydroCodeFieldName, subElementTable, subelemHCfield.TagName, False)
                                Else
                                    exmessage = subelemHCfield.Name & " field not found in subelement table " & subElementTable & "."
                                    errorCode = 20003
                                End If
                            Else
                                exmessage = "HydroCode field not defined in XML for subelement table " & subElementTable & "."
                                errorCode = 20003
                            End If
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            exmessage = ex.ToString
            errorCode = 20003
        End Try

    End Sub

    ''' <summary>
    ''' Hides the dock window and leaves the loaded grids and tables as they are.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            m_windock.Show(False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes flagged rows in three passes: selected layer, related layers, subelement tables.
    ''' Each pass builds an IN list of whole-number OIDs from rows whose column 0 reads 1, and wraps
    ''' its delete in SetupEditSession and CleanupEditSession.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim cell As DataGridViewRow
        Dim strOID As String
        Dim hydroLayer As IFeatureClass
        Dim oidfield As StringBuilder
        Dim qFilter As IQueryFilter
        Dim subElementTableString As String
        Dim subElementTableObj As ITable
        Dim gputils As IGPUtilities2 = Nothing
        Dim relLayerObj As IFeatureClass
        Dim relLayerDataGridView As DataGridView
        Dim dataGridViewNum As String
        Dim pOIDs As List(Of Integer)

        Try
            Cursor = Cursors.WaitCursor

            gputils = New GPUtilitiesClass
            oidfield = New StringBuilder

            ' The feature class recorded for the selected grid by LoadDataGrids.
            hydroLayer = ApConfigBasic.HashtableGetValue(m_htDataGridViewLayer, Me.DataGridViewSelLayer.Name, Nothing, True)

            pOIDs = New List(Of Integer)

            For Each cell In Me.DataGridViewSelLayer().Rows
                If cell.Cells(0).Value.ToString() = "1" Then
                    strOID = cell.Cells(1).Value.ToString()
                    If IsNumeric(strOID) Then
                        ' Only whole numbers pass: "12.5" fails because CInt gives 12, which is
                        ' not 12.5, and non-numeric text is caught by the IsNumeric check.
                        If CInt(strOID) = CDbl(strOID) Then
                            pOIDs.Add(strOID)
                            If oidfield.Length = 0 Then
                                oidfield.Append("(" & strOID)
                            Else
                                oidfield.Append("," & strOID)
                            End If
                        End If
                    End If
                End If
            Next
            ' An empty list means nothing is deleted from the selected layer and the selection is
            ' left alone.
            If oidfield.Length > 0 Then
                oidfield.Append(")")
                gputils.SetupEditSession(hydroLayer)

                qFilter = New QueryFilter
                ' OIDs 4 and 9 give a clause such as OBJECTID in (4,9) when the OID field is named
                ' OBJECTID.
                qFilter.WhereClause = hydroLayer.OIDFieldName & " in " & oidfield.ToString
                CType(hydroLayer, ITable).DeleteSearchedRows(qFilter)
                gputils.CleanupEditSession(False)

                ' The deleted OIDs are taken out of the kept selection set, which is then
                ' refreshed.
                m_featureSelection.SelectionSet.RemoveList(pOIDs.Count, pOIDs.ToArray()(0))
                m_featureSelection.SelectionSet.Refresh()
            End If

            ' The keys are the numbers 1 and 2; the loop variable is a String under Option Strict
            ' Off, so it is turned back into an integer for the lookup.
            For Each dataGridViewNum In m_htDataGridViewRel.Keys
                relLayerDataGridView = ApConfigBasic.HashtableGetValue(m_htDataGridViewRel, CInt(dataGridViewNum), Nothing, True)
                oidfield = New StringBuilder
                ' relLayerObj is the class recorded when this grid was filled; when none was
                ' recorded, the row scan below is skipped and the OID list stays empty.
                relLayerObj = ApConfigBasic.HashtableGetValue(m_htDataGridViewLayer, relLayerDataGridView.Name, Nothing, True)

                ' The grid is found again by name among the form's controls, searching child
                ' containers too, and used only when exactly one control matches.
                Dim matchingControls() As Control = Controls.Find(relLayerDataGridView.Name, True)

                If matchingControls.Length = 1 Then
                    relLayerDataGridView = CType(matchingControls(0), DataGridView)

                    ' Fix error message when deleting selected features also associated to subelement tables. The subelement corresponding to a feature of an 
                    ' associated data grid may not exist linked to the HEP
                    If Not relLayerObj Is Nothing Then
                        For Each cell In relLayerDataGridView.Rows
                            If cell.Cells(0).Value.ToString() = "1" Then
                                strOID = cell.Cells(1).Value.ToString()
                                If IsNumeric(strOID) Then
                                    If CInt(strOID) = CDbl(strOID) Then
                                        If oidfield.Length = 0 Then
                                            oidfield.Append("(" & strOID)
                                        Else
                                            oidfield.Append("," & strOID)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    If oidfield.Length > 0 Then
                        oidfield.Append(")")
                        gputils.SetupEditSession(relLayerObj)
                        qFilter = New QueryFilter
                        qFilter.WhereClause = relLayerObj.OIDFieldName & " in " & oidfield.ToString
                        CType(relLayerObj, ITable).DeleteSearchedRows(qFilter)
                        gputils.CleanupEditSession(False)
                    End If
                End If
            Next

            ' Each registered subelement table is handled on its own, taking only flagged rows
            ' whose column 1 names that table and reading their OID from column 2.
            For Each subElementTableString In m_htSubElemTable.Keys()
                oidfield = New StringBuilder
                subElementTableObj = ApConfigBasic.HashtableGetValue(m_htSubElemTable, subElementTableString, Nothing, True)

                If Not subElementTableObj Is Nothing Then

                    For Each cell In DataGridViewSubElem.Rows
                        If cell.Cells(0).Value.ToString() = "1" AndAlso cell.Cells(1).Value.ToString() = subElementTableString Then
                            strOID = cell.Cells(2).Value.ToString()
                            If IsNumeric(strOID) Then
                                If CInt(strOID) = CDbl(strOID) Then
                                    If oidfield.Length = 0 Then
                                        oidfield.Append("(" & strOID)
                                    Else
                                        oidfield.Append("," & strOID)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If oidfield.Length > 0 Then
                        oidfield.Append(")")
                        gputils.SetupEditSession(subElementTableObj)

                        qFilter = New QueryFilter
                        qFilter.WhereClause = subElementTableObj.OIDFieldName & " in " & oidfield.ToString
                        subElementTableObj.DeleteSearchedRows(qFilter)
                        gputils.CleanupEditSession(False)
                    End If
                End If
            Next

        Catch ex As Exception
            ' On any failure the edit session is cleaned up with True and the full exception text
            ' is shown in a message box.
            gputils.CleanupEditSession(True)
            MsgBox(ex.ToString, MsgBoxStyle.Information, "HEP Editor")
        Finally
            ' Whether or not the delete succeeded, the map is redrawn, the member tables and grids
            ' are cleared and the window is hidden, so LoadDataGrids must run again before another
            ' delete.
            Cursor = Cursors.Default
            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

            m_htSubElemTable.Clear()
            m_htDataGridViewLayer.Clear()
            m_htDataGridViewRel.Clear()

            Me.DataGridViewSubElem.Rows.Clear()
            Me.DataGridViewRelLayer1.Rows.Clear()
            Me.DataGridViewRelLayer2.Rows.Clear()
            Me.DataGridViewSubElem.Rows.Clear()

            m_windock.Show(False)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by the selected grid and both related grids; the sender tells which grid was clicked,
    ''' and its recorded feature class supplies the feature to flash.
    ''' </summary>
    Private Sub DataGridViewLayer_RowHeaderMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles _
    DataGridViewRelLayer1.RowHeaderMouseClick, DataGridViewRelLayer2.RowHeaderMouseClick, DataGridViewSelLayer.RowHeaderMouseClick
        Try
            Dim pBaseDataGridViewLayer As DataGridView
            Dim pFeature As IFeature
            Dim sFeatureID As String
            Dim featureclass As IFeatureClass

            pBaseDataGridViewLayer = CType(sender, DataGridView)
            'Finish edit cell value
            pBaseDataGridViewLayer.EndEdit()

            ' A grid with no recorded class, such as after a delete has cleared the tables, does
            ' nothing.
            featureclass = ApConfigBasic.HashtableGetValue(m_htDataGridViewLayer, pBaseDataGridViewLayer.Name, Nothing, True)
            If Not featureclass Is Nothing Then

                ' Flashing needs a single row: with several rows selected the click is ignored,
                ' and an empty selection throws into the silent catch.
                If pBaseDataGridViewLayer.SelectedRows.Count > 1 Then
                    Exit Sub
                End If

                sFeatureID = CStr(pBaseDataGridViewLayer.SelectedRows.Item(0).Cells(1).Value())

                If IsNumeric(sFeatureID) Then

                    ' The OID must be a whole number, so "7" passes while "7.5" does not.
                    If CInt(sFeatureID) = CDbl(sFeatureID) Then
                        pFeature = featureclass.GetFeature(CInt(sFeatureID))

                        If Not pFeature Is Nothing Then
                            FlashFeature(pFeature)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Flashes points and polylines only; any other geometry type gets nothing drawn between
    ''' StartDrawing and FinishDrawing.
    ''' </summary>
    Private Sub FlashFeature(ByVal pFeature As IFeature)
        Dim pMxDoc As IMxDocument

        Try

            pMxDoc = TryCast(m_app.Document, IMxDocument)
            ' Drawing goes straight to the window with no screen cache, and FinishDrawing must
            ' follow once the flash is drawn.
            pMxDoc.ActiveView.ScreenDisplay.StartDrawing(0, CShort(esriScreenCache.esriNoScreenCache))
            Select Case pFeature.Shape.GeometryType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                    FlashPoint(pMxDoc.ActiveView.ScreenDisplay, pFeature.Shape)
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                    FlashLine(pMxDoc.ActiveView.ScreenDisplay, pFeature.Shape)
            End Select
            pMxDoc.ActiveView.ScreenDisplay.FinishDrawing()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Draws the line twice, 300 ms apart, with a NotXOrPen raster op: the first draw inverts the
    ''' pixels under a 4-wide red line with a black midpoint arrow, and the second inverts them
    ''' back.
    ''' </summary>
    Private Sub FlashLine(ByVal pDisplay As ESRI.ArcGIS.Display.IScreenDisplay, ByVal pGeometry As ESRI.ArcGIS.Geometry.IGeometry)

        Try

            Dim pCartoSym As ICartographicLineSymbol
            pCartoSym = New CartographicLineSymbol

            Dim pColor As IRgbColor
            pColor = New RgbColor
            ' Only the red component is set on this colour.
            pColor.Red = 192   ' apply red component

            Dim pEndColor As IRgbColor = New RgbColor
            pEndColor.RGB = 0
            Dim arrowAtEnd2 As IArrowMarkerSymbol
            arrowAtEnd2 = New ArrowMarkerSymbol
            arrowAtEnd2.Style = esriArrowMarkerStyle.esriAMSPlain
            arrowAtEnd2.Length = 18
            arrowAtEnd2.Width = 12
            arrowAtEnd2.Color = pEndColor

            pCartoSym.Width = 4   ' set width
            pCartoSym.Color = pColor ' set color to the red defined above

            ' Both the line and the arrow use NotXOrPen, which is why drawing the same shape a
            ' second time removes it from the screen.
            CType(arrowAtEnd2, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
            CType(pCartoSym, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen

            'set the arrow decoration
            Dim decoration As ISimpleLineDecorationElement
            decoration = New SimpleLineDecorationElement
            ' The arrow is placed at ratio 0.5, the middle of the line, and rotated to follow the
            ' line's direction.
            decoration.Rotate = True
            decoration.PositionAsRatio = True
            decoration.MarkerSymbol = arrowAtEnd2
            decoration.AddPosition(0.5)
            Dim lineDeco As ILineDecoration
            lineDeco = New LineDecoration
            lineDeco.AddElement(decoration)
            CType(pCartoSym, ILineProperties).LineDecoration = lineDeco

            pDisplay.SetSymbol(TryCast(pCartoSym, ISymbol))
            pDisplay.DrawPolyline(pGeometry)
            System.Threading.Thread.Sleep(300)
            pDisplay.DrawPolyline(pGeometry)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same two-draw flash as FlashLine, with a circle marker drawn under NotXOrPen so the
    ''' second draw restores the screen.
    ''' </summary>
    Private Sub FlashPoint(ByVal pDisplay As ESRI.ArcGIS.Display.IScreenDisplay, ByVal pGeometry As ESRI.ArcGIS.Geometry.IGeometry)

        Try
            Dim pSimpleMarkerSymbol As SimpleMarkerSymbolClass
            pSimpleMarkerSymbol = New SimpleMarkerSymbolClass
            pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle
            Dim SMSCircleToSymbol As ESRI.ArcGIS.Display.ISymbol
            SMSCircleToSymbol = TryCast(pSimpleMarkerSymbol, ISymbol)
            SMSCircleToSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen
            pDisplay.SetSymbol(SMSCircleToSymbol)
            pDisplay.DrawPoint(pGeometry)
            System.Threading.Thread.Sleep(300)
            pDisplay.DrawPoint(pGeometry)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens the help file at a topic built from the title with spaces replaced by underscores, so
    ''' "Delete HEPs" becomes "::/ARCHYDRO_rtf/Delete_HEPs"; any failure is ignored.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Try
            Dim helpTopic As String
            helpTopic = "Delete HEPs"
            helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(helpTopic), " ", "_")

            ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, helpTopic, "")
        Catch ex As Exception

        End Try

    End Sub
End Class
