' An ArcMap command that charts and maps mercury deposition for the study-area features the user
' has selected, using an OLE DB database and a table of stored SQL statements. OnClick opens the
' shared connection, from the configured string or one typed into a prompt form, and calls
' PlotDepositionWp. PlotDepositionWp resolves the StudyArea, ModelGrid and GraphValues layers
' through the framework and hands them to PlotDepositionWk. PlotDepositionWk rebuilds the
' AreaFraction, DepositionSet, DepositionChart and DepositionMap tables and writes one GraphValues
' row per chart slice. It then shows the chart, joins DepositionMap to the grid layer or both, and
' closes the connection in its Finally block. OnCreate must run first, because OnClick depends on
' the application reference it stores.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Collections
Imports System.IO
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework

Imports TeeChart
Imports Steema.TeeChart
Imports Steema.TeeChart.Styles


''' <summary>
''' Registered for COM through the three GUID constants below, and derived from BaseCommand, so
''' ArcMap reads the caption, category, bitmap and help settings from the protected fields that the
''' constructor fills in.
''' </summary>
<ComClass(GenerateDepositionChart.ClassId, GenerateDepositionChart.InterfaceId, GenerateDepositionChart.EventsId)> _
Public Class GenerateDepositionChart
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1D183ADF-4EBB-4622-AA63-12C91E7959E1"
    Public Const InterfaceId As String = "6F1EE008-BCE2-4736-9B6F-6082C8BA7E04"
    Public Const EventsId As String = "7013050A-D43E-40AF-9C61-9F57AFC2AF6A"
#End Region

#Region "Class Data"
    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application. OnClick reads the
    ''' document through it, so a click before a successful OnCreate fails inside OnClick's Try and
    ''' is reported as an activation failure.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String
    ''' <summary>
    ''' Opened in OnClick and shared by PlotDepositionWk and GetBoundaryRange for every query they
    ''' run. The Finally blocks of both OnClick and PlotDepositionWk close it when it is open and
    ''' set it to Nothing.
    ''' </summary>
    Private m_connection As OleDbConnection
    ''' <summary>
    ''' Holds the connection string that actually opened, whether it came from the configuration or
    ''' the prompt form. PlotDepositionWk reuses it to open an OLE DB workspace so that
    ''' DepositionMap can be joined to the grid layer.
    ''' </summary>
    Private m_connString As String
    ''' <summary>
    ''' Maps a trimmed source name to its source ID as a Long, while m_sourceDescList holds the
    ''' reverse mapping. SortedList.Add throws on a duplicate key, so a repeated name or ID in the
    ''' source query stops the loading loop, and the error text is returned to the caller.
    ''' </summary>
    Private m_sourceValueList As New SortedList
    Private m_sourceDescList As New SortedList
    ''' <summary>
    ''' Boundary name-to-ID and ID-to-name lists, filled from the SelectBoundaries query in the same
    ''' way as the source lists.
    ''' </summary>
    Private m_bndValueList As New SortedList
    Private m_bndDescList As New SortedList
    ''' <summary>
    ''' Group name-to-ID and ID-to-name lists, read from the GroupName table. m_groupDescList
    ''' supplies the SOURCE_NAME written for every merged group slice.
    ''' </summary>
    Private m_groupValueList As New SortedList
    Private m_groupDescList As New SortedList
    ''' <summary>
    ''' Maps a group ID (Long) to a SortedList of the source IDs that belong to that group. In the
    ''' inner list each ID is both the key and the value, so membership is tested with ContainsKey.
    ''' </summary>
    Private m_groupSourceIDRef As New SortedList
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Fills the BaseCommand display fields and loads the command bitmap. Any failure is shown in a
    ''' message box and is not rethrown, so the command object is still created even if, for
    ''' example, its icon is missing.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Define the properties of the command
        Try
            m_caption = "Display Deposition"
            m_category = "MiviBex"
            m_message = "Display Deposition"  'localizable text 
            m_toolTip = "Display Deposition" 'localizable text 
            m_name = "DisplayDeposition"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_helpID = 217
            m_helpTopic = m_caption

            ' The resource name must match the full manifest name of the embedded bitmap. If it
            ' does not, no stream is found, the bitmap cannot be built, and the Catch below
            ' reports the error.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.MiviBex.AggregatorIcon1.bmp"))

        Catch ex As System.Exception
            'Trap any errors and display the error message
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"
    '''<summary>Occurs when this command is created</summary>
    '''<param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application is accepted as a hook. For any other host the fields stay
            ' Nothing and the command has no document to work on.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)

                m_doc = CType(m_app.Document, IMxDocument)

                m_helpFile = ApConfig.helpFileName
                ' Falls back to the caption when no topic was set, then converts the topic into
                ' the framework's help-topic form.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As System.Exception
            'Trap any errors and display the error message
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    '''<summary>Occurs when this command is clicked</summary>
    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, so the command always
            ' works against whichever map is active at that moment.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ' The map object is stored through its IActiveView interface.
            m_activeView = m_map
            m_mouseCursor = New MouseCursor

            'Check that the document is saved and if it isn't then cancel the operation
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            ' Reads the ConnectionString parameter of the MiviBex function from the tools
            ' configuration, with an empty default. An empty or invalid string makes the Open call
            ' below fail and brings up the prompt.
            Dim connectionString As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")

            m_connection = New OleDbConnection(connectionString)
            ' When the first Open fails, the user is prompted through the shared connection form.
            ' This happens only when that form is not already held in the shared slot.
            Try
                m_connection.Open()
            Catch ex As Exception
                If (ApConfigIXDEZO.frmConnection Is Nothing) Then
                    ApConfigIXDEZO.frmConnection = New frmConnection
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    ' Checks whether the shared form reference was cleared while the dialog was
                    ' open. If so, there is no string to read.
                    If (ApConfigIXDEZO.frmConnection Is Nothing) Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    ' Cancel on the connection form ends the command silently and frees the shared
                    ' slot for the next attempt.
                    If (ApConfigIXDEZO.frmConnection.m_cancel = True) Then
                        ApConfigIXDEZO.frmConnection = Nothing
                        Exit Sub
                    End If
                    ' The chosen string is trimmed before use, and the shared form reference is
                    ' released so that a later failure builds a fresh form.
                    connectionString = Trim(ApConfigIXDEZO.frmConnection.cboConnString.Text)
                    ApConfigIXDEZO.frmConnection = Nothing
                    If connectionString = "" Then
                        MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    m_connection = New OleDbConnection(connectionString)
                    ' This second Open is not wrapped in its own Try. If the typed string also
                    ' fails, the outer Catch reports it as an activation failure.
                    m_connection.Open()
                End If
            End Try

            ' Only a string that opened successfully is remembered for the later workspace join.
            m_connString = connectionString
            ' Passing 0 means any message returned by the charting code is shown to the user.
            Me.PlotDepositionWp(0)
        Catch ex As System.Exception
            'Trap any errors and display the error message
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, m_caption, False, -1)
        Finally
            ' Closes the connection only when it is still open. PlotDepositionWk normally closes
            ' it first and sets it to Nothing, so this mostly covers failures that happen before
            ' that method runs.
            If Not m_connection Is Nothing Then
                If (m_connection.State = ConnectionState.Open) Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
        End Try
    End Sub

#End Region

#Region "Code Behind Module"

    ''' <summary>
    ''' Describes the layers and fields the charting needs, asks the framework to match them against
    ''' the current map, and validates the result before calling PlotDepositionWk. A non-zero silent
    ''' value suppresses the final message, but errors thrown here are still shown by the Catch.
    ''' </summary>
    Private Function PlotDepositionWp(ByVal silent As Integer) As Long
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If
            Dim apLayers As ApLayers
            apLayers = New ApLayers
            Dim apLayer As ApLayer
            ' The StudyArea polygon feature layer must already exist, because E_CanNotCreate
            ' forbids creating it.
            apLayer = apLayers.Create("StudyArea", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)
            ' The ModelGrid polygon layer must already exist and must carry an integer CELL_ID
            ' field (E_Yes). The grid is later joined to DepositionMap on this field.
            apLayer = apLayers.Create("ModelGrid", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)
            Dim apFields As ApFields
            Dim apField As ApField
            apFields = apLayer.Fields
            apField = apFields.Create("CELL_ID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            ' GraphValues is a table that may be created or appended. Its SOURCE_NAME string and
            ' CELL_VALUE double fields are checked or created, and PlotDepositionWk writes one row
            ' into it for each chart slice.
            apLayer = apLayers.Create("GraphValues", False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            apField = apFields.Create("SOURCE_NAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("CELL_VALUE", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            Dim varList As dCollection
            varList = New dCollection
            ' Each entry is keyed by a framework resource string and carries the dialog title,
            ' help file path, help topic, a verify flag of 0, the map name and the configuration
            ' node for the layer lookup.
            varList.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            varList.Add(ApConfig.AppPath & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            varList.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            varList.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            varList.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            varList.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

            ' The returned collection holds the resolved ApLayers under key "0". When resolution
            ' stopped, key "1" holds an ApError instead.
            varList = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, varList)
            Dim errMsg As String
            If varList Is Nothing Then
                errMsg = "Problem with input themes." & "  Operation cancelled!"
                Throw (New System.ApplicationException(errMsg))
            Else
                apLayers = varList.GetValue(CStr(0))
                If apLayers Is Nothing Then
                    Dim apErr As ApError
                    apErr = varList.GetValue(CStr(1))
                    If Not apErr Is Nothing Then
                        errMsg = "Problem with input themes." & "  Operation cancelled!"
                        ' An error whose message is the text "20000" ends the run without a
                        ' message. Any other error is rethrown with its own text placed before the
                        ' standard notice.
                        If apErr.Message <> CStr(20000) Then
                            errMsg = apErr.ToString & " " & errMsg
                            Throw (New System.ApplicationException(errMsg))
                        End If
                    End If
                    ' No layers and no reportable error: the run ends quietly.
                    Exit Function
                Else
                    'Check to see that the count of source layers collection is > 0, else exit
                    If apLayers.Count = 0 Then
                        errMsg = "Problem with input layers," & "Operation cancelled!"
                        Throw (New System.ApplicationException(errMsg))
                    End If
                End If
            End If
            Dim msgReturned As String
            ' msgReturned receives any text PlotDepositionWk wants shown. This is either an
            ' exception's full text or a notice such as the empty-selection message, and it stays
            ' empty on success or cancel.
            PlotDepositionWk(apLayers, m_caption, msgReturned)
            If silent = 0 AndAlso msgReturned <> "" Then
                MsgBox(msgReturned, MsgBoxStyle.Information, m_caption)
            End If
        Catch ex As Exception
            ' Every exception raised in this method, including the ones it throws itself, ends up
            ' in an information box titled "DisplayTotalWp".
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try
    End Function

    ''' <summary>
    ''' Carries out the full run. It checks that the intersect table exists, collects the selected
    ''' study-area OIDs and their grid cell IDs, and loads the sources, boundaries and groups into
    ''' the selection form, which it shows modally. It then rebuilds the working tables through
    ''' stored SQL and sums deposition per source, group and boundary into GraphValues and the chart
    ''' lists. Finally it draws the chart, renders the joined grid, or both. Any failure stops the
    ''' run with the text placed in msgReturn, and the Finally block always releases cursors, closes
    ''' the connection and clears the shared form.
    ''' </summary>
    Public Function PlotDepositionWk( _
                  ByVal apLayers As ApLayers, _
                  ByVal title As String, _
                 ByRef msgReturn As String) As Long
        Dim cursor As ICursor
        Dim areaFeatures As IFeatureCursor
        Dim gridFeatures As IFeatureCursor
        Dim myCommand As OleDbCommand
        Dim featureCursor As IFeatureCursor
        Dim cellValueArray As New ArrayList
        Dim sourceDescArray As New ArrayList
        ' Records whether an edit session was already active on entry. The Finally block then
        ' stops only a session that began during this run, for example one started by the row
        ' writes to GraphValues.
        Dim blnWasEditing As Boolean = False
        Try
            If Not ApConfigWork.Editor Is Nothing Then blnWasEditing = (ApConfigWork.Editor.EditState = esriEditState.esriStateEditing)
            Dim studyareaApLayer As ApLayer

            studyareaApLayer = apLayers.GetApLayerByTagName("StudyArea")
            Dim areaFeatureLayer As IFeatureLayer
            areaFeatureLayer = studyareaApLayer.pLayer
            Dim areaFeatureClass As IFeatureClass
            areaFeatureClass = areaFeatureLayer.FeatureClass
            ' Re-resolves each ApField's index against the real feature class. The .index values
            ' used later to write CELL_VALUE and SOURCE_NAME depend on this step.
            studyareaApLayer.Fields.UpdateFieldsIndex(areaFeatureClass)
            Dim apGridLayer As ApLayer
            apGridLayer = apLayers.GetApLayerByTagName("ModelGrid")
            Dim gridFeatureLayer As IFeatureLayer
            gridFeatureLayer = apGridLayer.pLayer
            Dim gridFeatureClass As IFeatureClass
            gridFeatureClass = gridFeatureLayer.FeatureClass
            apGridLayer.Fields.UpdateFieldsIndex(gridFeatureClass)
            Dim apCellIDField As ApField
            apCellIDField = apGridLayer.Fields.GetApFieldByTagName("CELL_ID")
            Dim apGraphLayer As ApLayer
            apGraphLayer = apLayers.GetApLayerByTagName("GraphValues")
            Dim table As ITable
            table = apGraphLayer.pTable
            apGraphLayer.Fields.UpdateFieldsIndex(table)
            Dim apFieldValue As ApField
            Dim apFieldSource As ApField
            apFieldValue = apGraphLayer.Fields.GetApFieldByTagName("CELL_VALUE")
            apFieldSource = apGraphLayer.Fields.GetApFieldByTagName("SOURCE_NAME")

            ' The intersect table is named after the study-area dataset with "_INT" appended. For
            ' example, dataset "StudyArea" gives "StudyArea_INT". It must already have been
            ' produced by the Intersect Study Area function.
            Dim intersectAreaFC As String = CType(areaFeatureClass, IDataset).Name & "_INT"
            Dim sqlString As String = "select * from " & intersectAreaFC

            Dim reader As OleDbDataReader

            Try
                ' A probe query only: the reader is opened and closed at once. Any failure,
                ' typically a missing table, is treated as the intersect step not having been run.
                myCommand = New OleDbCommand(sqlString, m_connection)
                myCommand.CommandTimeout = 0
                reader = myCommand.ExecuteReader()
                reader.Close()

            Catch ex As Exception
                ApConfigG.ShowMessage("You need to run the function Intersect Study Area first.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End Try

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Getting the selection from the area layer"
            'Get the selection from the area layer
            Dim areaSelectionSet As ISelectionSet
            ' Only the features currently selected in the study-area layer are processed, never
            ' the whole layer.
            areaSelectionSet = CType(areaFeatureLayer, IFeatureSelection).SelectionSet
            ' An empty selection is not an error. The notice goes back through msgReturn and is
            ' shown by PlotDepositionWp unless the call is silent.
            If areaSelectionSet.Count = 0 Then
                msgReturn = "There are no selected features in layer " & studyareaApLayer.Name & "." & vbCrLf & "Please select at least one feature and try again."
                Exit Function
            End If

            m_app.StatusBar.Message(0) = "Getting the selection from the grid layer"
            'Get the features selected in the study area layer
            Dim cell_id As Object
            Dim gridFeature As IFeature
            Dim listCellID As String = ""
            Dim featID As String = ""
            Dim areaFeatureOID As Object
            ' A Nothing filter returns every selected feature. Non-recycling mode is used, so each
            ' returned feature is a separate object.
            areaSelectionSet.Search(Nothing, False, areaFeatures)

            gridFeature = areaFeatures.NextFeature

            Dim i As Integer = 0
            Do While Not gridFeature Is Nothing
                areaFeatureOID = gridFeature.OID
                ' Each selected study-area OID must have at least one row in the intersect table
                ' with that AREA_ID. The first OID without rows ends the run with a prompt to
                ' rerun the intersect for the selection.
                sqlString = "select count(*) from " & intersectAreaFC & " where AREA_ID =" & areaFeatureOID
                myCommand = New OleDbCommand(sqlString, m_connection)
                myCommand.CommandTimeout = 0
                If CInt(myCommand.ExecuteScalar) = 0 Then
                    ApConfigG.ShowMessage("You need to run the function Intersect Study Area first for the selected study area feature(s).", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                    Exit Function
                End If
                ' Builds a parenthesised OID list. For example, OIDs 3, 7 and 12 give "(3,7,12)".
                ' The list is appended to the SelectCellIDs query and substituted for AreaIDString
                ' in the AreaFraction query.
                If i = 0 Then
                    featID = "(" & CStr(gridFeature.OID)
                Else
                    featID = featID & "," & areaFeatureOID
                End If
                i = i + 1
                gridFeature = areaFeatures.NextFeature
            Loop
            featID = featID & ")"
            If Not areaFeatures Is Nothing Then
                ' Released as soon as the loop is done and set to Nothing, so the Finally block
                ' does not release the same cursor again.
                Marshal.ReleaseComObject(areaFeatures)
                areaFeatures = Nothing
            End If

            ' Get the SQL query from table ArcHydroSQLString via the ApConfigIXDEZO classModule.
            Dim query As String
            Dim queryModelBoundary As String
            Dim queryBoundarySum As String
            Dim queryDeposition As String
            Dim sqlQueryTable As ITable
            Dim source_id As Object
            Dim cellIDList As New Hashtable
            Dim sourceList As New Hashtable

            ' Every statement below is looked up by key in the shared SQL query table. Each
            ' required key that returns an empty string ends the run with a message.
            sqlQueryTable = ApConfigIXDEZO.SQLQueryTable

            query = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "SelectSources")
            If query = "" Then
                ApConfigG.ShowMessage("SQL query string to select sources is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            queryBoundarySum = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "SelectBoundaries")
            If queryBoundarySum = "" Then
                ApConfigG.ShowMessage("SQL query string to select boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            queryModelBoundary = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "SelectModelBoundaries")
            If queryModelBoundary = "" Then
                ApConfigG.ShowMessage("SQL query string to select moldel boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            ' The DepositionSet statement is stored in two parts, which are joined with a space.
            ' The cell ID list is appended to the end of it later, before it runs.
            queryDeposition = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DepositionSet1") & " " & ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DepositionSet2")
            If queryDeposition = "" Then
                ApConfigG.ShowMessage("SQL query string to create depositionset table for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Dim queryDepositionSum1 As String
            Dim queryDepositionSum2 As String
            Dim queryBoundaryID As String
            Dim queryDepositionBackGround As String
            Dim queryDepositionTotal As String
            Dim querySliceDomain As String
            Dim querySliceSources As String

            ' The two halves wrap the selected source ID list. The statement run later is
            ' DepositionSum1, a space, the list such as "(4,9)", a space, then DepositionSum2.
            queryDepositionSum1 = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DepositionSum1")
            If queryDepositionSum1 = "" Then
                ApConfigG.ShowMessage("SQL query string1 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            queryDepositionSum2 = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DepositionSum2")
            If queryDepositionSum2 = "" Then
                ApConfigG.ShowMessage("SQL query string2 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            ' Populate the source and uncertainty boundary lists if the user form is being newly created.
            ' Saved for other functions to use again if the user form has already been created. 
            Dim group_id As Object
            ' The source, boundary and group lists are rebuilt only when the shared selection form
            ' is Nothing. This method's Finally block sets that form back to Nothing, so a later
            ' call rebuilds both the lists and the form.
            If (ApConfigIXDEZO.frmSelectSources Is Nothing) Then
                Dim columnName, groupSQL As String
                Dim sourceID As Object
                Dim boundaryValue As Object
                Dim groupName As Object
                Dim cmdGroupIDRef As OleDbCommand
                Dim readerGroupIDRef As OleDbDataReader
                Dim sourceIDRefList As SortedList
                Dim countList As Integer
                Dim selectSourcesForm As frmSelectSources

                ' The lists are cleared first because SortedList.Add throws on a key left over
                ' from an earlier run.
                m_sourceValueList.Clear()
                m_sourceDescList.Clear()
                m_bndValueList.Clear()
                m_bndDescList.Clear()
                m_groupValueList.Clear()
                m_groupDescList.Clear()
                m_groupSourceIDRef.Clear()
                selectSourcesForm = New frmSelectSources

                myCommand = New OleDbCommand(query, m_connection)
                myCommand.CommandTimeout = 0
                countList = 0
                Try
                    reader = myCommand.ExecuteReader()

                    Do While reader.Read()
                        sourceID = reader.GetValue(0)
                        ' Rows with a null ID or a null name are skipped, so they never appear in
                        ' the list boxes.
                        If Not IsDBNull(sourceID) And Not IsDBNull(reader.GetValue(1)) Then
                            columnName = Trim(CStr(reader.GetValue(1)))
                            ' The name goes into both list boxes, and every domain entry is
                            ' preselected. countList tracks the index of the item just added,
                            ' because skipped rows leave gaps in the reader's row numbering.
                            m_sourceValueList.Add(columnName, CLng(sourceID))
                            m_sourceDescList.Add(CLng(sourceID), columnName)
                            selectSourcesForm.lbContributors.Items.Add(columnName)
                            selectSourcesForm.lbDomain.Items.Add(columnName)
                            selectSourcesForm.lbDomain.SetSelected(countList, True)
                            countList = countList + 1
                        End If
                    Loop
                    reader.Close()
                Catch ex As Exception
                    ' ToString carries the exception type and stack as well as the message. A
                    ' duplicate source name or ID also ends the run here.
                    msgReturn = ex.ToString
                    Exit Function
                End Try

                myCommand = New OleDbCommand(queryBoundarySum, m_connection)
                myCommand.CommandTimeout = 0

                Try
                    reader = myCommand.ExecuteReader()

                    Do While reader.Read()
                        ' The untrimmed column value goes into the combo box, while the trimmed
                        ' name keys the lists. A boundary name with surrounding spaces therefore
                        ' shows differently from its list key.
                        boundaryValue = reader.GetValue(0)
                        columnName = Trim(CStr(reader.GetValue(1)))
                        selectSourcesForm.cboBndSource.Items.Add(reader.GetValue(1))
                        m_bndValueList.Add(columnName, CLng(boundaryValue))
                        m_bndDescList.Add(CLng(boundaryValue), columnName)
                    Loop
                    reader.Close()
                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try

                ' The group query is fixed rather than read from the query table. A failure is
                ' swallowed, which leaves the group lists empty or partly filled and the group
                ' list boxes short.
                groupSQL = "SELECT GROUP_ID, GROUP_NAME FROM GroupName"
                myCommand = New OleDbCommand(groupSQL, m_connection)
                myCommand.CommandTimeout = 0
                Try
                    reader = myCommand.ExecuteReader()
                    Do While reader.Read()
                        group_id = reader.GetValue(0)
                        groupName = Trim(CStr(reader.GetValue(1)))
                        m_groupValueList.Add(Trim(CStr(groupName)), CLng(group_id))
                        m_groupDescList.Add(CLng(group_id), Trim(CStr(groupName)))
                        selectSourcesForm.lbGroupsSources.Items.Add(groupName)
                        selectSourcesForm.lbGroupsDomain.Items.Add(groupName)
                    Loop
                    reader.Close()
                Catch ex As Exception

                End Try

                'Get the source_ID in GroupIDRef table for each group
                Dim key As String
                ' For each group, its member source IDs are read from GroupIDRef. A failure for
                ' one group is swallowed, so that group gets no entry in m_groupSourceIDRef.
                For Each key In m_groupValueList.Keys
                    group_id = m_groupValueList.Item(key)
                    groupSQL = "SELECT SOURCE_ID FROM GroupIDRef WHERE GROUP_ID = " & group_id
                    cmdGroupIDRef = New OleDbCommand(groupSQL, m_connection)
                    Try
                        readerGroupIDRef = cmdGroupIDRef.ExecuteReader()
                        sourceIDRefList = New SortedList
                        Do While readerGroupIDRef.Read()
                            sourceID = readerGroupIDRef.GetValue(0)
                            ' Each source ID is used as both key and value. A duplicate ID within
                            ' one group throws, and the whole group is skipped through the
                            ' swallowed Catch.
                            sourceIDRefList.Add(CLng(Trim(CStr(sourceID))), CLng(sourceID))
                        Loop
                        readerGroupIDRef.Close()
                        m_groupSourceIDRef.Add(CLng(Trim(CStr(group_id))), sourceIDRefList)
                    Catch ex As Exception

                    End Try

                Next

                ' The form receives references to these same SortedList objects, not copies. The
                ' boundary value list and the group description list are not handed over.
                ApConfigIXDEZO.frmSelectSources = selectSourcesForm
                ApConfigIXDEZO.frmSelectSources.m_sourceDescList = m_sourceDescList
                ApConfigIXDEZO.frmSelectSources.m_sourceValueList = m_sourceValueList
                ApConfigIXDEZO.frmSelectSources.m_bndDescList = m_bndDescList
                ApConfigIXDEZO.frmSelectSources.m_groupValueList = m_groupValueList
                ApConfigIXDEZO.frmSelectSources.m_groupSourceIDRef = m_groupSourceIDRef
            End If

            'Get the default chart title 
            Dim paramString As String
            ' The default chart title comes from the Header parameter and is written into the form
            ' before every showing.
            paramString = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "Header", "", "")
            ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text = paramString

            ' Shown modally, so execution waits here until the user confirms or cancels the
            ' selection.
            ApConfigIXDEZO.frmSelectSources.ShowDialog()

            'User might selection cancel. Quit the code if cancel_Clicked
            If (ApConfigIXDEZO.frmSelectSources Is Nothing) Then
                ' Cancel clears msgReturn, so PlotDepositionWp shows nothing.
                msgReturn = ""
                Exit Function
            Else
                If (ApConfigIXDEZO.frmSelectSources.m_bCancel) Then
                    msgReturn = ""
                    Exit Function
                End If
            End If

            ' Select the CellIDs in the study area

            query = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "SelectCellIDs")
            If query = "" Then
                ApConfigG.ShowMessage("SQL query string to select CellIDs for charting is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            Else
                ' "TableName" in the stored query is replaced with the intersect table name, and
                ' the OID list such as "(3,7,12)" is appended. The stored text must therefore end
                ' so that the list completes its condition.
                query = query.Replace("TableName", intersectAreaFC) & " " & featID
            End If

            i = 0
            Try
                myCommand = New OleDbCommand(query, m_connection)
                myCommand.CommandTimeout = 0
                reader = myCommand.ExecuteReader()

                ' Builds the cell ID list in the same form, for example "(101,102,115)". It is
                ' later appended to the DepositionSet statement and substituted for CellIDString.
                Do While reader.Read()
                    cell_id = reader.GetValue(0)
                    If i = 0 Then
                        listCellID = "(" & cell_id
                    Else
                        listCellID = listCellID & "," & cell_id
                    End If
                    i = i + 1
                Loop
                reader.Close()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try
            listCellID = listCellID & ")"

            ' Get the cell size from XML
            m_app.StatusBar.Message(0) = "Compute domain area..."
            Dim cellArea As String
            ' Cell area in square kilometres, taken from configuration. An empty or non-numeric
            ' value is replaced by "144". The value is kept as a string because it is also pasted
            ' into SQL text in place of "CellArea".
            cellArea = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "CellAreaKm2", "", "")
            If Not IsNumeric(cellArea) Then
                cellArea = CStr(144)
            End If

            ' Create the AreaFraction table. First, delete the table from the database.

            Dim delareafractionTable As String
            Dim creareafractionTable As String = ""
            Dim domainArea As Double

            ' The AreaFraction table is dropped and then recreated. Errors from the drop are
            ' ignored, so a run against a database that lacks the table still proceeds.
            delareafractionTable = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DropAreaFraction")
            If delareafractionTable = "" Then
                ApConfigG.ShowMessage("SQL query string to drop AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Try
                myCommand = New OleDbCommand(delareafractionTable, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            'Recreate the AreaFraction table

            creareafractionTable = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeAreaFraction")
            If creareafractionTable = "" Then
                ApConfigG.ShowMessage("SQL query string to create AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            ' TableName and AreaIDString are replaced so that the recreated AreaFraction covers
            ' only the selected study-area features.
            creareafractionTable = creareafractionTable.Replace("TableName", intersectAreaFC)
            creareafractionTable = creareafractionTable.Replace("AreaIDString", featID)

            Try
                myCommand = New OleDbCommand(creareafractionTable, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try

            query = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDomainArea")
            If query = "" Then
                ApConfigG.ShowMessage("SQL query string to compute the sum of domain area is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Try
                myCommand = New OleDbCommand(query, m_connection)
                myCommand.CommandTimeout = 0

                ' The scalar returned by ComputeDomainArea is multiplied by the cell area. For
                ' example, 25.5 with the default 144 gives 3672, which later appears as the
                ' chart's Total Area. A null scalar fails in CDbl and ends the run through the
                ' Catch.
                domainArea = CDbl(myCommand.ExecuteScalar())
                If IsNumeric(domainArea) Then
                    domainArea = domainArea * CDbl(cellArea)
                Else
                    msgReturn = "Domain area is not numeric."
                    Exit Function
                End If
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try

            m_app.StatusBar.Message(0) = "Populate table DepositionSet..."
            Dim delDepositionSet As String
            Dim delDepositionChart As String
            Dim delDepositionMap As String

            ' The DepositionSet table is dropped before being rebuilt. As with AreaFraction,
            ' errors from the drop are ignored.
            delDepositionSet = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DropDepositionSet")
            If delDepositionSet = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionSet table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Try
                myCommand = New OleDbCommand(delDepositionSet, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            ' Compute the DepositionSet table
            queryDeposition = queryDeposition & " " & listCellID
            ' Rebuilds DepositionSet from the two stored parts with the selected cell list
            ' appended.
            Try
                myCommand = New OleDbCommand(queryDeposition, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try

            ' The chart and map tables are dropped with errors ignored, so the later statements
            ' start from a state with no old copies.
            delDepositionChart = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DropDepositionChart")
            If delDepositionChart = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Try
                myCommand = New OleDbCommand(delDepositionChart, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            delDepositionMap = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "DropDepositionMap")
            If delDepositionMap = "" Then
                ApConfigG.ShowMessage("SQL query string to drop DepositionMap table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            Try
                myCommand = New OleDbCommand(delDepositionMap, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            m_app.StatusBar.Message(0) = "Populate table DepositionChart..."
            Dim computeDepositionChart As String
            Dim currentValue As Double
            Dim listSources As String
            ' currentValue sums everything charted as an individual source, group or boundary
            ' slice. totalValue holds the domain total, and their difference becomes the "Other
            ' sources" slice.
            currentValue = 0

            computeDepositionChart = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionChart")
            If computeDepositionChart = "" Then
                ApConfigG.ShowMessage("SQL query string to compute DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            Try
                ' ComputeDepositionChart runs exactly as stored, with no placeholders replaced.
                myCommand = New OleDbCommand(computeDepositionChart, m_connection)
                myCommand.CommandTimeout = 0
                Dim numRecords As Long
                numRecords = myCommand.ExecuteNonQuery()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try

            ' Calculate the deposition sum from the selected sources in each cellID selected.
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Plotting total deposition from selected sources"
            Dim totalValue As Double = 0.0
            Dim source_order As Integer
            Dim sourceIDList As Object
            Dim selectedGroupSourceIDRef As SortedList
            Dim imax As Integer
            Dim cellSum As Object
            Dim sources As Object

            ' Set the whole domain as the slice sources when the user selected standard deposition.
            If ApConfigIXDEZO.frmSelectSources.radSlice.Checked Then
                ' In slice mode every group selection is cleared and every contributor is
                ' selected. listSources then covers all sources, and no source is merged into a
                ' group.
                For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.Items.Count - 1
                    ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SetSelected(i, False)
                Next
                For i = 0 To ApConfigIXDEZO.frmSelectSources.lbContributors.Items.Count - 1
                    ApConfigIXDEZO.frmSelectSources.lbContributors.SetSelected(i, True)
                Next
            End If

            ' Each selected contributor name is turned into its ID through the name-to-ID list.
            ' For example, three selected names give a list such as "(4,9,17)".
            imax = ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count - 1

            For i = 0 To imax
                sourceIDList = m_sourceValueList(ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems(i))
                If i = 0 Then
                    listSources = "(" & CStr(sourceIDList)
                Else
                    listSources = listSources & "," & CStr(sourceIDList)
                End If
            Next
            listSources = listSources & ")"

            Dim listDomainSources As String
            ' The domain source list is built the same way from the domain list box. It is used
            ' only when the domain total comes from ComputeDepositionDomain.
            imax = ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count - 1

            For i = 0 To imax
                sourceIDList = m_sourceValueList(ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems(i))
                If i = 0 Then
                    listDomainSources = "(" & CStr(sourceIDList)
                Else
                    listDomainSources = listDomainSources & "," & CStr(sourceIDList)
                End If
            Next
            listDomainSources = listDomainSources & ")"

            Dim cellvalueList As ArrayList
            Dim sourceDescList As ArrayList

            cellvalueList = New ArrayList
            sourceDescList = New ArrayList

            Dim NumContributors As Integer
            Dim NumDomain As Integer

            ' In contributor mode every selected contributor is charted. Otherwise the number
            ' typed in cboSlicesSources limits charting to that many leading rows of the sum
            ' query. Non-numeric text makes CInt throw, and the run ends in the outer Catch.
            If ApConfigIXDEZO.frmSelectSources.radContributors.Checked Then
                NumContributors = ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count
            Else
                NumContributors = CInt(ApConfigIXDEZO.frmSelectSources.cboSlicesSources.Text)
            End If

            ' A domain slice count is used only in slice-domain mode. Otherwise it is 0, so the
            ' reading loop adds nothing to totalValue and ComputeDepositionDomain supplies the
            ' total instead.
            If ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked Then
                NumDomain = CInt(ApConfigIXDEZO.frmSelectSources.cboSlicesDomain.Text)
            Else
                NumDomain = 0
            End If

            source_order = 0
            Dim hashList As New Hashtable

            ' For every selected group, each member source that is a known source is entered in
            ' hashList as source ID text mapped to group ID. The reading loop uses this to merge
            ' sources into their group's slice.
            For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                group_id = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(i))
                selectedGroupSourceIDRef = m_groupSourceIDRef(group_id)
                For Each sources In selectedGroupSourceIDRef.Keys
                    If (m_sourceDescList.ContainsKey(sources)) Then
                        ApConfigBasic.HashtableAddValue(hashList, CStr(sources), group_id, False)
                    End If
                Next
            Next

            source_order = 0
            Dim queryDepositionFromChart As String
            Dim sourceDescHash As New Hashtable
            Dim row As IRow
            Dim newRow As IRow
            Dim queryFilter As IQueryFilter
            Dim searchCursor As ICursor
            ' The summing statement is assembled from its two stored halves around the selected
            ' source list.
            queryDepositionFromChart = queryDepositionSum1 & " " & listSources & " " & queryDepositionSum2

            Try
                myCommand = New OleDbCommand(queryDepositionFromChart, m_connection)
                myCommand.CommandTimeout = 0
                reader = myCommand.ExecuteReader()
                Do While reader.Read()
                    source_id = reader.GetValue(0)
                    If (IsNumeric(source_id)) Then
                        source_id = CLng(source_id)
                    End If
                    cellSum = reader.GetValue(1)
                    ' Rows are counted in the order the query returns them. For example, with 3
                    ' contributors and 5 domain slices, rows 0 to 2 are charted, rows 0 to 4 are
                    ' added to totalValue, and reading stops at row 5.
                    If source_order > NumContributors - 1 And source_order > NumDomain - 1 Then
                        Exit Do
                    End If
                    If source_order <= NumContributors - 1 Then
                        ' A source that belongs to a selected group is merged into that group's
                        ' slice. Any other source gets a GraphValues row of its own.
                        If "" & ApConfigBasic.HashtableGetValue(hashList, CStr(source_id), Nothing, True) <> "" Then
                            Dim groupID As Object
                            groupID = ApConfigBasic.HashtableGetValue(hashList, CStr(source_id), Nothing, True)
                            ' The group already has a row, because sourceDescHash holds its
                            ' running value. That row is found by SOURCE_NAME and increased in
                            ' place. Apostrophes are doubled for SQL, so a name such as A'B
                            ' becomes 'A''B'.
                            If "" & ApConfigBasic.HashtableGetValue(sourceDescHash, CStr(groupID), Nothing, True) <> "" Then
                                Dim sourceString As String
                                sourceString = apFieldSource.Name & "='" & Replace(CStr(m_groupDescList(CLng(groupID))), "'", "''") & "'"
                                queryFilter = New QueryFilter
                                queryFilter.WhereClause = sourceString
                                searchCursor = table.Search(queryFilter, False)

                                'Only one row should fall in the condition source name = groupname but this is true only
                                'if the name used in Sources is the same as that used in Groups.
                                If Not searchCursor Is Nothing Then
                                    row = searchCursor.NextRow()

                                    If Not row Is Nothing Then
                                        Dim sourceValue As Object
                                        ' Adds the new sum to the stored CELL_VALUE and keeps the
                                        ' new running value in sourceDescHash, which later
                                        ' supplies the group's chart value.
                                        sourceValue = cellSum + row.Value(apFieldValue.index)
                                        row.Value(apFieldValue.index) = sourceValue
                                        row.Store()
                                        currentValue += cellSum
                                        ApConfigBasic.HashtableAddValue(sourceDescHash, CStr(groupID), sourceValue, True)
                                    End If
                                End If
                                If Not searchCursor Is Nothing Then
                                    Marshal.ReleaseComObject(searchCursor)
                                    searchCursor = Nothing
                                End If
                            Else
                                ' This is the first source seen for the group. It creates the
                                ' group row and starts the running value in sourceDescHash.
                                newRow = table.CreateRow
                                newRow.Value(apFieldSource.index) = "" & m_groupDescList(CLng(groupID))
                                newRow.Value(apFieldValue.index) = cellSum
                                newRow.Store()
                                currentValue += cellSum
                                ApConfigBasic.HashtableAddValue(sourceDescHash, CStr(groupID), cellSum, True)
                            End If
                        Else
                            ' An ungrouped source goes into the chart lists immediately. Group
                            ' slices are appended only after the boundary has been handled.
                            newRow = table.CreateRow
                            newRow.Value(apFieldSource.index) = m_sourceDescList(CLng(source_id))
                            newRow.Value(apFieldValue.index) = cellSum
                            newRow.Store()
                            cellvalueList.Add(FormatNumber(cellSum, 2))
                            sourceDescList.Add(m_sourceDescList(CLng(source_id)))
                            currentValue += cellSum
                        End If
                    End If

                    ' Only the first NumDomain rows count toward the domain total. The check is
                    ' separate from the contributor limit, so a row can count toward one limit and
                    ' not the other.
                    If source_order <= NumDomain - 1 Then totalValue = totalValue + cellSum

                    source_order = source_order + 1
                Loop
                reader.Close()
            Catch ex As Exception
                msgReturn = ex.ToString
                Exit Function
            End Try

            querySliceDomain = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionDomain")

            If querySliceDomain = "" Then
                ApConfigG.ShowMessage("SQL query string to compute Sum of domain deposition is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If

            ' Outside slice-domain mode, the domain total comes from ComputeDepositionDomain run
            ' over the selected domain source list. The result replaces the value accumulated in
            ' the loop, which is 0 in this mode.
            If Not ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked Then
                querySliceDomain = querySliceDomain & " " & listDomainSources
                Try
                    myCommand = New OleDbCommand(querySliceDomain, m_connection)
                    myCommand.CommandTimeout = 0
                    totalValue = CDbl(myCommand.ExecuteScalar())
                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try
            End If
            ' Compute the deposition from the selected sources.
            Dim sourceName As String
            ' The boundary to include is whatever text the boundary combo box shows.
            sourceName = ApConfigIXDEZO.frmSelectSources.cboBndSource.Text

            querySliceSources = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionSources")
            If querySliceSources = "" Then
                ApConfigG.ShowMessage("SQL query string to compute Sum of selected sources is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            ' CellArea and SourceIDString are replaced in the statement used when no boundary is
            ' chosen.
            querySliceSources = querySliceSources.Replace("CellArea", cellArea)
            querySliceSources = querySliceSources.Replace("SourceIDString", listSources)

            'Select the IDs of the selected boundary

            queryBoundaryID = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "SelectedBoundary")
            If queryBoundaryID = "" Then
                ApConfigG.ShowMessage("SQL query string to select Source ID for selected boundary is not defined in EPASQLString table in ArcHydro Schema Database!", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            Else
                ' The boundary name is placed in the statement with apostrophes doubled, in the
                ' same way as the group names.
                queryBoundaryID = queryBoundaryID.Replace("BoundaryName", Replace(sourceName, "'", "''"))
            End If

            'Compute the deposition from the selected boundary

            queryDepositionBackGround = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionBackGround")
            If queryDepositionBackGround = "" Then
                ApConfigG.ShowMessage("SQL query string to compute deposition from the boundary is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            queryDepositionBackGround = queryDepositionBackGround.Replace("CellArea", cellArea)
            ' CellIDString is replaced now. BoundaryID is replaced only once the boundary's ID is
            ' known.
            queryDepositionBackGround = queryDepositionBackGround.Replace("CellIDString", listCellID)

            'Compute the total deposition from all sources

            queryDepositionTotal = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionTotal1") & " " & ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionTotal2")
            If queryDepositionTotal = "" Then
                ApConfigG.ShowMessage("SQL query string to compute total deposition is not defined in EPASQLString table in ArcHydro Schema Database!", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            Else
                queryDepositionTotal = queryDepositionTotal.Replace("CellArea", cellArea)
                queryDepositionTotal = queryDepositionTotal.Replace("SourceIDString", listSources)
            End If

            'If no boundary is selected, queryBoundaryID should still select one record since the "None" option is
            'put in the table Sources in the database.
            ' The user might also select "None" option in the user interface so the value of queryBoundaryID should be checked
            ' against "None" before replacing the boundary name
            Dim boundary_ID As Object
            Dim cellValueBndTotal As Double
            ' With "None", no boundary is charted or added to any total. The background statement
            ' gets the ID -999, and only ComputeDepositionSources runs. If the range option is on,
            ' -999 is also what reaches GetBoundaryRange.
            If sourceName = "None" Then
                boundary_ID = -999
                queryDepositionBackGround = queryDepositionBackGround.Replace("BoundaryID", "-999")
                myCommand = New OleDbCommand(querySliceSources, m_connection)
                myCommand.CommandTimeout = 0
                Try
                    Dim numRecords As Long
                    numRecords = myCommand.ExecuteNonQuery()
                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try

            Else
                Try
                    ' Only the first row of the boundary lookup is used. A numeric value becomes a
                    ' Long, while a non-numeric value stops reading and is substituted as text.
                    myCommand = New OleDbCommand(queryBoundaryID, m_connection)
                    myCommand.CommandTimeout = 0
                    reader = myCommand.ExecuteReader()

                    ' Insert the boundary to the Deposition table and update the total deposition
                    Do While reader.Read()
                        boundary_ID = reader.GetValue(0)
                        If Not IsNumeric(boundary_ID) Then
                            Exit Do
                        Else
                            boundary_ID = CLng(boundary_ID)
                        End If
                        Exit Do
                    Loop
                    reader.Close()

                    queryDepositionBackGround = queryDepositionBackGround.Replace("BoundaryID", CStr(boundary_ID))

                    Try
                        myCommand = New OleDbCommand(queryDepositionBackGround, m_connection)
                        myCommand.CommandTimeout = 0
                        ' A failed background query is swallowed, so cellValueBndTotal keeps its
                        ' default of 0 and the boundary slice is charted as zero.
                        cellValueBndTotal = CDbl(myCommand.ExecuteScalar())

                    Catch ex As Exception

                    End Try
                    'Get the source_id in GroupIDRef table for the selected boundary_id
                    For i = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                        ' A boundary that is a member of a selected group is mapped to that group,
                        ' and then merged exactly as a grouped source would be.
                        group_id = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(i))
                        selectedGroupSourceIDRef = m_groupSourceIDRef(group_id)
                        If selectedGroupSourceIDRef.ContainsKey(CLng(boundary_ID)) Then
                            ApConfigBasic.HashtableAddValue(hashList, CStr(boundary_ID), group_id, False)
                        End If
                    Next

                    If "" & ApConfigBasic.HashtableGetValue(hashList, CStr(boundary_ID), Nothing, True) <> "" Then
                        Dim groupID As Object
                        groupID = ApConfigBasic.HashtableGetValue(hashList, CStr(boundary_ID), Nothing, True)
                        If "" & ApConfigBasic.HashtableGetValue(sourceDescHash, CStr(groupID), Nothing, True) <> "" Then
                            Dim sourceString As String
                            sourceString = apFieldSource.Name & "='" & Replace(CStr(m_groupDescList(CLng(groupID))), "'", "''") & "'"
                            queryFilter = New QueryFilter
                            queryFilter.WhereClause = sourceString
                            searchCursor = table.Search(queryFilter, False)

                            'Only one row should fall in the condition source name = groupname but this is true only
                            'if the name used in Sources is the same as that used in Groups.
                            If Not searchCursor Is Nothing Then
                                row = searchCursor.NextRow()

                                If Not row Is Nothing Then
                                    Dim sourceValue As Object
                                    sourceValue = cellValueBndTotal + row.Value(apFieldValue.index)
                                    row.Value(apFieldValue.index) = sourceValue
                                    row.Store()
                                    currentValue += cellValueBndTotal
                                    ' Unlike source sums, the boundary value is added to
                                    ' totalValue as well, because the domain total computed above
                                    ' covers sources only.
                                    totalValue += cellValueBndTotal
                                    ApConfigBasic.HashtableAddValue(sourceDescHash, CStr(groupID), sourceValue, True)
                                End If
                            End If
                            If Not searchCursor Is Nothing Then
                                Marshal.ReleaseComObject(searchCursor)
                                searchCursor = Nothing
                            End If
                        Else
                            newRow = table.CreateRow
                            newRow.Value(apFieldSource.index) = "" & m_groupDescList(CLng(groupID))
                            newRow.Value(apFieldValue.index) = cellValueBndTotal
                            newRow.Store()
                            currentValue += cellValueBndTotal
                            totalValue += cellValueBndTotal
                            ApConfigBasic.HashtableAddValue(sourceDescHash, CStr(groupID), cellValueBndTotal, True)
                        End If
                    Else
                        ' A boundary outside every selected group is charted under the name shown
                        ' in the combo box.
                        newRow = table.CreateRow()
                        newRow.Value(apFieldSource.index) = sourceName
                        newRow.Value(apFieldValue.index) = cellValueBndTotal
                        newRow.Store()
                        cellvalueList.Add(FormatNumber(cellValueBndTotal, 2))
                        sourceDescList.Add(sourceName)
                        currentValue += cellValueBndTotal
                        totalValue += cellValueBndTotal
                    End If
                    ' The boundary ID fills the BoundaryID placeholder of the total statement,
                    ' which then runs. A failure here ends the run.
                    queryDepositionTotal = queryDepositionTotal.Replace("BoundaryID", CStr(boundary_ID))
                    myCommand = New OleDbCommand(queryDepositionTotal, m_connection)
                    myCommand.CommandTimeout = 0
                    Try
                        Dim numRecords As Long
                        numRecords = myCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        msgReturn = ex.ToString
                        Exit Function
                    End Try

                Catch ex As Exception
                    msgReturn = ex.ToString
                    Exit Function
                End Try

            End If

            ' Group slices are appended after the individual sources and the boundary, in the
            ' Hashtable's enumeration order. The group ID text keys are converted back to Long to
            ' look up each group name.
            For Each sources In sourceDescHash.Keys
                cellSum = ApConfigBasic.HashtableGetValue(sourceDescHash, CStr(sources), Nothing, True)
                cellvalueList.Add(FormatNumber(cellSum, 2))
                sourceDescList.Add(m_groupDescList(CLng(sources)))
            Next

            Dim queryMaxDeposition As String
            Dim queryMinDeposition As String
            Dim maxValue As Double
            Dim minValue As Double

            ' The maximum and minimum deposition feed the class-breaks renderer. Failures are
            ' swallowed and leave them at 0.
            queryMaxDeposition = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionMax")

            If queryMaxDeposition = "" Then
                ApConfigG.ShowMessage("SQL query string to compute maximum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            myCommand = New OleDbCommand(queryMaxDeposition, m_connection)
            myCommand.CommandTimeout = 0
            Try
                maxValue = CDbl(myCommand.ExecuteScalar())
            Catch ex As Exception
            End Try

            queryMinDeposition = ApConfigIXDEZO.GetSQLQuery(sqlQueryTable, "ComputeDepositionMin")

            If queryMinDeposition = "" Then
                ApConfigG.ShowMessage("SQL query string to compute minimum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Function
            End If
            myCommand = New OleDbCommand(queryMinDeposition, m_connection)
            myCommand.CommandTimeout = 0
            Try
                minValue = CDbl(myCommand.ExecuteScalar())
            Catch ex As Exception
            End Try

            ' Add the rest of the domain as slice to the chart

            Dim sliceVisible As Boolean
            ' The remaining domain is shown as its own slice only when the number of charted
            ' contributors differs from the number of selected domain sources. For example, 10
            ' domain sources with 3 contributors adds "Other sources" worth totalValue minus
            ' currentValue.
            If NumContributors = ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count Then
                sliceVisible = False
            Else
                sliceVisible = True
            End If

            If sliceVisible = True Then
                newRow = table.CreateRow
                newRow.Value(apFieldSource.index) = "Other sources"
                newRow.Value(apFieldValue.index) = totalValue - currentValue
                newRow.Store()
                cellvalueList.Add(FormatNumber(totalValue - currentValue, 2))
                sourceDescList.Add("Other sources")
            End If

            ' The chart is built only when the chart check box is set. The map join further down
            ' is controlled separately.
            If ApConfigIXDEZO.frmSelectSources.chkChart.Checked Then
                Dim chartTitle As String
                Dim cellValueUnit As String

                chartTitle = ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text
                cellValueUnit = ""
                ' A non-empty configured Unit is appended to the title in parentheses. For
                ' example, title "Deposition" with unit "g/yr" gives "Deposition (g/yr)".
                cellValueUnit = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "Unit", "", "")

                Dim totalString As String
                Dim boundaryRangeMin As Double
                Dim boundaryRangeMax As Double
                Dim boundaryRangeString As String = ""

                'Draw the chart

                If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled = True And ApConfigIXDEZO.frmSelectSources.chkRange.Checked = True Then
                    If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled = True And ApConfigIXDEZO.frmSelectSources.chkRange.Checked = True Then
                        ' queryDepositionBackGround already has the chosen boundary's ID in place.
                        ' GetBoundaryRange rewrites that ID for every model boundary to find the
                        ' lowest and highest boundary totals.
                        Call GetBoundaryRange(m_connection, queryModelBoundary, queryDepositionBackGround, boundary_ID, boundaryRangeMin, boundaryRangeMax)
                    End If
                    boundaryRangeString = "Boundary Range  = " & FormatNumber(boundaryRangeMin, 2) & " g" & " - " & FormatNumber(boundaryRangeMax, 2) & " g"
                End If

                ' The total is shown with one decimal and the area with two. For example, 1234.56
                ' and 3672 give "Total mercury = 1,234.6 g. Total Area  = 3,672.00 Sq km.", with
                ' separators following the current culture.
                totalString = "Total mercury = " & FormatNumber(totalValue, 1) & " g" & ". Total Area  = " & FormatNumber(domainArea, 2) & " Sq km."
                If cellValueUnit <> "" Then
                    chartTitle = chartTitle & " (" & cellValueUnit & ")"
                End If
                Dim chartForm As New frmTeeChartPro3
                ' The value and description lists are parallel: entry i of each describes the same
                ' slice, because every slice was added to both lists in the same step.
                chartForm.SetValues(cellvalueList, sourceDescList, chartTitle, totalString, boundaryRangeString)
                ' For deposition percent chart, show the marks as percentages
                If ApConfigIXDEZO.frmSelectSources.radPct.Checked Then
                    ' In percentage mode the first series' marks show each slice's share instead
                    ' of its value.
                    chartForm.TChartDeposition.Series.Item(0).Marks.Style = MarksStyles.Percent
                    chartForm.TChartDeposition.Series.Item(0).PercentFormat = ("##.##%")
                End If
                ' Shown modelessly, so the method goes on to the map join while the chart stays
                ' open.
                chartForm.Show()


            End If

            ' Join the DepositionMap table in the database with the grid layer
            If ApConfigIXDEZO.frmSelectSources.chkMap.Checked Then

                Dim gdbSet As IPropertySet
                Dim gdbWorkspace As IFeatureWorkspace
                Dim gdbWorkspaceFact As IWorkspaceFactory
                Dim lutbl As ITable
                Dim lowColor As IRgbColor
                Dim midColor As IRgbColor
                Dim highColor As IRgbColor
                Dim numClasses As Integer = 4
                Dim classMethod As String = "Natural Breaks (Jenks)"

                gdbSet = New PropertySet
                ' The same connection string that worked for OLE DB is used to open a workspace,
                ' so ArcGIS can read the freshly built DepositionMap table.
                gdbSet.SetProperty("CONNECTSTRING", m_connString)

                gdbWorkspaceFact = New OLEDBWorkspaceFactory
                gdbWorkspace = gdbWorkspaceFact.Open(gdbSet, 0)

                Try
                    lutbl = gdbWorkspace.OpenTable("DepositionMap")
                    Dim pdataset As IDataset
                    pdataset = lutbl

                    m_mouseCursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Joining the grid layer with total deposition from all sources"

                    ' A one-to-one join links the grid layer's CELL_ID field to the table's
                    ' Cell_ID column.
                    ApConfigIXDEZO.JoinLayerAndTable(gridFeatureLayer, lutbl, esriRelCardinality.esriRelCardinalityOneToOne, apCellIDField.Name, "Cell_ID")

                    ' Create a class break renderer based on the depositionMap table.
                    If ApConfigIXDEZO.frmSelectSources.radUpdateAllLegend.Checked Then
                        ' btnColor1 gives the low colour, btnColor3 the middle colour and
                        ' btnColor2 the high colour of the ramp.
                        lowColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.R, ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.B)
                        midColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.R, ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.B)
                        highColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.R, ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.B)

                        classMethod = ApConfigIXDEZO.frmSelectSources.cboClassMethod.Text
                        ' The defaults are 4 classes and "Natural Breaks (Jenks)". A numeric class
                        ' count typed in the form replaces the default and is truncated by Int, so
                        ' "5.7" gives 5.
                        If IsNumeric(ApConfigIXDEZO.frmSelectSources.cboClasses.Text) Then numClasses = Int(ApConfigIXDEZO.frmSelectSources.cboClasses.Text)

                        ' The joined Total_Value field drives both the classification and the
                        ' labels, bounded by the maximum and minimum fetched earlier.
                        ApConfigIXDEZO.SetLayerClassBreaksRenderer(m_doc, gridFeatureLayer, "Total_Value", "Total_Value", _
                                            maxValue, minValue, classMethod, numClasses, esriShapeType.esriShapePolygon, lowColor, midColor, highColor)

                    End If
                    'Reset the selection set after the join
                    ApConfig.ReAssignSelectionSet(m_map, gridFeatureLayer, Nothing)

                    m_doc.UpdateContents()
                    m_doc.ActiveView.Refresh()
                Catch ex As Exception
                    msgReturn = ex.ToString
                End Try

            End If


        Catch ex As Exception
            ' An error anywhere in the run leaves its full text for the caller to show, and
            ' control passes to the Finally block.
            msgReturn = ex.ToString
            Exit Try
        Finally

            If Not gridFeatures Is Nothing Then
                Marshal.ReleaseComObject(gridFeatures)
                gridFeatures = Nothing
            End If

            If Not areaFeatures Is Nothing Then
                Marshal.ReleaseComObject(areaFeatures)
                areaFeatures = Nothing
            End If

            If Not featureCursor Is Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If

            ' An edit session begun during the run is ended with StopEditing(False), which discards
            ' its unsaved edits.
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If

            If Not myCommand Is Nothing Then
                myCommand = Nothing
            End If

            ' The connection is closed here, so OnClick's Finally usually finds m_connection
            ' already set to Nothing.
            If Not m_connection Is Nothing Then
                If (m_connection.State = ConnectionState.Open) Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
            ' The shared selection form is cleared so that the next call rebuilds both it and the
            ' source lists.
            If Not ApConfigIXDEZO.frmSelectSources Is Nothing Then
                ApConfigIXDEZO.frmSelectSources = Nothing
            End If

        End Try

        Exit Function

    End Function
#End Region

#Region "Supporting Modules"

    ''' <summary>
    ''' Finds the lowest and highest deposition totals across all model boundaries. It reads every
    ''' boundary ID from queryModelBoundary, runs queryBoundarySum once per ID with that ID swapped
    ''' in, and sorts the numeric results. Both queries run on m_connection. If nothing numeric is
    ''' returned, minValue and maxValue keep the values passed in.
    ''' </summary>
    Public Function GetBoundaryRange(ByVal connection As OleDbConnection, _
                            ByVal queryModelBoundary As String, _
                            ByVal queryBoundarySum As String, _
                                         ByVal boundaryID As Long, _
                            ByRef minValue As Double, ByRef maxValue As Double) As Object
        Try
            Dim myCommand As New OleDbCommand
            Dim reader As OleDbDataReader

            Dim value As Long
            Dim source_id As Object
            Dim listSources As New ArrayList
            Dim listTotals As New ArrayList

            myCommand = New OleDbCommand(queryModelBoundary, m_connection)
            myCommand.CommandTimeout = 0
            Try
                reader = myCommand.ExecuteReader()

                Do While reader.Read
                    ' Each boundary ID must convert to Long. A null or non-numeric ID ends the
                    ' whole lookup through the Catch, which leaves both results as they were
                    ' passed in.
                    value = CLng(reader.GetValue(0))
                    listSources.Add(value)
                Loop
                reader.Close()

                Dim query As String
                Dim indexSource As Long
                Dim sourceTotal As Double
                Dim tempSourceID As Long
                Dim cmdBoundarySum As OleDbCommand

                For indexSource = 0 To listSources.Count - 1 Step 1
                    tempSourceID = CLng(listSources.Item(indexSource))
                    ' The swap depends on the exact text "Source_ID = " followed by the boundary
                    ' ID. For example, with boundary 42, "Source_ID = 42" becomes "Source_ID = 57"
                    ' for model boundary 57. If the text differs, the query is unchanged and every
                    ' pass returns the same total.
                    query = queryBoundarySum.Replace("Source_ID = " & boundaryID, "Source_ID = " & tempSourceID)
                    Try
                        cmdBoundarySum = New OleDbCommand(query, m_connection)
                        cmdBoundarySum.CommandTimeout = 0
                        source_id = cmdBoundarySum.ExecuteScalar
                        If IsNumeric(source_id) Then
                            sourceTotal = CDbl(source_id)
                            listTotals.Add(sourceTotal)
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' Totals are sorted, and the first entry gives the minimum. After Reverse, the
                ' first entry gives the maximum. For example, 5.2, 1.1 and 3.0 give a minimum of
                ' 1.1 and a maximum of 5.2.
                If listTotals.Count > 0 Then
                    listTotals.Sort()
                    minValue = CDbl(listTotals.Item(0))
                    listTotals.Reverse()
                    maxValue = CDbl(listTotals.Item(0))
                End If

            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

    End Function
#End Region

End Class
