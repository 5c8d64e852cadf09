' Implements an ArcMap command that records, in a database table, how much of each model grid cell
' is covered by each study area polygon. OnClick requires a saved map document and takes an OLE DB
' connection string from configuration or from a connection dialog. It opens the shared
' m_connection and hands off to StudyAreaIntersectWp, which asks the framework to resolve the
' StudyArea and ModelGrid layers. StudyAreaIntersectWp then calls StudyAreaIntersectWk, which
' creates the "_INT" table and inserts one row per cell and area pair, using SQL text read from a
' query table. The connection must be open before StudyAreaIntersectWk runs, and OnClick closes it
' once the work ends.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' ClassInterfaceType.None stops .NET from generating a class interface, so COM clients reach the
''' command only through the interfaces BaseCommand implements.
''' </summary>
<Guid("beda1f37-d269-436f-87a6-8872eb83c913"), ClassInterface(ClassInterfaceType.None)>
Public Class StudyAreaIntersect
    Inherits BaseCommand
    ''' <summary>
    ''' Opened by OnClick, used by every SQL command in StudyAreaIntersectWk, and closed in
    ''' OnClick's Finally block, so it is only usable during a click.
    ''' </summary>
    Private m_connection As OleDbConnection
#Region "COM guid string"

    ''' <summary>
    ''' ClassId repeats the value in the Guid attribute above, so both must be changed together.
    ''' </summary>
    Public Const ClassId As String = "beda1f37-d269-436f-87a6-8872eb83c913"
    Public Const InterfaceId As String = "1a1d59af-2f03-4965-b73e-24b369d757d7"
    Public Const EventsId As String = "be7e703a-0e63-4e02-9d08-394640bc6eaf"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; otherwise it stays
    ''' Nothing and OnClick fails on its first line into its own Catch.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Starts as the caption in the constructor and is converted to the framework's topic form in
    ''' OnCreate.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Fills the BaseCommand fields that ArcMap shows for the command; any failure is only reported
    ''' and the object is still created.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Intersect Study Area"
            m_category = "MiviBex"
            m_message = "Intersect Study Area"
            m_toolTip = "Intersect Study Area"
            m_name = "IntersectStudyArea"
            m_helpTopic = m_caption
            m_helpID = 216
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)
                m_helpFile = ApConfig.helpFileName
                ' An empty topic falls back to the caption before ConstructHelpTopic converts it.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, so the command works on
            ' whatever map has focus at click time.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor

            ' Stops here unless the framework utility reports the document as saved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False) Then
                Exit Sub
            End If

            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' The connection string comes from the MiviBex function parameters under the
            ' ArcHydroTools.xml config node; an empty value triggers the dialog below.
            Dim connString As String = _
            ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")
            If connString = "" Then
                ' The dialog opens only when no shared frmConnection instance exists; if one
                ' already exists, connString stays empty and the connection attempt below fails
                ' and is reported.
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    ApConfigIXDEZO.frmConnection = New frmConnection
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    If ApConfigIXDEZO.frmConnection Is Nothing Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    ' Cancel clears the shared form and returns without any message.
                    If ApConfigIXDEZO.frmConnection.m_cancel = True Then
                        ApConfigIXDEZO.frmConnection = Nothing
                        Return
                    End If
                    connString = Trim(ApConfigIXDEZO.frmConnection.cboConnString.Text)
                    ' The shared form reference is cleared so that the next click that needs it
                    ' builds a fresh dialog.
                    ApConfigIXDEZO.frmConnection = Nothing
                    If connString = "" Then
                        MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                End If
            End If

            m_connection = New OleDbConnection(connString)
            Try
                ' An open failure shows the full exception text and exits; the outer Finally still
                ' runs.
                m_connection.Open()
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End Try

            ' Passing 0 as silent makes StudyAreaIntersectWp show the result message from the
            ' worker.
            StudyAreaIntersectWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            ' The connection is closed only if it is open, and the field is cleared only in that
            ' case.
            If Not m_connection Is Nothing Then
                'close the connection
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Declares which layers and fields the operation needs, lets the framework match them to map
    ''' layers, and runs StudyAreaIntersectWk on the result; the return value is never set, so
    ''' callers get 0.
    ''' </summary>
    Private Function StudyAreaIntersectWp(ByVal silent As Integer) As Long
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                GoTo ExitSub
            End If

            Dim msg As String, msgReturn As String
            ''//    Put together my list of needed layers
            Dim apLayersNeed As New ApLayers
            ''** Specify the list of the ApLayers that will have to be populated
            ''** for this function to work.
            ''//    Specify the list of the layers that will create parameter collection
            Dim aplayerStr As ApLayer
            ' Both layers are required polygon simple feature layers that the framework may not
            ' create.
            Dim apFieldStr As ApField
            'Layer StudyArea
            aplayerStr = apLayersNeed.Create("StudyArea", True, _
                                             ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, _
                                             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            ' The tag name "StudyArea" is the key that StudyAreaIntersectWk later uses to look up
            ' this layer.
            apLayersNeed.Add(aplayerStr, aplayerStr.TagName)
            'Layer ModelGrid
            aplayerStr = apLayersNeed.Create("ModelGrid", True, _
                                             ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, _
                                             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayersNeed.Add(aplayerStr, aplayerStr.TagName)
            Dim apFieldsStr As ApFields
            apFieldsStr = aplayerStr.Fields
            ' aplayerStr now refers to ModelGrid, so CELL_ID is required as an integer field on
            ' the grid layer only.
            apFieldStr = apFieldsStr.Create("CELL_ID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            apFieldsStr.Add(apFieldStr, apFieldStr.TagName)

            '' Now get the collection of the actual layers
            Dim apLyrList As dCollection
            ' The parameter collection is keyed by framework resource strings; Verify is passed as
            ' 1 and the config node matches the one used for the connection string.
            apLyrList = New dCollection
            apLyrList.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            apLyrList.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            apLyrList.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            apLyrList.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            apLyrList.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            apLyrList.Add(ApConfig.get_ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

            ' The framework returns a collection holding either the matched layers or an error
            ' object; Nothing is treated as a failure.
            apLyrList = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayersNeed, apLyrList)
            If apLyrList Is Nothing Then
                msgReturn = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msgReturn)
            End If
            apLayersNeed = apLyrList.GetValue(ApConstants.eApLayers)
            ' With no layers returned, an exception is raised only when the error object reports a
            ' real error; a missing error object, or one carrying eNoErrorFound, ends the method
            ' quietly.
            If apLayersNeed Is Nothing Then
                Dim pError As ApError
                pError = CType(apLyrList.GetValue(ApConstants.eErrorObject), ApError)
                If Not pError Is Nothing Then
                    msgReturn = "Problem with input themes.  Operation cancelled!"
                    If Not pError.Message = CStr(ErrorConstants.eNoErrorFound) Then
                        msgReturn = pError.ToString & " " & msgReturn
                        Throw New ApplicationException(msgReturn)
                    End If
                End If
            Else
                If apLayersNeed.Count = 0 Then
                    msgReturn = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msgReturn)
                Else
                    ' msgReturn is filled by the worker, and an empty value means there is nothing
                    ' to report.
                    StudyAreaIntersectWk(apLayersNeed, m_caption, msgReturn)
                    If silent = 0 AndAlso msgReturn <> "" Then
                        MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every exception raised above, including the ones thrown here on purpose, ends up as
            ' a single message box.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try
ExitSub:
    End Function
    ''' <summary>
    ''' For each study area feature, computes the fraction of each touching grid cell that lies
    ''' inside it and inserts (CELL_ID, area OID, fraction) rows that are not already present in the
    ''' intersect table. It depends on m_connection being open, and it reports its outcome only
    ''' through msgReturn.
    ''' </summary>
    Public Function StudyAreaIntersectWk(ByVal apLayers As ApLayers, ByVal title As String, _
                                         ByRef msgReturn As String) As Long
        Dim areaLayer As ApLayer, gridLayer As ApLayer, areaFeatureCursor As IFeatureCursor, areaFeature As IFeature
        Dim cellFeatureCursor As IFeatureCursor, cellFeature As IFeature

        Dim cellFeatureCursor2 As IFeatureCursor
        Dim areaIDField As ApField, gridIDField As ApField
        Dim aFeatureLayer As IFeatureLayer, gFeatureLayer As IFeatureLayer
        Dim areaFeatureClass As IFeatureClass, gridFeatureClass As IFeatureClass
        Dim gridIDFieldArcGIS As IField
        Dim modelGridTable As ITable, sqlString As String, areaIntersectTable As String
        Dim cmd As OleDbCommand, sqlQueryCIDAID As String
        Dim cellID As Long, areaID As Long, areaFraction As Double, resultCIDAID As Long
        Dim intAreaRowCount As Long
        Dim maxingRange As Integer = 0, maxeastRange As Integer = 0, applicationRowCount As Long = 0
        Dim selSet As ISelectionSet, deselectReqd As Boolean, insertAreaIntSqlQuery As String
        Dim rowsInserted As Long, InsertCIDAIDQuery As String, areaFeature2 As IFeature, areaFeatureClass2 As IFeatureClass
        Dim areaFeature3 As IFeature, areaFeatureCursor3 As IFeatureCursor, pAreaGDS As IGeoDataset
        Dim dependentMethodName As String, methodName As String, byPassChecks As Boolean
        Dim applicationIDFieldArcGIS As IField, gridIDFieldIndex As Integer
        Dim expandAreaIDs As New ArrayList, contractAreaIDs As New ArrayList, areaIDFieldIndex As Integer
        Dim areaIDFieldArcGIS As IField, deleteAreaIntSqlQuery As String, gridRowCount As Long
        Dim pCellGDS As IGeoDataset, pCellGeometry As IGeometry, pAreaGeometry As IGeometry
        Dim ptopo As ITopologicalOperator, pRelationalOperator As IRelationalOperator
        Dim pIntersectTempDS As IFeatureClass
        Dim pIntersectFeature As IGeometry, pAreaFeature As IFeature, pCellArea As IArea
        Dim pIntersectAreaSum As Double, pIntersectArea As Double, pSpatialRef As ISpatialReference2, pPrjSpatialRef As ISpatialReference2
        Dim pFeatureLayerAreaTemp As IFeatureLayer, pFeatureLayerArea As IFeatureLayer
        Dim fcArea As IFeatureClass, fcAreaTemp As IFeatureClass, reprojectArea As Boolean
        Dim gdsArea As IGeoDataset, gdsAreaTemp As IGeoDataset, pStatusBar As IStatusBar, pStepProgressor As IStepProgressor
        Dim spatialFilter As ISpatialFilter, gridIntersectIDs As Collection
        Dim sqlQueryCellFraction As String, cellIDFieldIndex As Integer, cellIDFieldArcGIS As IField, sqlTable As ITable
        Dim cellFraction As Double, sqlQueryAreaID As String, rowCount As Long

        Try
            ' UpdateFieldsIndex maps each ApField to its position in the current feature class;
            ' gridIDField.index below relies on this.
            areaLayer = apLayers.GetApLayerByTagName("StudyArea")
            aFeatureLayer = CType(areaLayer.pLayer, IFeatureLayer)
            areaFeatureClass = aFeatureLayer.FeatureClass
            areaLayer.Fields.UpdateFieldsIndex(CType(areaFeatureClass, ITable))

            gridLayer = apLayers.GetApLayerByTagName("ModelGrid")
            gFeatureLayer = CType(gridLayer.pLayer, IFeatureLayer)
            gridFeatureClass = gFeatureLayer.FeatureClass
            gridLayer.Fields.UpdateFieldsIndex(CType(gridFeatureClass, ITable))

            'get the SQL Query to create AreaIntersect Table
            sqlTable = ApConfigIXDEZO.SQLQueryTable
            cmd = New OleDbCommand

            ' The intersect table is named after the area feature class dataset, for example
            ' "Subbasin" becomes "Subbasin_INT".
            areaIntersectTable = CType(areaFeatureClass, IDataset).Name & "_INT"

            sqlString = ApConfigIXDEZO.GetSQLQuery(sqlTable, "CreateAreaIntersect")
            ' Exit Try leaves msgReturn unset, so after this message the caller shows nothing
            ' further.
            If sqlString = "" Then
                ApConfigG.ShowMessage("SQL query string to create area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                Exit Try
            End If

            'replace the sql string with current table name
            sqlString = sqlString.Replace("IntTable", areaIntersectTable)

            'run the sql query to create AreaIntersect Table
            Try
                cmd = New OleDbCommand(sqlString, m_connection)
                ' A CommandTimeout of 0 lets the command wait without limit.
                cmd.CommandTimeout = 0
                ' Any failure of the create statement is discarded, and the run continues against
                ' whatever table of that name already exists.
                rowCount = cmd.ExecuteNonQuery()
            Catch ex As Exception
                ex.ToString()
            End Try

            gridIDField = gridLayer.Fields.GetApFieldByTagName("CELL_ID")
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Getting the selection from the area layer"
            ' A non-empty return string means the selection could not be read; on success the
            ' cursor, the row count and deselectReqd are filled.
            If ApConfig.GetSelectionFeatureLayer(aFeatureLayer, areaFeatureCursor, applicationRowCount, _
                              selSet, deselectReqd) <> "" Then
                msgReturn = "Could not get the selection set for " & areaLayer.Name & ",Operation cancelled!"
                GoTo ExitTry
            End If

            ' deselectReqd is treated as meaning nothing is selected; choosing Cancel clears
            ' msgReturn so that no result message appears.
            If deselectReqd = True AndAlso _
                   MsgBox("There are no selected features in the layer " & areaLayer.Name & _
                          "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Cancel Then
                msgReturn = ""
                GoTo ExitTry
            End If

            areaFeature = areaFeatureCursor.NextFeature
            Dim intersectionDict As New Hashtable
            Dim blnReprojectAreaLayer As Boolean = False

            ' When both roles use the same layer, each area feature is itself a cell, so its own
            ' CELL_ID is paired with its OID at a fraction of 1 and no geometry work is done.
            If areaLayer.Name = gridLayer.Name Then
                reprojectArea = True
            Else
                gdsAreaTemp = CType(gridFeatureClass, IGeoDataset)
                gdsArea = CType(areaFeatureClass, IGeoDataset)

                ' pSpatialRef holds the grid's reference and pPrjSpatialRef the area's; they are
                ' compared by name only, and if either is missing no projection takes place.
                pSpatialRef = gdsAreaTemp.SpatialReference
                pPrjSpatialRef = gdsArea.SpatialReference

                If Not pSpatialRef Is Nothing And Not pPrjSpatialRef Is Nothing Then
                    If pSpatialRef.Name <> pPrjSpatialRef.Name Then
                        blnReprojectAreaLayer = True
                    End If
                End If
            End If

            m_mouseCursor.SetCursor(2)
            'get the SQL Query to check whether the combination of CellID and AreaID are already encoded in the AreaIntersect table
            sqlQueryCIDAID = ApConfigIXDEZO.GetSQLQuery(sqlTable, "CheckCellIDAreaID")
            If sqlQueryCIDAID = "" Then
                ApConfigG.ShowMessage("SQL query string to check CellID in the intersect table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                Exit Try
            End If

            'replace the sql string with current table name
            sqlQueryCIDAID = sqlQueryCIDAID.Replace("TableName", areaIntersectTable)

            'get the SQL Query to insert into the AreaInt table
            insertAreaIntSqlQuery = ApConfigIXDEZO.GetSQLQuery(sqlTable, "InsertAreaInt")
            If insertAreaIntSqlQuery = "" Then
                ApConfigG.ShowMessage("SQL query string to insert into Area intersect table is not defined in EPASQLString table in ArcHydro Schema Database!", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                Exit Try
            End If

            'replace the sql string with current temporary table name
            insertAreaIntSqlQuery = insertAreaIntSqlQuery.Replace("TableName", areaIntersectTable)

            pStatusBar = m_app.StatusBar
            pStepProgressor = pStatusBar.ProgressBar
            pStepProgressor.Show()
            ' The progress range is set only for more than one row, although the progressor is
            ' shown in every case.
            If applicationRowCount > 1 Then
                pStepProgressor.MaxRange = applicationRowCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Intersecting study area features with grid cells..."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            While Not areaFeature Is Nothing
                m_app.StatusBar.Message(0) = "Processing area feature with OID = " & CStr(areaFeature.OID)
                ' The area feature's OID, not one of its attribute fields, is what gets stored as
                ' AreaID.
                areaID = areaFeature.OID

                If reprojectArea Then
                    cellFraction = 1
                    Dim gridCellID As Object = areaFeature.Value(gridIDField.index)
                    resultCIDAID = 0
                    Try
                        ' Substitution is plain text, so every occurrence of the placeholder text
                        ' in the query is replaced, including any that appear inside the table
                        ' name already inserted.
                        sqlQueryAreaID = sqlQueryCIDAID.Replace("CellID", gridCellID)
                        sqlQueryAreaID = sqlQueryAreaID.Replace("AreaID", areaID)

                        'run the query to check whether the combination of CellID and AreaID already encoded in the AreaIntersect table
                        cmd = New OleDbCommand(sqlQueryAreaID, m_connection)
                        cmd.CommandTimeout = 0
                        ' A failed check is rethrown to the outer Catch, which stops all remaining
                        ' features and puts the exception text in msgReturn.
                        resultCIDAID = CLng(cmd.ExecuteScalar())
                    Catch ex As Exception
                        Throw
                    End Try
                    'check whether the combination of CellID and AreaID already encoded in the AreaIntersect table
                    If resultCIDAID = 0 Then
                        Try
                            'replace the sql string with current CID and AreaID and FractionOfArea
                            InsertCIDAIDQuery = insertAreaIntSqlQuery.Replace("CellID", gridCellID)
                            InsertCIDAIDQuery = InsertCIDAIDQuery.Replace("AreaID", areaID)
                            ' The fraction here is always 1, so it prints as "1" in any culture.
                            InsertCIDAIDQuery = InsertCIDAIDQuery.Replace("AreaFraction", cellFraction)

                            'run the sql query to insert the cellfraction information
                            cmd = New OleDbCommand(InsertCIDAIDQuery, m_connection)
                            cmd.CommandTimeout = 0
                            rowsInserted = cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                Else
                    ' ShapeCopy is used so that projecting the geometry never alters the stored
                    ' area feature.
                    pAreaGeometry = areaFeature.ShapeCopy
                    If blnReprojectAreaLayer = True Then
                        ' Projects into the grid's spatial reference so that the overlay and the
                        ' area ratios are computed in grid units.
                        pAreaGeometry.Project(pSpatialRef)
                    End If
                    ptopo = CType(pAreaGeometry, ITopologicalOperator)

                    Dim pIDSelected As IFeature, pIDSelectedCell As IFeature
                    Dim intersectID As Object, gridIntersectIDs2 As New Hashtable

                    Try
                        ' The first query finds cells that lie wholly inside the area geometry;
                        ' these get a fraction of 1 without an overlay.
                        spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                        spatialFilter.Geometry = pAreaGeometry
                        spatialFilter.GeometryField = gridFeatureClass.ShapeFieldName
                        spatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                        cellFeatureCursor2 = gridFeatureClass.Search(spatialFilter, False)
                        pIDSelected = cellFeatureCursor2.NextFeature
                    Catch ex As Exception
                        ' On failure the contained set stays empty for this feature, so every
                        ' touching cell is measured by intersection instead.
                        MsgBox("error in within cursor " & ex.ToString & " for area feature " & areaFeature.OID)
                    Finally
                        If spatialFilter IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                            spatialFilter = Nothing
                        End If
                    End Try

                    While Not pIDSelected Is Nothing
                        ' The OID is used as both key and value, so the ContainsValue check below
                        ' finds it; OIDs are unique within one cursor, so Add cannot hit a
                        ' duplicate key.
                        gridIntersectIDs2.Add(CLng(pIDSelected.OID), CLng(pIDSelected.OID))
                        pIDSelected = cellFeatureCursor2.NextFeature
                    End While
                    If cellFeatureCursor2 IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(cellFeatureCursor2)
                        cellFeatureCursor2 = Nothing
                    End If

                    Try
                        spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                        spatialFilter.Geometry = pAreaGeometry
                        spatialFilter.GeometryField = gridFeatureClass.ShapeFieldName
                        ' The second query returns every cell that touches the area, including the
                        ' wholly contained ones found above.
                        spatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        cellFeatureCursor = gridFeatureClass.Search(spatialFilter, False)

                        pIDSelectedCell = cellFeatureCursor.NextFeature
                    Catch ex As Exception
                        ' If this search fails, no rows are written for this area feature and the
                        ' loop goes on to the next one.
                        MsgBox("error in cellfeaturecursor " & ex.ToString & " for area feature " & areaFeature.OID)
                    Finally
                        If spatialFilter IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                            spatialFilter = Nothing
                        End If
                    End Try

                    m_mouseCursor.SetCursor(2)
                    While Not pIDSelectedCell Is Nothing
                        ' The stored cell identifier is the CELL_ID attribute, while the
                        ' contained-cell test below uses the OID.
                        intersectID = pIDSelectedCell.Value(gridIDField.index)

                        'get the intersectcellFeature geometry
                        If gridIntersectIDs2.ContainsValue(CLng(pIDSelectedCell.OID)) Then
                            cellFraction = 1
                        Else
                            Try
                                ' The overlay is requested as a 2D polygon. On failure msgReturn
                                ' gets the details and GoTo leaves the Try, whose Finally still
                                ' releases the cursors and hides the progressor.
                                pIntersectFeature = ptopo.Intersect(pIDSelectedCell.ShapeCopy, esriGeometryDimension.esriGeometry2Dimension)
                            Catch ex As Exception
                                msgReturn = ex.ToString & " for area feature " & areaFeature.OID & " cell feature " & pIDSelectedCell.OID
                                GoTo ExitTry
                            End Try
                            pCellArea = CType(pIDSelectedCell.ShapeCopy, IArea)
                            ' The fraction is the share of the cell covered by the area, not the
                            ' share of the area; for example, a 100 by 100 cell (10000) overlapped
                            ' over 2500 gives 0.25.
                            cellFraction = CType(pIntersectFeature, IArea).Area / pCellArea.Area
                            If pCellArea IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCellArea)
                                pCellArea = Nothing
                            End If
                        End If

                        'check whether the combination of CellID and AreaID already encoded in the AreaIntersect table
                        resultCIDAID = 0
                        Try
                            sqlQueryAreaID = sqlQueryCIDAID.Replace("CellID", intersectID)
                            sqlQueryAreaID = sqlQueryAreaID.Replace("AreaID", areaID)

                            'run the query to check whether the combination of CellID and AreaID already encoded in the AreaIntersect table
                            cmd = New OleDbCommand(sqlQueryAreaID, m_connection)
                            cmd.CommandTimeout = 0
                            ' An existing pair is skipped, not updated, so a rerun keeps the
                            ' fractions written by earlier runs.
                            resultCIDAID = CLng(cmd.ExecuteScalar())
                        Catch ex As Exception
                            Throw
                        End Try
                        'check whether the combination of CellID and AreaID already encoded in the AreaIntersect table
                        If resultCIDAID = 0 Then
                            Try
                                'replace the sql string with current CID and AreaID and FractionOfArea
                                InsertCIDAIDQuery = insertAreaIntSqlQuery.Replace("CellID", intersectID)
                                InsertCIDAIDQuery = InsertCIDAIDQuery.Replace("AreaID", areaID)
                                ' The invariant culture writes 0.25 as "0.25" and never as "0,25",
                                ' which keeps the SQL literal valid whatever the user's locale.
                                InsertCIDAIDQuery = InsertCIDAIDQuery.Replace("AreaFraction", cellFraction.ToString(System.Globalization.CultureInfo.InvariantCulture))

                                'run the sql query to insert the cellfraction information
                                cmd = New OleDbCommand(InsertCIDAIDQuery, m_connection)
                                cmd.CommandTimeout = 0
                                rowsInserted = cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                Throw
                            End Try
                        End If
                        pIDSelectedCell = cellFeatureCursor.NextFeature
                    End While

                    ' The per-feature COM objects are released here so that long runs do not keep
                    ' every cursor and geometry alive.
                    If cellFeatureCursor IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(cellFeatureCursor)
                        cellFeatureCursor = Nothing
                    End If
                    If pAreaGeometry IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pAreaGeometry)
                        pAreaGeometry = Nothing
                    End If

                    If gridIntersectIDs2 IsNot Nothing Then
                        gridIntersectIDs2.Clear()
                        gridIntersectIDs2 = Nothing
                    End If

                    If ptopo IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(ptopo)
                        ptopo = Nothing
                    End If
                End If

                ' The step is taken only when a progress range was set above.
                If applicationRowCount > 1 Then
                    If Not pStepProgressor Is Nothing Then pStepProgressor.Step()
                End If
                areaFeature = areaFeatureCursor.NextFeature
            End While
            ' Reached only after every area feature in the cursor has been processed.
            msgReturn = "Intersect Study Area operation successfully completed."

        Catch ex As Exception
            ' This also catches the rethrown SQL failures, so the caller shows the full exception
            ' text.
            msgReturn = ex.ToString
        Finally
            ' This block runs on a normal finish, on Exit Try, and on GoTo ExitTry, because all of
            ' them leave the Try.
            If areaFeatureCursor IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(areaFeatureCursor)
            If cellFeatureCursor IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cellFeatureCursor)
            If cellFeatureCursor2 IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cellFeatureCursor2)
            If pStepProgressor IsNot Nothing Then pStepProgressor.Hide()
        End Try
ExitTry:
        ' Return Nothing gives 0 as a Long; the real outcome is carried in msgReturn.
        Return Nothing
    End Function
End Class
