Imports System.Collections.Generic
Imports System.Collections
Imports System.Data.OleDb
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.AHMapExporter
Imports Microsoft.Win32
Imports Steema.TeeChart
Imports System.Runtime.InteropServices

''' <summary>
''' The GUID must equal ClassId and stay fixed, because COM registration identifies the command by
''' it.
''' </summary>
<Guid("d31bfa4d-85c3-4f52-aea7-3803db0ed894")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class BatchDeposition
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "d31bfa4d-85c3-4f52-aea7-3803db0ed894"
    Public Const InterfaceId As String = "52e54cac-7dae-4e20-82e3-52c46482315d"
    Public Const EventsId As String = "b308b8f0-2785-435b-ad99-2c4921f83a93"

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application. OnClick reads m_app.Document in
    ''' its first statement and PlotDepositionWk writes to its status bar throughout, so every run
    ''' depends on OnCreate having received such a hook. Without it, OnClick fails at once and its
    ''' catch reports an activation failure.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Read again on every click. PlotDepositionWk uses it to rebuild the table of contents, to
    ''' switch the active view between the focus map and the page layout, and to hand to the
    ''' renderer helper.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' The focus map seen as an active view, captured in OnClick. PlotDepositionWk refreshes it
    ''' once at the very end, after the original selection has been put back on the study-area
    ''' layer.
    ''' </summary>
    Private m_activeView As IActiveView
    ''' <summary>
    ''' Created anew on every click. PlotDepositionWk sets it to style 2 before the selection step,
    ''' at the start of each feature and before the chart and join stages.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Starts as the caption in the constructor. OnCreate then passes it through
    ''' ConstructHelpTopic, and PlotDepositionWp hands the result to the framework as the help topic
    ''' for the layer-resolution dialog.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Opened by OnClick and used by every query in PlotDepositionWk and GetBoundaryRange. OnClick
    ''' and PlotDepositionWk both close it in their Finally blocks and set it to Nothing, but only
    ''' when they find it open.
    ''' </summary>
    Private m_connection As OleDbConnection
    ''' <summary>
    ''' The connection string OnClick used, kept because PlotDepositionWk opens a separate OLE DB
    ''' workspace with it to read the DepositionMap table for the grid join.
    ''' </summary>
    Private m_connString As String

    ''' <summary>
    ''' Each value list maps description to ID and each desc list maps ID to description.
    ''' m_groupSourceIDRef maps a group ID to a SortedList of its member source IDs.
    ''' </summary>
    Dim m_sourceValueList As New SortedList
    Dim m_sourceDescList As New SortedList
    ''' <summary>
    ''' Boundary pair, filled from the SelectBoundaries template. m_bndDescList later turns the
    ''' boundary IDs returned by GetBoundaryRange into the names written to the result table.
    ''' </summary>
    Dim m_bndValueList As New SortedList
    Dim m_bndDescList As New SortedList
    ''' <summary>
    ''' Group pair, filled from the GroupName table. IDs are stored as Long so they match the Long
    ''' keys of m_groupSourceIDRef when a selected group name is turned into its member list.
    ''' </summary>
    Dim m_groupValueList As New SortedList
    Dim m_groupDescList As New SortedList
    ''' <summary>
    ''' Each inner SortedList holds a group's member source IDs as both key and value. All keys at
    ''' both levels are Long: SortedList orders keys by comparing them, and comparing a Long key
    ''' with a key of another numeric type throws, so every lookup converts to Long first.
    ''' </summary>
    Dim m_groupSourceIDRef As New SortedList

    ''' <summary>
    ''' Sets the command's caption, category, message, tooltip, name, help ID and toolbar bitmap. If
    ''' reading the bitmap resource fails, the catch shows a warning and the command is still
    ''' created, with whatever members were set before the failure.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Batch Deposition"
            m_category = "MiviBex"
            m_message = "Batch Deposition"
            m_toolTip = "Batch Deposition"
            m_name = "BatchDeposition"
            m_helpID = 257
            ' The help topic starts as the caption; OnCreate later expands it through
            ' ConstructHelpTopic.
            m_helpTopic = m_caption
            ' The bitmap is read from a stream embedded in this assembly under a fixed resource
            ' name; a stream that cannot be read makes the Bitmap constructor throw, which lands
            ' in the catch below.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.MiviBex.hammer_with_sparkle.bmp"))
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Called once when ArcMap creates the command. Only an ArcMap application hook is accepted:
    ''' for any other hook m_app, m_doc and the help file stay unset, and a later click fails in
    ''' OnClick's first line and reports that failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)

                ' The help file name comes from ApConfig. PlotDepositionWp separately passes the
                ' application path followed by this same name to the framework.
                m_helpFile = ApConfig.helpFileName

                ' An empty topic falls back to the caption before ConstructHelpTopic sees it, so
                ' the expanded topic is never built from an empty string.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                'add the arcHydro3.1 help URL to the help topic
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Requires a saved document, then opens the OLE DB connection. If the configured string fails,
    ''' a connection string is asked for once. The batch then runs, and Finally closes the
    ''' connection whatever happens.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' The document and its focus map are read on every click, so a run always works
            ' against the map that has focus at that moment, not the one present when the command
            ' was created.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            ' A fresh cursor helper per click; PlotDepositionWk switches it to the busy style
            ' before long steps.
            m_mouseCursor = New MouseCursor

            ' The default export folder is derived from the document's path.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub

            ' Repeats OnCreate's fallback, so an empty help topic becomes the caption even when
            ' OnCreate skipped its branch.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' The configured string is read with an empty default. An empty string still gives a
            ' connection object, but Open then throws, which sends control to the prompt below
            ' instead of ending the command.
            Dim connString As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ConnectionString", "", "")
            '-----------------------------------------------
            'connect to the geodatabase for SQL querying
            '----------------------------------------------
            m_connection = New OleDbConnection(connString)
            Try
                ' The first attempt uses the configured string. Any exception, whether from a
                ' malformed string or an unreachable database, moves to the catch and the prompt.
                m_connection.Open()
            Catch e As Exception
                ' The prompt appears only when no shared connection form exists. A cancelled or
                ' blank entry ends the command without running.
                If ApConfigIXDEZO.frmConnection Is Nothing Then
                    ApConfigIXDEZO.frmConnection = New frmConnection
                    ' ShowDialog blocks until the form closes. The form itself records whether it
                    ' was cancelled and holds the text the user entered, which is why it is read
                    ' before the shared reference is cleared.
                    ApConfigIXDEZO.frmConnection.ShowDialog()
                    If ApConfigIXDEZO.frmConnection Is Nothing Then
                        MsgBox("SQL Connection string to the database is not defined in the XML!", MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    If ApConfigIXDEZO.frmConnection.m_cancel Then
                        ApConfigIXDEZO.frmConnection = Nothing
                        Exit Sub
                    Else
                        ' The text is read and trimmed before the shared form reference is set
                        ' back to Nothing, so the next failed connection creates a new form rather
                        ' than reusing this one.
                        connString = Trim(ApConfigIXDEZO.frmConnection.cboConnString.Text)
                        ApConfigIXDEZO.frmConnection = Nothing
                        If connString = "" Then
                            MsgBox("SQL Connection string to the database is not defined.", MsgBoxStyle.OkOnly, m_caption)
                            Exit Sub
                        End If
                        ' The second Open has no handler of its own: a failure here propagates to
                        ' the outer catch and is reported as an activation failure, and the
                        ' Finally block then finds the connection not open.
                        m_connection = New OleDbConnection(connString)
                        m_connection.Open()
                    End If
                End If
            End Try
            ' Saved only after the connection code completes, so the workspace opened later in
            ' PlotDepositionWk uses the same string as m_connection.
            m_connString = connString
            ' Zero for silent lets PlotDepositionWp show the worker's returned message, such as
            ' the empty-selection notice or an error text, in a message box.
            Call PlotDepositionWp(0)
        Catch ex As Exception
            ' Any exception not handled inside, including a failed second Open or a missing
            ' framework object, ends here with its message and the command's caption as the title.
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, m_caption, False, -1)
        Finally
            ' Runs whether the batch finished, was cancelled or failed. PlotDepositionWk's own
            ' Finally usually closes the connection first, in which case m_connection is already
            ' Nothing and nothing happens here.
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Describes the study area, the model grid (CELL_ID required), the extent layer and the
    ''' in-memory chart table with AREA_ID, SOURCE_NAME and CELL_VALUE. Resolves them against the
    ''' map and hands the result to PlotDepositionWk. Messages are shown only when silent is 0.
    ''' </summary>
    Private Function PlotDepositionWp(ByVal silent As Integer) As Long
        'get parameters from the config file and add them to the input apLayers collection for the main function (plotdepositionWk)
        Dim lRetVal As Long
        ' Receives PlotDepositionWk's message through its ByRef parameter; an empty or unset value
        ' means there is nothing to show.
        Dim msg As String
        Try
            ' apProgMgr is the framework's program manager. Every later setting, resource string
            ' and layer resolution goes through it, so nothing can run without it.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If
            Dim msgErr As String
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            'add xml inputs
            pApLayer = pApLayers.Create("StudyArea", True, 0, 0, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("ModelGrid", True, 0, 0, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            'update the fields
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField
            ' CELL_ID is the grid field that PlotDepositionWk joins to Cell_ID in DepositionMap,
            ' which is how each grid cell receives its deposition value.
            pApField = pApFields.Create("CELL_ID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)

            ' ExtentLayer differs from the two other polygon inputs only in its final argument.
            ' PlotDepositionWk copes with its resolved pLayer being Nothing and then skips every
            ' extent step.
            pApLayer = pApLayers.Create("ExtentLayer", True, 0, 0, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, True)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' BatchGraphValues is a table, not a feature layer, and may be created or appended to.
            ' Each row PlotDepositionWk writes into it carries the study-area OID in AREA_ID, and
            ' per-area reads filter on that field.
            pApLayer = pApLayers.Create("BatchGraphValues", False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            'update the fields
            pApFields = pApLayer.Fields

            pApField = pApFields.Create("AREA_ID", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SOURCE_NAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("CELL_VALUE", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)

            'Get the input layers
            Dim dApLayers As New dCollection
            dApLayers.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            dApLayers.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            dApLayers.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            dApLayers.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            dApLayers.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            dApLayers.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

            ' GetApLayersByCollection returns a new collection holding either the resolved layers
            ' or an error object; Nothing at all means the call itself could not produce a result.
            dApLayers = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, dApLayers)
            If dApLayers Is Nothing Then
                msgErr = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msgErr)
            Else
                ' The resolved ApLayers replace the descriptions built above; each entry now
                ' carries the chosen layer or table as well as its field definitions.
                pApLayers = dApLayers.GetValue(ApConfigWork.FrameWorkReturns.ApLayers)
                ' Resolution with no layers ends quietly when there is no error or the error is
                ' the whole-world code. Any other error is raised with its text.
                If pApLayers Is Nothing Then
                    Dim pApError As ApError = dApLayers.GetValue(ApConfigWork.FrameWorkReturns.ApErrorObj)
                    If Not pApError Is Nothing Then
                        msgErr = "Problem with input themes.  Operation cancelled!"
                        If pApError.Message <> CStr(ApConfigWork.ApErrors.E_OperationCancelled) Then
                            msgErr = pApError.ToString & " " & msgErr
                            Throw New ApplicationException(msgErr)
                        End If
                    End If
                    Exit Function
                Else
                    ' An empty but non-null result is always an error, unlike a null result, which
                    ' may end quietly.
                    If pApLayers.Count = 0 Then
                        msgErr = "Problem with input layers,Operation cancelled!"
                        Throw New ApplicationException(msgErr)
                    Else
                        ' The worker receives the resolved layers, the caption as its title and
                        ' msg by reference for its summary or error text.
                        lRetVal = PlotDepositionWk(pApLayers, m_caption, msg)
                        If silent = 0 Then
                            If msg <> "" Then MsgBox(msg, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors from layer description, from resolution or from the checks above are shown as
            ' information boxes, whatever silent is.
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try

    End Function
    ''' <summary>
    ''' Reads settings and shows the options dialog. Validates the selection against the
    ''' intersection table. Then, for each selected study area, it ranks source deposition, draws
    ''' and exports the pie, styles the grid, and writes a result row. It ends with the spreadsheet
    ''' export and restores the selection.
    ''' </summary>
    Public Function PlotDepositionWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim pStudyAreaCursor As IFeatureCursor
        Dim selectionCursor As IFeatureCursor
        Dim pExtentSelectCursorCursor As IFeatureCursor
        Dim pSysCursor As ICursor
        Dim adoQuery As OleDbCommand
        Dim frmTeeChart As frmBatchDeposition
        Dim pExtentCursor As IFeatureCursor
        Dim pAreaValues As New ArrayList
        Dim pAreaNames As New ArrayList
        Dim blnWasEditing As Boolean = False

        Try
            ' Recorded before any other work, so the Finally block can tell whether an edit
            ' session still open at the end was begun during this run.
            blnWasEditing = (ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)
            Dim blnProjectFeatures As Boolean = False
            Dim pApLayer As ApLayer = apLayers.GetApLayerByTagName("StudyArea")
            Dim pFLayer As IFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
            Dim pFc As IFeatureClass = pFLayer.FeatureClass
            ' UpdateFieldsIndex binds each tagged field to its position in the actual class, so
            ' later .index reads point at the right columns.
            pApLayer.Fields.UpdateFieldsIndex(pFc)
            'we also need cell_id as input for joining the layer with result table later
            Dim apGLayer As ApLayer = apLayers.GetApLayerByTagName("ModelGrid")
            Dim pGFLayer As IFeatureLayer = CType(apGLayer.pLayer, IFeatureLayer)
            Dim pGFc As IFeatureClass = pGFLayer.FeatureClass
            apGLayer.Fields.UpdateFieldsIndex(pGFc)
            ' The grid's CELL_ID field name is the join key matched against Cell_ID in
            ' DepositionMap for every area.
            Dim apFieldCellID As ApField = apGLayer.Fields.GetApFieldByTagName("CELL_ID")

            Dim apExtentLayer As ApLayer = apLayers.GetApLayerByTagName("ExtentLayer")
            ' pLayer is Nothing when no extent layer was chosen. pExtentFc then stays Nothing,
            ' which disables the extent ID combo, the zoom-to-extent option, the extent columns of
            ' the result table and the centroid lookup for each area.
            Dim pExtentFLayer As IFeatureLayer = CType(apExtentLayer.pLayer, IFeatureLayer)
            Dim pExtentFc As IFeatureClass
            Dim pExtentGeoDataset As IGeoDataset
            Dim pGArea As IGeoDataset
            Dim pExtentSpatialRef As ISpatialReference2
            Dim pStudyAreaSpatialRef As ISpatialReference2
            Dim dLengthConv As Double

            If Not pExtentFLayer Is Nothing Then
                pExtentFc = pExtentFLayer.FeatureClass
                pExtentGeoDataset = CType(pExtentFc, IGeoDataset)
                pGArea = CType(pFc, IGeoDataset)

                pExtentSpatialRef = CType(pExtentGeoDataset.SpatialReference, ISpatialReference2)
                pStudyAreaSpatialRef = CType(pGArea.SpatialReference, ISpatialReference2)
                Dim bSpatialRefSame As Boolean
                ' When either reference is missing, blnProjectFeatures stays False and centroids
                ' are used as they are.
                If Not pExtentSpatialRef Is Nothing And Not pStudyAreaSpatialRef Is Nothing Then
                    ' Only the names are compared. Two references with the same name are treated
                    ' as identical and nothing is projected.
                    If pExtentSpatialRef.Name <> pStudyAreaSpatialRef.Name Then
                        blnProjectFeatures = True
                    End If
                End If

                ' The factor from the extent dataset's linear unit to kilometres is written into
                ' dLengthConv by reference. It is squared later to turn an extent feature's area
                ' into square kilometres.
                ApConfig.getDatasetLinearUnitConv(pExtentGeoDataset, ApConfigBasic.OtherUnit.Kilometer, dLengthConv, 1, "", "")

                ' A lookup result of -1 is treated as a factor of 1, so extent areas stay in the
                ' dataset's own units.
                If dLengthConv = -1 Then
                    dLengthConv = 1
                End If
            End If

            'we also need Area_ID, Source_Name and Cell_Value as input for creating graphs
            Dim apGLayer2 As ApLayer = apLayers.GetApLayerByTagName("BatchGraphValues")
            Dim pGLayer2 As ITable = apGLayer2.pTable
            ' The chart table's field positions are refreshed as well; every row written per area
            ' uses these three indexes.
            apGLayer2.Fields.UpdateFieldsIndex(pGLayer2)
            Dim apFieldAreaID As ApField = apGLayer2.Fields.GetApFieldByTagName("AREA_ID")
            Dim apFieldCellValue As ApField = apGLayer2.Fields.GetApFieldByTagName("CELL_VALUE")
            Dim apFieldSourceName As ApField = apGLayer2.Fields.GetApFieldByTagName("SOURCE_NAME")

            ' The options dialog is created first so each setting below can prefill its control.
            ' Nothing is read back from it until after ShowDialog returns.
            frmTeeChart = New frmBatchDeposition

            '------------------------------------
            'Default Export Directory 
            '------------------------------------
            Dim dirstring0 As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExportLocation", "", "") 'check directory
            If dirstring0 = "" Then
                dirstring0 = ApConfigWork.apProgMgr.pUtils.GetMxdPath(ApConfigWork.pApp)
                dirstring0 = dirstring0 & "Deposition" & "\"
            End If
            frmTeeChart.txtOutputPath.Text = dirstring0

            ' The log is opened in the folder known before the dialog, so a folder changed in the
            ' dialog receives the exports but not this log file.
            ApConfigBasic.OpenLogFile("BatchDeposition_", dirstring0, True, 14)

            Dim value As String
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "CreateResultTableOnly", "", "")
            Dim blnCreateDBOnly As Boolean
            ' "TRUE" or "1" (trimmed, any case) means true, and "FALSE" or "0" means false.
            ' Anything else takes the default. Values saved with CStr are "True" and "False",
            ' which read back the same way.
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnCreateDBOnly = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnCreateDBOnly = False
            Else
                ' An unrecognised or empty CreateResultTableOnly defaults to False, so charts and
                ' maps are made unless the setting says otherwise.
                blnCreateDBOnly = False
            End If
            frmTeeChart.checkResultTableOnly.Checked = blnCreateDBOnly

            ' The default 0.02 means a slice below 2 percent of the area's total counts as small
            ' when pie marks are rearranged.
            Dim dMinAreaPercent As Double = 0.02
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartMaxOverlayCheckPercent", "", "")
            If IsNumeric(value) Then
                ' The setting is a percentage: a configured 5 becomes 0.05.
                dMinAreaPercent = CDbl(value) / 100
            End If

            '-----------------------------------------
            'set up Image File Type 
            '-----------------------------------------

            Dim strExportFile As String = "JPEG"
            ' JPEG is preselected and stays selected when ExportFormat is empty or not one of the
            ' combo's entries.
            frmTeeChart.cboFileType.SelectedItem = strExportFile
            Dim strParam As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExportFormat", "", "")
            If strParam <> "" Then
                ' A configured format is used only if it is one of the combo's entries.
                If frmTeeChart.cboFileType.Items.Contains(strParam) Then
                    frmTeeChart.cboFileType.SelectedItem = strParam
                End If
            End If

            '-----------------------------------------
            'set up Pie Chart Width and Height
            '-----------------------------------------
            Dim strChartDimension As String
            Dim dPieChartWidth As Double
            Dim dPieChartHeight As Double
            strChartDimension = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartWidth", "", "")
            ' The chart defaults to 900 × 650 px; the resolution below defaults to 96.
            dPieChartWidth = 900
            If strChartDimension <> "" Then
                If IsNumeric(strChartDimension) Then
                    ' A numeric setting such as "1200" replaces the 900 default; a non-numeric one
                    ' is ignored without a message.
                    dPieChartWidth = CType(strChartDimension, Double)
                End If
            End If
            ' The control shows the value as text. The width used for the chart form and every
            ' export is read back from this control after the dialog closes.
            frmTeeChart.txtPieChartWidth.Text = dPieChartWidth

            strChartDimension = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartHeight", "", "")
            dPieChartHeight = 650
            If strChartDimension <> "" Then
                If IsNumeric(strChartDimension) Then
                    dPieChartHeight = CType(strChartDimension, Double)
                End If
            End If
            frmTeeChart.txtPieChartHeight.Text = dPieChartHeight

            Dim iResolution As Integer
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "MapResolution", "", "")
            iResolution = 96
            If value <> "" Then
                If IsNumeric(value) Then
                    ' CInt rounds halves to the even side, so a configured 96.5 gives 96 and 150.6
                    ' gives 151.
                    iResolution = CInt(value)
                End If
            End If
            frmTeeChart.txtResolution.Text = iResolution

            Dim blnZoomToFeature As Boolean
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ZoomToFeature", "", "")
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnZoomToFeature = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnZoomToFeature = False
            Else
                ' An unrecognised or empty ZoomToFeature defaults to True, so the zoom extent is
                ' built for each feature unless turned off.
                blnZoomToFeature = True
            End If
            frmTeeChart.checkZoomToFeature.Checked = blnZoomToFeature

            Dim blnZoomToRelatedFeature As Boolean
            ' Without an extent layer, only zoom-to-feature is offered.
            If pExtentFc Is Nothing Then
                frmTeeChart.radZoomToFeature.Checked = True
                frmTeeChart.radZoomtoExtentFeature.Checked = False
                ' The extent option is disabled as well as unchecked, so the value read back after
                ' the dialog is always False when there is no extent layer.
                frmTeeChart.radZoomtoExtentFeature.Enabled = False
            Else
                value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ZoomToRelatedFeature", "", "")
                If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                    blnZoomToRelatedFeature = True
                ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                    blnZoomToRelatedFeature = False
                Else
                    ' An unrecognised or empty ZoomToRelatedFeature defaults to False, keeping the
                    ' zoom on the study feature itself.
                    blnZoomToRelatedFeature = False
                End If

                ' Both radio states are set explicitly so exactly one option is checked; with an
                ' extent layer present, the extent option stays enabled either way.
                If blnZoomToRelatedFeature = False Then
                    frmTeeChart.radZoomToFeature.Checked = True
                    frmTeeChart.radZoomtoExtentFeature.Checked = False
                    frmTeeChart.radZoomtoExtentFeature.Enabled = True
                Else
                    frmTeeChart.radZoomToFeature.Checked = False
                    frmTeeChart.radZoomtoExtentFeature.Checked = True
                    frmTeeChart.radZoomtoExtentFeature.Enabled = True
                End If
            End If

            Dim blnFilterByFeature As Boolean
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "FilterFeature", "", "")
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnFilterByFeature = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnFilterByFeature = False
            Else
                ' FilterFeature defaults to True; it decides whether the data-layer spec carries a
                ' filter on the current OID.
                blnFilterByFeature = True
            End If
            frmTeeChart.chkFilter.Checked = blnFilterByFeature

            Dim blnShowSelected As Boolean
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ShowSelected", "", "")
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnShowSelected = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnShowSelected = False
            Else
                ' ShowSelected defaults to True; with it off the selection part of the spec names
                ' OID -9999 instead of the current one.
                blnShowSelected = True
            End If
            frmTeeChart.chkShowSelected.Checked = blnShowSelected


            Dim blnInsertPieChart As Boolean
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "InsertPieChart", "", "")
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnInsertPieChart = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnInsertPieChart = False
            Else
                ' InsertPieChart defaults to True, so a pie image path is prepared for the map
                ' unless turned off.
                blnInsertPieChart = True
            End If
            frmTeeChart.checkAddPieChart.Checked = blnInsertPieChart


            Dim strXMin As String
            strXMin = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartXMin", "", "")
            If IsNumeric(strXMin) Then
                strXMin = strXMin
            Else
                ' A non-numeric bound falls back to its default. Bounds stay text and are passed
                ' on verbatim in the insert spec.
                strXMin = 0
            End If
            ' The pie bounds stay text throughout: they are only tested with IsNumeric and are
            ' placed verbatim into the insert spec.
            frmTeeChart.txtPieChartXMin.Text = strXMin

            Dim strYMin As String
            strYMin = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartYMin", "", "")
            If IsNumeric(strYMin) Then
                strYMin = strYMin
            Else
                strYMin = 0
            End If
            frmTeeChart.txtPieChartYMin.Text = strYMin

            Dim strXMax As String
            strXMax = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartXMax", "", "")
            If IsNumeric(strXMax) Then
                strXMax = strXMax
            Else
                ' The right bound defaults to 11 when the setting is missing or not numeric.
                strXMax = 11
            End If
            frmTeeChart.txtPieChartXMax.Text = strXMax

            Dim strYMax As String
            strYMax = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartYMax", "", "")
            If IsNumeric(strYMax) Then
                strYMax = strYMax
            Else
                ' The top bound defaults to 8.5 under the same rule.
                strYMax = 8.5
            End If
            frmTeeChart.txtPieChartYMax.Text = strYMax

            Dim blnShowHeaders As Boolean
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ShowPieChartHeaders", "", "")
            If Trim(UCase(value)) = "TRUE" Or Trim(UCase(value)) = "1" Then
                blnShowHeaders = True
            ElseIf Trim(UCase(value)) = "FALSE" Or Trim(UCase(value)) = "0" Then
                blnShowHeaders = False
            Else
                ' ShowPieChartHeaders defaults to True. With it off, a separate header-less JPEG
                ' is saved for insertion into the map.
                blnShowHeaders = True
            End If
            frmTeeChart.CheckUsePieChartHeaders.Checked = blnShowHeaders


            Dim iLegendMinWidth As Integer
            Dim iLegendMaxWidth As Integer
            ' The legend's first column is later clamped between these two widths, 300 and 350
            ' unless configured.
            iLegendMinWidth = 300
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartLegendMinWidth", "", "")
            If value <> "" Then
                If IsNumeric(value) Then
                    iLegendMinWidth = CInt(value)
                End If
            End If
            frmTeeChart.txtLegendMinWidth.Text = iLegendMinWidth

            iLegendMaxWidth = 350
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartLegendMaxWidth", "", "")
            If value <> "" Then
                If IsNumeric(value) Then
                    iLegendMaxWidth = CInt(value)
                End If
            End If
            frmTeeChart.txtLegendMaxWidth.Text = iLegendMaxWidth

            '-----------------------------------------
            'set up extent expansion factor
            '-----------------------------------------
            Dim dExpansionFactor As Double
            value = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExtentExpansionFactor", "", "")
            ' The default 1.2 enlarges the zoom envelope by 20 percent about its centre.
            dExpansionFactor = 1.2
            If value <> "" Then
                If IsNumeric(value) Then
                    dExpansionFactor = CDbl(value)
                End If
            End If
            frmTeeChart.txtExpansionFactor.Text = dExpansionFactor

            '---------------------------------------------------------------
            'set up combobox for choosing ID name field for the study area
            '---------------------------------------------------------------
            Dim iField As Integer
            Dim pField As IField
            Dim strID As String
            strID = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "IDFieldName", "", "")
            ' Every non-geometry field of the study-area class is offered, including its object-ID
            ' field, so the list has at least one entry whenever the class has an object-ID field
            ' and SelectedIndex 0 is valid.
            For iField = 0 To pFc.Fields.FieldCount - 1
                pField = pFc.Fields.Field(iField)
                ' Geometry fields and SHAPE.AREA / SHAPE.LEN, compared trimmed and upper-case, are
                ' not offered as ID fields.
                If pField.Type <> esriFieldType.esriFieldTypeGeometry Then
                    If Trim(UCase(pField.Name)) <> "SHAPE.AREA" And Trim(UCase(pField.Name)) <> "SHAPE.LEN" Then
                        frmTeeChart.cboIDField.Items.Add(pFc.Fields.Field(iField).Name)
                    End If
                End If
            Next
            frmTeeChart.cboIDField.SelectedIndex = 0
            ' A remembered ID field is preselected only when it still exists in this class;
            ' otherwise the first listed field stays selected.
            If strID <> "" Then
                If frmTeeChart.cboIDField.Items.Contains(strID) Then
                    frmTeeChart.cboIDField.SelectedItem = strID
                End If
            End If

            '-----------------------------------------
            'set up combobox for choosing ID name field for the extent layer
            '-----------------------------------------
            Dim strExtentID As String = ""
            ' Without an extent class the extent ID controls are disabled and strExtentID stays
            ' empty.
            If pExtentFc Is Nothing Then
                frmTeeChart.lblIDExtLayer.Enabled = False
                frmTeeChart.cboExtentIDField.Enabled = False
            Else
                strExtentID = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExtentIDFieldName", "", "")
                frmTeeChart.lblIDExtLayer.Enabled = True
                frmTeeChart.cboExtentIDField.Enabled = True
                ' The same field filter as for the study area, applied to the extent class.
                For iField = 0 To pExtentFc.Fields.FieldCount - 1
                    pField = pExtentFc.Fields.Field(iField)
                    If pField.Type <> esriFieldType.esriFieldTypeGeometry Then
                        If Trim(UCase(pField.Name)) <> "SHAPE.AREA" And Trim(UCase(pField.Name)) <> "SHAPE.LEN" Then
                            frmTeeChart.cboExtentIDField.Items.Add(pExtentFc.Fields.Field(iField).Name)
                        End If
                    End If
                Next
                frmTeeChart.cboExtentIDField.SelectedIndex = 0
                If strExtentID <> "" Then
                    If frmTeeChart.cboExtentIDField.Items.Contains(strExtentID) Then
                        frmTeeChart.cboExtentIDField.SelectedItem = strExtentID
                    End If
                End If
            End If

            ' Result-table-only mode greys out the image settings.
            If blnCreateDBOnly = True Then
                frmTeeChart.GroupBox3.Enabled = False
                frmTeeChart.GroupBox4.Enabled = False
                frmTeeChart.GroupBox5.Enabled = False
                frmTeeChart.lblFileType.Enabled = False
                frmTeeChart.cboFileType.Enabled = False
            End If

            Dim dirString As String
            ' The dialog is modal. Every setting below is read from its controls after it closes
            ' and, where valid, written back to the configuration for the next run.
            frmTeeChart.ShowDialog()
            If frmTeeChart Is Nothing Then
                Exit Function
            Else
                ' A cancelled dialog ends the run with msgReturn left unset, so PlotDepositionWp
                ' shows no message box.
                If frmTeeChart.m_cancel Then
                    frmTeeChart = Nothing
                    Exit Function
                Else
                    ' The chosen folder is saved before the backslash is added. An empty entry is
                    ' not saved and becomes "\" in the next step; "Out" becomes "Out\".
                    dirString = frmTeeChart.txtOutputPath.Text
                    If dirString <> "" Then
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExportLocation", dirString, "")
                    End If
                    ' A trailing backslash is ensured, so file names can be appended directly.
                    dirString = IIf(Right(dirString, 1) = "\", dirString, dirString & "\")

                    blnCreateDBOnly = frmTeeChart.checkResultTableOnly.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "CreateResultTableOnly", CStr(blnCreateDBOnly), "")

                    strExportFile = frmTeeChart.cboFileType.Text
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExportFormat", strExportFile, "")
                    ' The trimmed, upper-cased name chooses the extension here and the exporter
                    ' later, with the same normalisation and the same JPEG fallback, so file name
                    ' and file format agree.
                    Dim strExportImageName As String = Trim(UCase(strExportFile))
                    Dim strImageExtension As String
                    ' A format not in the list gets .jpg.
                    Select Case strExportImageName
                        Case "BITMAP"
                            strImageExtension = ".bmp"
                        Case "GIF"
                            strImageExtension = ".gif"
                        Case "JPEG"
                            strImageExtension = ".jpg"
                        Case "PDF"
                            strImageExtension = ".pdf"
                        Case "PNG"
                            strImageExtension = ".png"
                        Case "POSTSCRIPT"
                            strImageExtension = ".eps"
                        Case "SVG"
                            strImageExtension = ".svg"
                        Case "TIFF"
                            strImageExtension = ".tif"
                        Case Else
                            strImageExtension = ".jpg"
                    End Select

                    ' The format is stored once more at program level, in addition to the
                    ' function-level ExportFormat saved above.
                    ApConfigWork.apProgMgr.SetProgramParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportFormat", strExportFile, "", False)

                    strChartDimension = frmTeeChart.txtPieChartHeight.Text
                    ' Dialog entries are used and saved only when numeric; otherwise the earlier
                    ' value stays.
                    If IsNumeric(strChartDimension) Then
                        ' CDbl turns the dialog text into the height used for the chart form and
                        ' for every image export.
                        dPieChartHeight = CDbl(strChartDimension)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartHeight", CStr(dPieChartHeight), "")
                    End If

                    strChartDimension = frmTeeChart.txtPieChartWidth.Text
                    If IsNumeric(strChartDimension) Then
                        dPieChartWidth = CDbl(strChartDimension)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartWidth", CStr(dPieChartWidth), "")
                    End If

                    value = frmTeeChart.txtResolution.Text
                    If IsNumeric(value) Then
                        iResolution = CInt(value)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "MapResolution", CStr(iResolution), "")
                    End If

                    ' The zoom, filter, selection, insert and header flags are read from their
                    ' controls and saved every time, as "True" or "False".
                    blnZoomToFeature = frmTeeChart.checkZoomToFeature.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ZoomToFeature", CStr(blnZoomToFeature), "")

                    ' The extent radio is read back as the related-feature flag; it is False
                    ' whenever the extent option was disabled.
                    blnZoomToRelatedFeature = frmTeeChart.radZoomtoExtentFeature.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ZoomToRelatedFeature", CStr(blnZoomToRelatedFeature), "")

                    blnFilterByFeature = frmTeeChart.chkFilter.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "FilterFeature", CStr(blnFilterByFeature), "")

                    blnShowSelected = frmTeeChart.chkShowSelected.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ShowSelected", CStr(blnShowSelected), "")

                    blnInsertPieChart = frmTeeChart.checkAddPieChart.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "InsertPieChart", CStr(blnInsertPieChart), "")

                    ' The pie bound texts are taken as entered, and each is saved to the
                    ' configuration only when it is numeric.
                    strXMin = frmTeeChart.txtPieChartXMin.Text
                    If IsNumeric(strXMin) Then
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartXMin", strXMin, "")
                    End If

                    strYMin = frmTeeChart.txtPieChartYMin.Text
                    If IsNumeric(strYMin) Then
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartYMin", strYMin, "")
                    End If

                    strXMax = frmTeeChart.txtPieChartXMax.Text
                    If IsNumeric(strXMax) Then
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartXMax", strXMax, "")
                    End If

                    strYMax = frmTeeChart.txtPieChartYMax.Text
                    If IsNumeric(strYMax) Then
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartYMax", strYMax, "")
                    End If

                    blnShowHeaders = frmTeeChart.CheckUsePieChartHeaders.Checked
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ShowPieChartHeaders", CStr(blnShowHeaders), "")


                    value = frmTeeChart.txtLegendMinWidth.Text
                    If IsNumeric(value) Then
                        iLegendMinWidth = CInt(value)
                        ' The saved text is the rounded integer, so "320.6" is stored as "321".
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartLegendMinWidth", CStr(CInt(value)), "")
                    End If

                    value = frmTeeChart.txtLegendMaxWidth.Text
                    If IsNumeric(value) Then
                        iLegendMaxWidth = CInt(value)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "PieChartLegendMaxWidth", CStr(CInt(value)), "")
                    End If

                    value = frmTeeChart.txtExpansionFactor.Text
                    If IsNumeric(value) Then
                        dExpansionFactor = CDbl(value)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExtentExpansionFactor", CStr(dExpansionFactor), "")
                    End If

                    ' The selected ID field name is saved even when FindField does not locate it,
                    ' in which case iIDFieldIndex is -1.
                    strID = frmTeeChart.cboIDField.Text
                    Dim iIDFieldIndex As Integer
                    ' FindField returns -1 when the chosen name is not a field of the study-area
                    ' class.
                    iIDFieldIndex = pFc.Fields.FindField(strID)
                    ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "IDFieldName", strID, "")

                    ' Stays -1 without an extent class, which turns off the extent ID lookup for
                    ' every area.
                    Dim iExtentIDFieldIndex As Integer = -1
                    If Not pExtentFc Is Nothing Then
                        strExtentID = frmTeeChart.cboExtentIDField.Text
                        iExtentIDFieldIndex = pExtentFc.Fields.FindField(strExtentID)
                        ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ExtentIDFieldName", strExtentID, "")
                    End If

                    Dim LayerName0 As String = CType(pFc, IDataset).Name
                    Dim intersectionTable As String
                    intersectionTable = LayerName0 & "_INT"
                    ' Any failure of this probe, not only a missing table, is reported as the
                    ' intersection step not having been run. The table name is the study-area
                    ' dataset name plus "_INT".
                    Dim query As String = "select * from " & intersectionTable
                    Dim recordSet As OleDbDataReader
                    Try
                        ' The probe only checks that the intersection table can be read. Its
                        ' reader is closed at once so the connection is free for the next command.
                        adoQuery = New OleDbCommand(query, m_connection)
                        adoQuery.CommandTimeout = 0
                        recordSet = adoQuery.ExecuteReader()
                        recordSet.Close()
                    Catch e As Exception
                        ApConfigG.ShowMessage("You need to run the function Intersect Study Area first.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                        Exit Function
                    End Try
                    ' The busy cursor style is set before the selection and validation steps, and
                    ' set again at the start of each feature.
                    m_mouseCursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Getting the selection from the area layer"
                    Dim pFSelection As IFeatureSelection
                    ' Assigning the feature layer to an IFeatureSelection variable queries that
                    ' interface from the same layer object.
                    pFSelection = pFLayer
                    Dim pSelectionSet As ISelectionSet = pFSelection.SelectionSet
                    ' An empty selection returns a message instead of failing. PlotDepositionWp
                    ' shows it when silent is 0, and the Finally block still closes the
                    ' connection.
                    If pSelectionSet.Count = 0 Then
                        msgReturn = "There are no selected features in layer " & pApLayer.Name & "." & vbCrLf & "Please select at least one feature and try again."
                        Exit Function
                    Else
                        m_app.StatusBar.Message(0) = "Getting the selection from the grid layer"
                        Dim selectionFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
                        Dim selectionFeature As ESRI.ArcGIS.Geodatabase.IFeature
                        Dim pTopoOp As ITopologicalOperator5

                        ' Every selected feature must already have rows in the intersection table.
                        ' The first one without rows stops the run before any table or file is
                        ' created.
                        pSelectionSet.Search(Nothing, False, selectionCursor)
                        selectionFeature = selectionCursor.NextFeature
                        Dim j As Integer
                        Dim sqlID As String
                        Dim queryWhere As String
                        Dim strAreaIDs As String
                        j = 0
                        While Not selectionFeature Is Nothing
                            sqlID = selectionFeature.OID
                            ' Unlike the templates used later, this count query passes the OID as
                            ' a positional parameter instead of splicing it into the text.
                            queryWhere = "select count(*) from " & intersectionTable & " where AREA_ID = ?"
                            adoQuery = New OleDbCommand(queryWhere, m_connection)
                            adoQuery.CommandTimeout = 0
                            ' OLE DB binds "?" markers by position, so the parameter's name is not
                            ' used for matching.
                            adoQuery.Parameters.AddWithValue("@AREA_ID", selectionFeature.OID)
                            If CInt(adoQuery.ExecuteScalar()) = 0 Then
                                ApConfigG.ShowMessage("You need to run the function Intersect Study Area first for the selected study area feature(s).", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If
                            ' The first OID opens the list and later ones are appended, so
                            ' features 5, 9 and 12 give "(5,9,12" before the closing parenthesis
                            ' is added.
                            If j = 0 Then
                                strAreaIDs = "(" & selectionFeature.OID
                            Else
                                strAreaIDs = strAreaIDs & "," & sqlID
                            End If
                            j = j + 1
                            selectionFeature = selectionCursor.NextFeature
                        End While
                        ' The list is closed here. The main loop later replaces it with a one-item
                        ' list per feature.
                        strAreaIDs = strAreaIDs & ")"

                        If Not selectionCursor Is Nothing Then
                            ' The validation cursor is released before the main loop opens a
                            ' second cursor on the same selection set.
                            Marshal.ReleaseComObject(selectionCursor)
                            selectionCursor = Nothing
                        End If

                        Dim pSourceID As Integer
                        Dim pSourceName As String
                        Dim pBoundaryID As Integer
                        Dim pBoundaryName As String
                        Dim pSourceIDRef As Integer
                        Dim pGroupID As Integer
                        Dim pGroupName As String
                        Dim pSourceIDRefExist As Boolean
                        Dim pSourceNameHash As New Hashtable
                        Dim pSourceRefHash As New Hashtable
                        Dim myIXDEZOTable As ITable
                        Dim query1 As String

                        ' All SQL below, except the table probes, the group queries and the
                        ' DepositionSet count, comes from this stored query table by key; an empty
                        ' result means the key is not defined.
                        myIXDEZOTable = ApConfigIXDEZO.SQLQueryTable
                        query1 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "SelectSources")
                        ' These five templates are checked before the loop. The remaining
                        ' templates are looked up and checked inside the loop, once per area.
                        If query1 = "" Then
                            ApConfigG.ShowMessage("SQL query string to select sources is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                            Exit Function
                        End If
                        Dim query2 As String
                        query2 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "SelectBoundaries")
                        If query2 = "" Then
                            ApConfigG.ShowMessage("SQL query string to select boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                            Exit Function
                        End If
                        Dim query3 As String
                        query3 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "SelectModelBoundaries")
                        If query3 = "" Then
                            ApConfigG.ShowMessage("SQL query string to select model boundaries is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                            Exit Function
                        End If

                        Dim OLEDBTeeChartCHEMDEP1 As String
                        OLEDBTeeChartCHEMDEP1 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DepositionSum1")
                        If OLEDBTeeChartCHEMDEP1 = "" Then
                            ApConfigG.ShowMessage("SQL query string1 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                            Exit Function
                        End If
                        Dim OLEDBTeeChartCHEMDEP2 As String
                        OLEDBTeeChartCHEMDEP2 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DepositionSum2")
                        If OLEDBTeeChartCHEMDEP2 = "" Then
                            ApConfigG.ShowMessage("SQL query string2 to create sum for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                            Exit Function
                        End If
                        Dim frmSources As frmSelectSources
                        Dim codedValue As Object
                        Dim codedDesc As Object
                        Dim pGroupIDGO As Object
                        ' The lookup lists and the source form are built only when the shared form
                        ' is Nothing. The form is reset to Nothing at the end of every run, so
                        ' each run queries the database again.
                        If ApConfigIXDEZO.frmSelectSources Is Nothing Then
                            ' The lists are cleared before refilling because they are fields of
                            ' the command object. Without clearing, entries from an earlier run
                            ' would remain, and SortedList.Add would throw on the first repeated
                            ' key.
                            m_sourceValueList.Clear()
                            m_sourceDescList.Clear()
                            m_bndValueList.Clear()
                            m_bndDescList.Clear()
                            m_groupValueList.Clear()
                            m_groupDescList.Clear()
                            m_groupSourceIDRef.Clear()

                            frmSources = New frmSelectSources

                            Dim codevalueStr As String
                            Dim i As Integer

                            adoQuery = New OleDbCommand(query1, m_connection)
                            adoQuery.CommandTimeout = 0
                            i = 0
                            Try
                                recordSet = adoQuery.ExecuteReader()
                                While recordSet.Read()
                                    ' Column 0 is the source ID and column 1 its description; a
                                    ' row with either value null is skipped.
                                    codedValue = recordSet.GetValue(0)
                                    If Not IsDBNull(codedValue) And Not IsDBNull(recordSet.GetValue(1)) Then
                                        codedDesc = Trim(CStr(recordSet.GetValue(1)))

                                        ' SortedList.Add throws on a duplicate key. Two sources
                                        ' with the same description or the same ID end the run,
                                        ' with the exception text returned as the message.
                                        m_sourceValueList.Add(CStr(codedDesc), CType(codedValue, Long))
                                        m_sourceDescList.Add(CType(codedValue, Long), CStr(codedDesc))
                                        ' The contributor and domain lists receive the same names
                                        ' in the same order; only the domain list starts fully
                                        ' selected.
                                        frmSources.lbContributors.Items.Add(codedDesc)
                                        frmSources.lbDomain.Items.Add(codedDesc)
                                        ' i counts only rows actually added, so it is the index of
                                        ' the item just put into lbDomain. Every source starts out
                                        ' selected for the domain.
                                        frmSources.lbDomain.SetSelected(i, True)
                                        i = i + 1
                                    End If
                                End While
                                recordSet.Close()
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try

                            ' Boundaries come from the SelectBoundaries template with the same
                            ' column layout as sources: ID first, description second.
                            adoQuery = New OleDbCommand(query2, m_connection)
                            adoQuery.CommandTimeout = 0
                            Try
                                recordSet = adoQuery.ExecuteReader()
                                While recordSet.Read()
                                    codedValue = recordSet.GetValue(0)
                                    codedDesc = Trim(CStr(recordSet.GetValue(1)))
                                    ' The combo receives the raw description, while the lookup
                                    ' lists store it trimmed.
                                    frmSources.cboBndSource.Items.Add(recordSet.GetValue(1))
                                    ' Boundaries are added without a DBNull check. A null ID or
                                    ' description ends the run through the catch below.
                                    m_bndValueList.Add(CStr(codedDesc), CType(codedValue, Long))
                                    m_bndDescList.Add(CType(codedValue, Long), CStr(codedDesc))
                                End While
                                recordSet.Close()
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try

                            Dim pSourceGroup As String
                            ' Group names come from fixed table and column names rather than a
                            ' stored template.
                            pSourceGroup = "SELECT GROUP_ID, GROUP_NAME FROM GroupName"
                            adoQuery = New OleDbCommand(pSourceGroup, m_connection)
                            adoQuery.CommandTimeout = 0

                            Dim pGroupNameGO As Object
                            Try
                                ' Failures while reading groups are ignored. The group lists are
                                ' then left empty and the group options offer nothing.
                                recordSet = adoQuery.ExecuteReader()
                                While recordSet.Read()
                                    pGroupIDGO = recordSet.GetValue(0)
                                    pGroupNameGO = Trim(CStr(recordSet.GetValue(1)))
                                    ' Names are keyed trimmed, the same text shown in both group
                                    ' lists, so a selected item looks up its ID directly.
                                    m_groupValueList.Add(Trim(CStr(pGroupNameGO)), CType(pGroupIDGO, Long))
                                    m_groupDescList.Add(CType(pGroupIDGO, Long), Trim(CStr(pGroupNameGO)))
                                    frmSources.lbGroupsSources.Items.Add(pGroupNameGO)
                                    frmSources.lbGroupsDomain.Items.Add(pGroupNameGO)
                                End While
                                recordSet.Close()
                            Catch e As Exception
                            End Try

                            For Each pGroupName In m_groupValueList.Keys
                                pGroupIDGO = m_groupValueList.Item(pGroupName)
                                Dim pSourceIDRefQuery As String
                                Dim pSourceIDRefAdoCmd As OleDbCommand
                                Dim pSourceIDRefReader As OleDbDataReader
                                ' Members are read one group at a time, with the group ID as a
                                ' positional parameter.
                                pSourceIDRefQuery = "SELECT SOURCE_ID FROM GroupIDRef WHERE GROUP_ID = ?"
                                pSourceIDRefAdoCmd = New OleDbCommand(pSourceIDRefQuery, m_connection)
                                pSourceIDRefAdoCmd.Parameters.AddWithValue("@GROUP_ID", pGroupIDGO)
                                Try
                                    pSourceIDRefReader = pSourceIDRefAdoCmd.ExecuteReader()
                                    Dim pSource As New SortedList
                                    While pSourceIDRefReader.Read()
                                        codedValue = pSourceIDRefReader.GetValue(0)
                                        ' Member IDs are keyed by their trimmed text converted to
                                        ' Long, so " 7" and "7" are the same member.
                                        pSource.Add(CType(Trim(CStr(codedValue)), Long), CType(codedValue, Long))
                                    End While
                                    pSourceIDRefReader.Close()
                                    ' The group's key is its trimmed ID text converted to Long,
                                    ' matching the Long values in m_groupValueList. A group whose
                                    ' member query fails gets no entry here.
                                    m_groupSourceIDRef.Add(CType(Trim(CStr(pGroupIDGO)), Long), pSource)
                                Catch e As Exception
                                End Try
                            Next

                            ' The form is published through the shared slot and given the lookup
                            ' lists it uses to translate names and groups.
                            ApConfigIXDEZO.frmSelectSources = frmSources
                            ApConfigIXDEZO.frmSelectSources.m_sourceDescList = m_sourceDescList
                            ApConfigIXDEZO.frmSelectSources.m_sourceValueList = m_sourceValueList
                            ApConfigIXDEZO.frmSelectSources.m_bndDescList = m_bndDescList
                            ApConfigIXDEZO.frmSelectSources.m_groupValueList = m_groupValueList
                            ApConfigIXDEZO.frmSelectSources.m_groupSourceIDRef = m_groupSourceIDRef
                        End If
                        Dim strChartTitle As String
                        ' The chart header comes from configuration on every run and is placed in
                        ' the form, where the user can change it before the charts are drawn.
                        strChartTitle = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "Header", "", "")
                        ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text = strChartTitle
                        ApConfigIXDEZO.frmSelectSources.ShowDialog()

                        ' A missing or cancelled form ends the run with an empty message, so no
                        ' box is shown afterwards.
                        If ApConfigIXDEZO.frmSelectSources Is Nothing Then
                            msgReturn = ""
                            Exit Function
                        Else
                            If ApConfigIXDEZO.frmSelectSources.m_bCancel Then
                                msgReturn = ""
                                Exit Function
                            Else
                                ' Result-table-only mode needs the top-contributors option,
                                ' because the result table is built only under that option.
                                If blnCreateDBOnly = True Then
                                    If ApConfigIXDEZO.frmSelectSources.radSlice.Checked = False Then
                                        msgReturn = "You must select the option Number of Top Contributors when choosing to create only the Batch Result Table."
                                        Exit Function
                                    End If
                                End If
                            End If
                        End If

                        '----------------------------------------------
                        'create a result layer for exporting results

                        Dim resAPTbl As ApLayer
                        Dim pResultTable As ITable

                        Dim aptReportID As ApField
                        Dim aptStudyAreaID As ApField
                        Dim aptStudyAreaSqKM As ApField
                        Dim aptExtentAreaID As ApField
                        Dim aptExtentAreaSqKM As ApField
                        Dim aptTotalDeposition As ApField
                        Dim aptFirstSourceName As ApField
                        Dim aptFirstSourceDep As ApField
                        Dim aptSecondSourceName As ApField
                        Dim aptSecondSourceDep As ApField
                        Dim aptThirdSourceName As ApField
                        Dim aptThirdSourceDep As ApField
                        Dim aptFourthSourceName As ApField
                        Dim aptFourthSourceDep As ApField
                        Dim aptFifthSourceName As ApField
                        Dim aptFifthSourceDep As ApField
                        Dim aptSixthSourceName As ApField
                        Dim aptSixthSourceDep As ApField
                        Dim aptSeventhSourceName As ApField
                        Dim aptSeventhSourceDep As ApField
                        Dim aptBackgroundMinName As ApField
                        Dim aptBackgroundMinValue As ApField
                        Dim aptBackgroundMaxName As ApField
                        Dim aptBackgroundMaxValue As ApField

                        Dim strSeq As String
                        Dim iCnt As Integer

                        ' The result table exists only with the top-contributors option. Otherwise
                        ' pResultTable stays Nothing, and the per-area ranking and spreadsheet
                        ' export are skipped.
                        If ApConfigIXDEZO.frmSelectSources.radSlice.Checked = True Then
                            ' The suffix is "_" followed by the four-digit year and two-digit
                            ' month, day, hour, minute and second. Table and workbook names are
                            ' therefore unique to the second.
                            strSeq = "_" & CStr(Now.Year) & Right("0" & CStr(Month(Now)), 2) & Right("0" & CStr(Now.Day), 2) _
                                & Right("0" & CStr(Hour(Now)), 2) & Right("0" & CStr(Minute(Now)), 2) & Right("0" & CStr(Second(Now)), 2)

                            ' The result table is described in code, with the same target location
                            ' as the chart table and a name unique to the run.
                            resAPTbl = New ApLayer
                            With resAPTbl
                                .TagName = "BatchResultTable" & strSeq
                                .Name = "BatchResultTable" & strSeq
                                .AliasName = "BatchResultTable" & strSeq
                                .Desc = "Batch Result Table"
                                .ForInput = False
                                .CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend
                                .LayerType = ApLayer.ApLayerType.TableLayer

                                .TargetLocation = apGLayer2.TargetLocation
                            End With
                            'update the table fields
                            Dim aptFields As New ApFields
                            Dim aptField As ApField
                            ' Identifier columns are text, 255 wide, holding report and area
                            ' names.
                            aptField = aptFields.Create("REPORTID", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                            aptField.FieldWidth = 255
                            aptFields.Add(aptField, aptField.TagName)

                            aptField = aptFields.Create("STUDYAREAID", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                            aptField.FieldWidth = 255
                            aptFields.Add(aptField, aptField.TagName)

                            ' STUDYAREASQKM receives the domain area computed for each area from
                            ' the AreaFraction query.
                            aptField = aptFields.Create("STUDYAREASQKM", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble)
                            aptFields.Add(aptField, aptField.TagName)

                            ' Extent columns exist only when an extent class is present; the
                            ' per-area write tests the same condition before filling them.
                            If Not pExtentFc Is Nothing Then
                                aptField = aptFields.Create("EXTENTAREAID", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)

                                aptField = aptFields.Create("EXTENTAREASQKM", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            ' "(g)" is appended to the alias of each deposition column.
                            Dim strUnit As String = "(g)"
                            aptField = aptFields.Create("TOTALDEPOSITION", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "TOTALDEPOSITION", "TOTALDEPOSITION", 14, 2, CStr("TOTALDEPOSITION" & strUnit), 1)
                            aptFields.Add(aptField, aptField.TagName)

                            Dim iSourceCount As Integer

                            ' Result columns needed are the chosen top-N plus one, plus one more
                            ' when a boundary is chosen. Top 5 with a boundary gives 7, which
                            ' fills FIRST through SEVENTH. No column exists past SEVENTH.
                            iSourceCount = CInt(ApConfigIXDEZO.frmSelectSources.cboSlicesSources.Text) + 1
                            If ApConfigIXDEZO.frmSelectSources.cboBndSource.Text <> "None" Then iSourceCount = iSourceCount + 1

                            aptField = aptFields.Create("FIRSTSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                            aptField.FieldWidth = 255
                            aptFields.Add(aptField, aptField.TagName)
                            aptField = aptFields.Create("FIRSTSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "FIRSTSOURCEDEP", "FIRSTSOURCEDEP", 14, 2, CStr("FIRSTSOURCEDEP" & strUnit), 1)
                            aptFields.Add(aptField, aptField.TagName)

                            ' Top 2 without a boundary gives iSourceCount 3, so FIRST, SECOND and
                            ' THIRD are created.
                            If iSourceCount > 1 Then
                                aptField = aptFields.Create("SECONDSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("SECONDSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "SECONDSOURCEDEP", "SECONDSOURCEDEP", 14, 2, CStr("SECONDSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            If iSourceCount > 2 Then
                                aptField = aptFields.Create("THIRDSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("THIRDSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "THIRDSOURCEDEP", "THIRDSOURCEDEP", 14, 2, CStr("THIRDSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            If iSourceCount > 3 Then
                                aptField = aptFields.Create("FOURTHSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("FOURTHSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "FOURTHSOURCEDEP", "FOURTHSOURCEDEP", 14, 2, CStr("FOURTHSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            If iSourceCount > 4 Then
                                aptField = aptFields.Create("FIFTHSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("FIFTHSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "FIFTHSOURCEDEP", "FIFTHSOURCEDEP", 14, 2, CStr("FIFTHSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            If iSourceCount > 5 Then
                                aptField = aptFields.Create("SIXTHSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("SIXTHSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "SIXTHSOURCEDEP", "SIXTHSOURCEDEP", 14, 2, CStr("SIXTHSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            If iSourceCount > 6 Then
                                aptField = aptFields.Create("SEVENTHSOURCENAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("SEVENTHSOURCEDEP", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "SEVENTHSOURCEDEP", "SEVENTHSOURCEDEP", 14, 2, CStr("SEVENTHSOURCEDEP" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            ' Background range columns are created only when the range option is
                            ' enabled and checked. The same two conditions apply when they are
                            ' filled.
                            If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled = True And ApConfigIXDEZO.frmSelectSources.chkRange.Checked = True Then
                                aptField = aptFields.Create("BACKGROUNDRANGEMAXNAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("BACKGROUNDRANGEMAXVALUE", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "BACKGROUNDRANGEMAXVALUE", "BACKGROUNDRANGEMAXVALUE", 14, 2, CStr("BACKGROUNDRANGEMAXVALUE" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)

                                aptField = aptFields.Create("BACKGROUNDRANGEMINNAME", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeString)
                                aptField.FieldWidth = 255
                                aptFields.Add(aptField, aptField.TagName)
                                aptField = aptFields.Create("BACKGROUNDRANGEMINVALUE", ApField.ApFieldMustExist.E_CheckOrCreate, esriFieldType.esriFieldTypeDouble, "BACKGROUNDRANGEMINVALUE", "BACKGROUNDRANGEMINVALUE", 14, 2, CStr("BACKGROUNDRANGEMINVALUE" & strUnit), 1)
                                aptFields.Add(aptField, aptField.TagName)
                            End If

                            resAPTbl.Fields = aptFields

                            ' The result table is created in memory at the chart table's location.
                            Call ApConfigWork.apProgMgr.pUtils.CreateFeatureLayerFromApLayer(resAPTbl, Nothing, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0, False)
                            ' The created table is read back from the description, and the indexes
                            ' are refreshed against it so each column lookup below has its
                            ' position.
                            pResultTable = resAPTbl.pTable
                            resAPTbl.Fields.UpdateFieldsIndex(pResultTable)
                            aptReportID = resAPTbl.Fields.GetApFieldByTagName("REPORTID")
                            aptStudyAreaID = resAPTbl.Fields.GetApFieldByTagName("STUDYAREAID")
                            aptStudyAreaSqKM = resAPTbl.Fields.GetApFieldByTagName("STUDYAREASQKM")
                            aptExtentAreaID = resAPTbl.Fields.GetApFieldByTagName("EXTENTAREAID")
                            aptExtentAreaSqKM = resAPTbl.Fields.GetApFieldByTagName("EXTENTAREASQKM")
                            aptTotalDeposition = resAPTbl.Fields.GetApFieldByTagName("TOTALDEPOSITION")
                            aptFirstSourceName = resAPTbl.Fields.GetApFieldByTagName("FIRSTSOURCENAME")
                            aptFirstSourceDep = resAPTbl.Fields.GetApFieldByTagName("FIRSTSOURCEDEP")
                            aptSecondSourceName = resAPTbl.Fields.GetApFieldByTagName("SECONDSOURCENAME")
                            aptSecondSourceDep = resAPTbl.Fields.GetApFieldByTagName("SECONDSOURCEDEP")
                            aptThirdSourceName = resAPTbl.Fields.GetApFieldByTagName("THIRDSOURCENAME")
                            aptThirdSourceDep = resAPTbl.Fields.GetApFieldByTagName("THIRDSOURCEDEP")
                            aptFourthSourceName = resAPTbl.Fields.GetApFieldByTagName("FOURTHSOURCENAME")
                            aptFourthSourceDep = resAPTbl.Fields.GetApFieldByTagName("FOURTHSOURCEDEP")
                            aptFifthSourceName = resAPTbl.Fields.GetApFieldByTagName("FIFTHSOURCENAME")
                            aptFifthSourceDep = resAPTbl.Fields.GetApFieldByTagName("FIFTHSOURCEDEP")
                            aptSixthSourceName = resAPTbl.Fields.GetApFieldByTagName("SIXTHSOURCENAME")
                            aptSixthSourceDep = resAPTbl.Fields.GetApFieldByTagName("SIXTHSOURCEDEP")
                            aptSeventhSourceName = resAPTbl.Fields.GetApFieldByTagName("SEVENTHSOURCENAME")
                            aptSeventhSourceDep = resAPTbl.Fields.GetApFieldByTagName("SEVENTHSOURCEDEP")
                            aptBackgroundMinName = resAPTbl.Fields.GetApFieldByTagName("BACKGROUNDRANGEMINNAME")
                            aptBackgroundMinValue = resAPTbl.Fields.GetApFieldByTagName("BACKGROUNDRANGEMINVALUE")
                            aptBackgroundMaxName = resAPTbl.Fields.GetApFieldByTagName("BACKGROUNDRANGEMAXNAME")
                            aptBackgroundMaxValue = resAPTbl.Fields.GetApFieldByTagName("BACKGROUNDRANGEMAXVALUE")
                        End If

                        Dim vCellArea As String
                        vCellArea = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "CellAreaKm2", "", "")
                        ' Cell area in km² defaults to 144. It is kept as text because it is
                        ' substituted into SQL templates.
                        If Not IsNumeric(vCellArea) Then
                            vCellArea = 12 * 12 'assume 12 km by 12 km
                        End If

                        Dim cancelTracker As ITrackCancel
                        cancelTracker = New CancelTracker
                        Dim pIDs As IEnumIDs
                        Dim intFID As Integer
                        Dim FIDList() As Integer

                        ' A new cursor is opened for the main loop because the validation cursor
                        ' was released.
                        pSelectionSet.Search(Nothing, False, selectionCursor)
                        selectionFeature = selectionCursor.NextFeature
                        Dim lngValue As Long = 0
                        Dim numID, iNum As Long
                        ' numID is the selection count taken now; FIDList and the completion
                        ' messages rely on it.
                        numID = pSelectionSet.Count
                        ' The OIDs are copied before the loop because the selection is re-applied
                        ' from this copy at the end.
                        pIDs = pSelectionSet.IDs
                        iNum = 0
                        ' FIDList gets numID + 1 slots. The loop fills the first numID and stops
                        ' when IEnumIDs returns -1.
                        ReDim FIDList(numID)
                        intFID = pIDs.Next
                        While Not intFID = -1
                            FIDList(iNum) = intFID
                            iNum = iNum + 1
                            intFID = pIDs.Next
                        End While
                        ' The log records the inputs once before the loop, then one line per
                        ' feature inside it.
                        ApConfig.Write2Log("Study Area Layer: " & pApLayer.Name, False, -1, True, "", Nothing)
                        If Not pExtentFc Is Nothing Then
                            ApConfig.Write2Log("Extent Layer: " & apExtentLayer.Name, False, -1, True, "", Nothing)
                        End If
                        ApConfig.Write2Log("Number of study area features to process: " & CStr(numID), False, -1, True, "", Nothing)
                        ApConfig.Write2Log("Export Location: " & dirString, False, -1, True, "", Nothing)

                        ' Invalid file-name and path characters are fetched once and used to clean
                        ' every area name and extent name.
                        Dim vInvalidChar As Char()
                        vInvalidChar = System.IO.Path.GetInvalidFileNameChars()
                        Dim vInvalidPathChar As Char()
                        vInvalidPathChar = System.IO.Path.GetInvalidPathChars()

                        ' Collects OIDs of areas with an empty DepositionSet, separated by ", ".
                        ' It starts as Nothing, which Visual Basic compares equal to "", so the
                        ' first skipped OID starts the list.
                        Dim strSkippedIDs As String
                        Dim strSourceID As String
                        ' The current area's total: set from the domain query or from the reader
                        ' loop's first iDomainCount rows, then raised by any boundary amount.
                        Dim sum_deposition As Double
                        Dim mxdname As String
                        Dim pStudyAreaName As String
                        Dim pFlateralName As String
                        Dim pFlateralArea As Double
                        Dim vDAfileName1 As String
                        Dim bvaluemin As Double
                        Dim bvaluemax As Double
                        Dim bndminid As Long
                        Dim bndmaxid As Long
                        Dim pExtentFeature As IFeature
                        Dim pEnvelope As IEnvelope
                        Dim pKey As Object
                        ' Each pass handles one selected feature end to end: cells, area
                        ' fractions, domain area, deposition set, chart rows, totals, pie chart,
                        ' grid join and result row.
                        Do Until selectionFeature Is Nothing
                            ' lngValue counts features for the status text, e.g. "Processing
                            ' feature 3 of 10...".
                            lngValue = lngValue + 1
                            ' A cancel request stops the batch between features. Features already
                            ' processed keep their outputs.
                            If Not cancelTracker.Continue Then
                                Exit Function
                            End If
                            ' Each feature is queried on its own. The area list is rebuilt as a
                            ' one-item list such as "(42)".
                            strAreaIDs = "(" & selectionFeature.OID & ")"
                            m_mouseCursor.SetCursor(2)
                            m_app.StatusBar.Message(0) = "Processing feature " & lngValue & " of " & CStr(numID) & "..."
                            Dim queryCellIDs As String
                            ' The cell-ID template is fetched and checked on every pass, so a
                            ' missing key stops the batch at the first area, after the result
                            ' table has been created.
                            queryCellIDs = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "SelectCellIDs")
                            If queryCellIDs = "" Then
                                ApConfigG.ShowMessage("SQL query string to select CellIDs for charting is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If
                            ' The stored query must end where a parenthesised area list can
                            ' follow, e.g. "... (42)". "TableName" is replaced as plain text, so
                            ' that word must not appear anywhere else in the template.
                            queryCellIDs = queryCellIDs.Replace("TableName", intersectionTable) & " " & strAreaIDs

                            Dim iCellCount As Integer
                            iCellCount = 0
                            Dim cellID As Object
                            Dim cellIDString As String = ""
                            Try
                                ' Cells come back one ID per row; they are joined into a
                                ' parenthesised list for the DepositionSet and background
                                ' templates.
                                adoQuery = New OleDbCommand(queryCellIDs, m_connection)
                                adoQuery.CommandTimeout = 0
                                recordSet = adoQuery.ExecuteReader()
                                While recordSet.Read()
                                    cellID = recordSet.GetValue(0)
                                    If iCellCount = 0 Then
                                        cellIDString = "(" & CStr(cellID)
                                    Else
                                        cellIDString = cellIDString & "," & CStr(cellID)
                                    End If
                                    iCellCount = iCellCount + 1
                                End While
                                recordSet.Close()
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try
                            cellIDString = cellIDString & ")"

                            m_app.StatusBar.Message(0) = "Compute domain area..."
                            Dim dropAreaFractionString As String
                            ' AreaFraction, DepositionSet and DepositionChart are dropped and
                            ' rebuilt for each area, and DepositionMap is dropped as well.
                            dropAreaFractionString = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DropAreaFraction")
                            If dropAreaFractionString = "" Then
                                ApConfigG.ShowMessage("SQL query string to drop AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If

                            Dim iRowCount As Long
                            Try
                                ' Drop failures are ignored, so a table that does not exist yet
                                ' does not stop the run.
                                adoQuery = New OleDbCommand(dropAreaFractionString, m_connection)
                                adoQuery.CommandTimeout = 0
                                iRowCount = adoQuery.ExecuteNonQuery
                            Catch e As Exception
                            End Try

                            Dim queryAreaFraction As String
                            queryAreaFraction = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeAreaFraction")
                            If queryAreaFraction = "" Then
                                ApConfigG.ShowMessage("SQL query string to create AreaFraction table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If
                            ' Both tokens are plain-text replacements, so the template must spell
                            ' TableName and AreaIDString exactly as written here.
                            queryAreaFraction = queryAreaFraction.Replace("TableName", intersectionTable)
                            ' "AreaIDString" is replaced by the one-item area list.
                            queryAreaFraction = queryAreaFraction.Replace("AreaIDString", strAreaIDs)

                            Try
                                adoQuery = New OleDbCommand(queryAreaFraction, m_connection)
                                adoQuery.CommandTimeout = 0
                                ' Creating AreaFraction must succeed. A failure ends the run with
                                ' the exception text.
                                iRowCount = adoQuery.ExecuteNonQuery
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try

                            Dim dDomainArea As Double
                            Dim queryDomainArea As String
                            queryDomainArea = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDomainArea")
                            If queryDomainArea = "" Then
                                ApConfigG.ShowMessage("SQL query string to compute the sum of domain area is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If

                            Try
                                adoQuery = New OleDbCommand(queryDomainArea, m_connection)
                                adoQuery.CommandTimeout = 0
                                ' A null sum makes CDbl throw, which the catch turns into the
                                ' run's message, ending the batch.
                                dDomainArea = CDbl(adoQuery.ExecuteScalar)
                                If IsNumeric(dDomainArea) Then
                                    ' Domain area is the stored query's result times the cell
                                    ' area: a result of 3.5 with 144 km² cells gives 504 km².
                                    dDomainArea = dDomainArea * CDbl(vCellArea)
                                Else
                                    msgReturn = "Domain area is not numeric."
                                    Exit Function
                                End If
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try

                            m_app.StatusBar.Message(0) = "Populate table DepositionSet..."
                            Dim dropOLEDBTeeChartCHEMDEP1 As String
                            ' DepositionSet is dropped before it is rebuilt from this area's
                            ' cells.
                            dropOLEDBTeeChartCHEMDEP1 = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DropDepositionSet")
                            If dropOLEDBTeeChartCHEMDEP1 = "" Then
                                ApConfigG.ShowMessage("SQL query string to drop DepositionSet table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If

                            Try
                                ' A failed drop is ignored here too.
                                adoQuery = New OleDbCommand(dropOLEDBTeeChartCHEMDEP1, m_connection)
                                adoQuery.CommandTimeout = 0
                                iRowCount = adoQuery.ExecuteNonQuery
                            Catch e As Exception
                            End Try

                            Dim OLEDBTeeChartCHEMDEP As String
                            ' The two stored fragments are joined with a single space.
                            OLEDBTeeChartCHEMDEP = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DepositionSet1") & " " & ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DepositionSet2")
                            If OLEDBTeeChartCHEMDEP = "" Then
                                ApConfigG.ShowMessage("SQL query string to create depositionset table for charting is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                Exit Function
                            End If

                            ' The cell list of this area is appended, e.g. "(101,102,117)", so the
                            ' template must end where an IN list fits.
                            OLEDBTeeChartCHEMDEP = OLEDBTeeChartCHEMDEP & " " & cellIDString

                            Try
                                adoQuery = New OleDbCommand(OLEDBTeeChartCHEMDEP, m_connection)
                                adoQuery.CommandTimeout = 0
                                ' Creating DepositionSet must succeed; unlike the drops, a failure
                                ' here ends the run with the exception text.
                                iRowCount = adoQuery.ExecuteNonQuery
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try

                            Dim depositionSetCount As String
                            ' Fixed SQL, not a template: DepositionSet's row count decides whether
                            ' this area is charted or listed as skipped.
                            depositionSetCount = "select count(*) from depositionset"
                            Dim depositionSetRowCount As Long
                            Try
                                adoQuery = New OleDbCommand(depositionSetCount, m_connection)
                                adoQuery.CommandTimeout = 0
                                ' CLng turns the count into a number; zero sends the area to the
                                ' skipped list.
                                depositionSetRowCount = CLng(adoQuery.ExecuteScalar)
                            Catch e As Exception
                                msgReturn = e.ToString
                                Exit Function
                            End Try
                            ' An area whose DepositionSet has no rows is added to the skipped OIDs
                            ' listed in the final message.
                            If depositionSetRowCount = 0 Then
                                If strSkippedIDs = "" Then
                                    strSkippedIDs = selectionFeature.OID
                                Else
                                    strSkippedIDs = strSkippedIDs & ", " & selectionFeature.OID
                                End If
                            Else
                                ' Get rid of the unwanted table first
                                Dim dropDepChartString As String
                                dropDepChartString = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DropDepositionChart")
                                If dropDepChartString = "" Then
                                    ApConfigG.ShowMessage("SQL query string to drop DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If

                                Try
                                    ' A failed drop is ignored, as above.
                                    adoQuery = New OleDbCommand(dropDepChartString, m_connection)
                                    adoQuery.CommandTimeout = 0
                                    iRowCount = adoQuery.ExecuteNonQuery
                                Catch e As Exception
                                End Try

                                Dim dropOLEDBTeeChartMAP As String
                                dropOLEDBTeeChartMAP = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "DropDepositionMap")
                                If dropOLEDBTeeChartMAP = "" Then
                                    ApConfigG.ShowMessage("SQL query string to drop DepositionMap table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                Try
                                    ' A failed drop is ignored, as above.
                                    adoQuery = New OleDbCommand(dropOLEDBTeeChartMAP, m_connection)
                                    adoQuery.CommandTimeout = 0
                                    iRowCount = adoQuery.ExecuteNonQuery
                                Catch e As Exception
                                End Try

                                m_app.StatusBar.Message(0) = "Populate table DepositionChart..."
                                'Load rows into DepositionChart table
                                Dim OLEDBTeeChartCHEMRM As String
                                ' DepositionChart is computed from the tables built above for this
                                ' area; a failure ends the run.
                                OLEDBTeeChartCHEMRM = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionChart")
                                If OLEDBTeeChartCHEMRM = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute DepositionChart table is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If

                                Try
                                    adoQuery = New OleDbCommand(OLEDBTeeChartCHEMRM, m_connection)
                                    adoQuery.CommandTimeout = 0
                                    iRowCount = adoQuery.ExecuteNonQuery
                                Catch e As Exception
                                    msgReturn = e.ToString
                                    Exit Function
                                End Try

                                m_mouseCursor.SetCursor(2)
                                m_app.StatusBar.Message(0) = "Plotting total deposition from selected sources"
                                ' The total starts at zero for each area before the reader loop or
                                ' the domain query sets it.
                                sum_deposition = 0

                                '------------------------
                                ' SET UP OTHER VARIABLES
                                '------------------------
                                If ApConfigIXDEZO.frmSelectSources.radSlice.Checked = True Then
                                    ' With top contributors, group selections are cleared and
                                    ' every source is selected. Ranking then runs over all
                                    ' sources, with no grouping.
                                    For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.Items.Count - 1
                                        ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SetSelected(iCnt, False)
                                    Next
                                    For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbContributors.Items.Count - 1
                                        ApConfigIXDEZO.frmSelectSources.lbContributors.SetSelected(iCnt, True)
                                    Next
                                End If
                                ' pSourceName becomes a parenthesised ID list of the contributor
                                ' selection, e.g. "(3,7,12)".
                                For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count - 1
                                    ' Each selected name is turned back into its source ID through
                                    ' the description-to-ID list.
                                    pSourceID = CType(m_sourceValueList.Item(ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems(iCnt)), Long)
                                    If iCnt = 0 Then
                                        pSourceName = "(" & CStr(pSourceID)
                                    Else
                                        pSourceName = pSourceName & "," & CStr(pSourceID)
                                    End If
                                Next
                                pSourceName = pSourceName & ")"
                                ' strSourceID is built the same way from the domain selection.
                                For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count - 1
                                    ' Domain IDs are listed the same way; strSourceID feeds only
                                    ' the domain total query.
                                    pSourceID = CType(m_sourceValueList.Item(ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems(iCnt)), Long)
                                    If iCnt = 0 Then
                                        strSourceID = "(" & CStr(pSourceID)
                                    Else
                                        strSourceID = strSourceID & "," & CStr(pSourceID)
                                    End If
                                Next
                                strSourceID = strSourceID & ")"

                                Dim iNumber As Integer
                                Dim iDomainCount As Integer
                                Dim pSourcesArry As New ArrayList
                                Dim pSourcesDesc As New ArrayList
                                ' The chart count is the number of selected contributors, or the
                                ' top-N number from the combo.
                                If ApConfigIXDEZO.frmSelectSources.radContributors.Checked = True Then
                                    ' With individual contributors chosen, the count is the number
                                    ' selected, so every selected contributor is charted.
                                    iNumber = ApConfigIXDEZO.frmSelectSources.lbContributors.SelectedItems.Count()
                                Else
                                    ' CInt of the combo text; a non-numeric entry throws and ends
                                    ' the run through the outer catch.
                                    iNumber = CInt(ApConfigIXDEZO.frmSelectSources.cboSlicesSources.Text)
                                End If
                                ' The domain count is used only with the domain-by-count option;
                                ' otherwise 0 keeps the reader loop from adding to sum_deposition.
                                If ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked = True Then
                                    iDomainCount = CInt(ApConfigIXDEZO.frmSelectSources.cboSlicesDomain.Text)
                                Else
                                    iDomainCount = 0
                                End If
                                Dim iITeeChart As Integer
                                iITeeChart = 0

                                Dim pSortedList As SortedList
                                Dim sourceIDHash As New Hashtable
                                ' sourceIDHash maps source ID text to group ID, for selected
                                ' groups only. It is empty under top contributors because the
                                ' group selection was cleared above.
                                For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                                    ' A selected group name gives its Long ID, which in turn gives
                                    ' its member list.
                                    pGroupIDGO = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(iCnt))
                                    pSortedList = CType(m_groupSourceIDRef.Item(pGroupIDGO), SortedList)
                                    For Each pKey In pSortedList.Keys
                                        ' Only members that are known sources are mapped; other
                                        ' IDs in the group are ignored.
                                        If m_sourceDescList.ContainsKey(pKey) = True Then
                                            ' The source ID is stored as text, the same form the
                                            ' reader loop uses for its lookups.
                                            ApConfigBasic.HashtableAddValue(sourceIDHash, CStr(pKey), pGroupIDGO, False)
                                        End If
                                    Next
                                Next

                                iITeeChart = 0
                                Dim iTotal As Integer
                                iTotal = 0
                                Dim OLEDBTotalDeposition As String

                                ' DepositionSum1, the contributor ID list and DepositionSum2 are
                                ' joined in that order. Column 0 of the result is read as the
                                ' source ID and column 1 as its amount.
                                OLEDBTotalDeposition = OLEDBTeeChartCHEMDEP1 & " " & pSourceName & " " & OLEDBTeeChartCHEMDEP2
                                Dim sourceDeposition As Object
                                Dim domainDeposition As Double = 0
                                Dim groupDeposition As Object
                                Dim depositionHash As New Hashtable
                                Dim sourceID As Object
                                pGLayer2.RowCount(Nothing)
                                Try
                                    ' Charting takes rows in the order this query returns them, so
                                    ' the templates decide which sources come first and count as
                                    ' the top ones.
                                    adoQuery = New OleDbCommand(OLEDBTotalDeposition, m_connection)
                                    adoQuery.CommandTimeout = 0
                                    recordSet = adoQuery.ExecuteReader()
                                    While recordSet.Read()
                                        sourceID = recordSet.GetValue(0)
                                        ' Numeric IDs become Long so they match the Long keys of
                                        ' m_sourceDescList; a key of another numeric type would
                                        ' make the SortedList lookup throw.
                                        If IsNumeric(sourceID) Then
                                            sourceID = CLng(sourceID)
                                        End If
                                        ' Amounts stay Object, so the additions below use
                                        ' late-bound arithmetic on whatever numeric type the
                                        ' provider returns.
                                        sourceDeposition = recordSet.GetValue(1)
                                        ' Reading stops once the row counter has passed both the
                                        ' chart limit iNumber and the domain limit iDomainCount.
                                        ' With iNumber 5 and iDomainCount 0 the sixth row ends the
                                        ' loop. With iNumber 5 and iDomainCount 8, rows 6 to 8
                                        ' still feed sum_deposition but are not charted.
                                        If iITeeChart > iNumber - 1 And iITeeChart > iDomainCount - 1 Then Exit While
                                        ' Only the first iNumber rows reach the chart table. A
                                        ' source mapped to a selected group is merged into one row
                                        ' per group and area. Any other source gets its own row
                                        ' and its own pie slice at once.
                                        If iITeeChart <= iNumber - 1 Then
                                            ' Mapped sources are recognised by a non-empty lookup
                                            ' result, made text by prefixing "".
                                            If "" & ApConfigBasic.HashtableGetValue(sourceIDHash, CStr(sourceID), Nothing, True) <> "" Then
                                                groupDeposition = ApConfigBasic.HashtableGetValue(sourceIDHash, CStr(sourceID), Nothing, True)
                                                ' depositionHash holds the running total for each
                                                ' group ID in this area. When the group already has
                                                ' a total, its BatchGraphValues row is found by
                                                ' group name and area OID and the new amount is
                                                ' added. For example, 4.0 already stored plus 2.5
                                                ' gives 6.5 in both the row and the hash.
                                                If "" & ApConfigBasic.HashtableGetValue(depositionHash, CStr(groupDeposition), Nothing, True) <> "" Then
                                                    Dim pQueryFilter As IQueryFilter
                                                    pQueryFilter = New QueryFilter
                                                    ' For example SOURCE_NAME='Industry' AND AREA_ID=42,
                                                    ' using the field names bound to the chart table.
                                                    pQueryFilter.WhereClause = apFieldSourceName.Name & "='" & m_groupDescList.Item(CType(groupDeposition, Long)) & "'" & " AND " & apFieldAreaID.Name & "=" & selectionFeature.OID
                                                    Dim pCursor As ICursor
                                                    Dim pGDepFeature As IRow
                                                    ' The cursor is opened without recycling, so the row
                                                    ' it returns is a separate object that can be
                                                    ' changed and stored.
                                                    pCursor = pGLayer2.Search(pQueryFilter, False)
                                                    If Not pCursor Is Nothing Then
                                                        pGDepFeature = CType(pCursor.NextRow, IRow)
                                                        If Not pGDepFeature Is Nothing Then
                                                            Dim newDeposition As Object
                                                            ' The stored cell value and the new amount are
                                                            ' added, and the result is written back before the
                                                            ' hash is updated to match.
                                                            newDeposition = sourceDeposition + pGDepFeature.Value(apFieldCellValue.index)
                                                            pGDepFeature.Value(apFieldCellValue.index) = newDeposition
                                                            pGDepFeature.Store()
                                                            ' domainDeposition counts everything charted,
                                                            ' grouped or not, so the "Other sources" remainder
                                                            ' is whatever the charted rows do not cover.
                                                            domainDeposition = domainDeposition + sourceDeposition
                                                            ApConfigBasic.HashtableAddValue(depositionHash, CStr(groupDeposition), newDeposition, True)
                                                        End If
                                                    End If
                                                    If Not pCursor Is Nothing Then
                                                        ' The cursor is released at once, since a new one is
                                                        ' opened for every later member of the same group.
                                                        Marshal.ReleaseComObject(pCursor)
                                                        pCursor = Nothing
                                                    End If
                                                Else
                                                    ' This is the first source seen for this group. A
                                                    ' row is created under the group's name and the hash
                                                    ' starts at this amount.
                                                    Dim pIDFeature As IRow
                                                    ' First member of this group in this area: a new row
                                                    ' starts under the group's name.
                                                    pIDFeature = pGLayer2.CreateRow
                                                    pIDFeature.Value(apFieldAreaID.index) = selectionFeature.OID
                                                    pIDFeature.Value(apFieldSourceName.index) = "" & m_groupDescList.Item(CType(groupDeposition, Long))
                                                    pIDFeature.Value(apFieldCellValue.index) = sourceDeposition
                                                    pIDFeature.Store()
                                                    domainDeposition = domainDeposition + sourceDeposition
                                                    ApConfigBasic.HashtableAddValue(depositionHash, CStr(groupDeposition), sourceDeposition, True)
                                                End If
                                            Else
                                                ' An ungrouped source gets its own row. Its
                                                ' formatted value and name are appended to the pie
                                                ' arrays in reader order.
                                                Dim pIDFeature As IRow
                                                pIDFeature = pGLayer2.CreateRow
                                                pIDFeature.Value(apFieldAreaID.index) = selectionFeature.OID
                                                pIDFeature.Value(apFieldSourceName.index) = m_sourceDescList.Item(CType(sourceID, Long))
                                                pIDFeature.Value(apFieldCellValue.index) = sourceDeposition
                                                pIDFeature.Store()
                                                ' Values go to the pie as text formatted to two
                                                ' decimals under the regional settings, e.g. 1234.5
                                                ' as "1,234.50" where digits are grouped.
                                                pSourcesArry.Add(FormatNumber(sourceDeposition, 2))
                                                pSourcesDesc.Add(m_sourceDescList.Item(CType(sourceID, Long)))
                                                domainDeposition = domainDeposition + sourceDeposition
                                            End If
                                        End If

                                        ' sum_deposition grows here only for the first
                                        ' iDomainCount rows. When the domain-by-count option is
                                        ' off, iDomainCount is 0 and the total comes from the
                                        ' domain query below instead.
                                        If iITeeChart <= iDomainCount - 1 Then
                                            sum_deposition = sum_deposition + sourceDeposition
                                        End If
                                        ' The counter advances for every row read, charted or not,
                                        ' so both limits are measured in rows.
                                        iITeeChart = iITeeChart + 1
                                    End While
                                    recordSet.Close()
                                Catch e As Exception
                                    msgReturn = e.ToString
                                    Exit Function
                                End Try
                                Dim sumDomainSQLcmd As String
                                sumDomainSQLcmd = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionDomain")

                                If sumDomainSQLcmd = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute Sum of domain deposition is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If

                                ' With the domain-by-count option on, sum_deposition keeps the
                                ' loop's top-N total. Otherwise it is replaced by the stored
                                ' domain query run over the domain-selected ID list, appended as
                                ' text such as "(3,7,12)".
                                If ApConfigIXDEZO.frmSelectSources.radSliceDomain.Checked = False Then
                                    sumDomainSQLcmd = sumDomainSQLcmd & " " & strSourceID
                                    Try
                                        adoQuery = New OleDbCommand(sumDomainSQLcmd, m_connection)
                                        adoQuery.CommandTimeout = 0
                                        ' The domain total is the stored query's scalar; a null
                                        ' result makes CDbl throw and ends the run.
                                        sum_deposition = CDbl(adoQuery.ExecuteScalar)
                                    Catch e As Exception
                                        msgReturn = e.ToString
                                        Exit Function
                                    End Try
                                End If

                                ' Reset for each area, so an area without a boundary adds nothing
                                ' from it.
                                Dim backgroundDeposition As Double = 0

                                Dim boundaryName As String
                                ' The combo text "None" means no boundary was chosen.
                                boundaryName = ApConfigIXDEZO.frmSelectSources.cboBndSource.Text
                                Dim sourceSQLcmd As String
                                sourceSQLcmd = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionSources")
                                If sourceSQLcmd = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute Sum of selected sources is not defined in EPASQLString table in ArcHydro Schema Database.", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                ' Token replacement is plain text. "CellArea" becomes the cell
                                ' area (144 unless configured) and "SourceIDString" becomes the
                                ' contributor list. These words must not appear in the template
                                ' for any other purpose.
                                sourceSQLcmd = sourceSQLcmd.Replace("CellArea", vCellArea)
                                ' The same contributor list used for the chart query goes into the
                                ' sources statement.
                                sourceSQLcmd = sourceSQLcmd.Replace("SourceIDString", pSourceName)

                                Dim selectBoundarySourceIDString As String
                                selectBoundarySourceIDString = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "SelectedBoundary")
                                If selectBoundarySourceIDString = "" Then
                                    ApConfigG.ShowMessage("SQL query string to select Source ID for selected boundary is not defined in EPASQLString table in ArcHydro Schema Database!", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                ' Single quotes in the boundary name are doubled so the name stays
                                ' one SQL string literal: a'b becomes a''b.
                                selectBoundarySourceIDString = selectBoundarySourceIDString.Replace("BoundaryName", boundaryName.Replace("'", "''"))

                                Dim backgroundDepositionString As String
                                backgroundDepositionString = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionBackGround")
                                If backgroundDepositionString = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute deposition from the boundary is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                ' "CellIDString" gets this area's cell list, e.g. "(101,102)".
                                backgroundDepositionString = backgroundDepositionString.Replace("CellArea", vCellArea)
                                backgroundDepositionString = backgroundDepositionString.Replace("CellIDString", cellIDString)

                                Dim massTransferSQLCmd As String
                                massTransferSQLCmd = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionTotal1") & " " & ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionTotal2")
                                If massTransferSQLCmd = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute total deposition is not defined in EPASQLString table in ArcHydro Schema Database!", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                massTransferSQLCmd = massTransferSQLCmd.Replace("CellArea", vCellArea)
                                ' The total statement gets the same cell area and contributor list
                                ' as the sources statement; its BoundaryID token is filled later,
                                ' once the boundary's ID is known.
                                massTransferSQLCmd = massTransferSQLCmd.Replace("SourceIDString", pSourceName)
                                Dim pBndSourceID As Object
                                ' With no boundary chosen, BoundaryID in the background query
                                ' becomes -999 and only the sources query runs. With a boundary,
                                ' its source ID is looked up first and the combined total query
                                ' runs instead.
                                If boundaryName = "None" Then
                                    pBndSourceID = -999
                                    ' The background template still has BoundaryID replaced with
                                    ' -999, which is the text GetBoundaryRange later searches for.
                                    backgroundDepositionString = backgroundDepositionString.Replace("BoundaryID", "-999")
                                    ' Without a boundary only the sources statement runs, as a
                                    ' non-query; its affected-row count is kept in iTotal. With a
                                    ' boundary, the total statement runs instead.
                                    adoQuery = New OleDbCommand(sourceSQLcmd, m_connection)
                                    adoQuery.CommandTimeout = 0
                                    Try
                                        iTotal = adoQuery.ExecuteNonQuery
                                    Catch e As Exception
                                        msgReturn = e.ToString
                                        Exit Function
                                    End Try
                                Else
                                    Try
                                        ' The boundary's source ID is looked up by name before its
                                        ' background sum can be built.
                                        adoQuery = New OleDbCommand(selectBoundarySourceIDString, m_connection)
                                        adoQuery.CommandTimeout = 0
                                        recordSet = adoQuery.ExecuteReader()
                                        ' Only the first row of the boundary lookup is used. A
                                        ' non-numeric value is kept as it is and substituted into
                                        ' the queries as text.
                                        While recordSet.Read()
                                            pBndSourceID = recordSet.GetValue(0)
                                            If Not IsNumeric(pBndSourceID) Then
                                                Exit While
                                            Else
                                                pBndSourceID = CLng(pBndSourceID)
                                                Exit While
                                            End If
                                        End While
                                        recordSet.Close()
                                        ' The looked-up ID replaces BoundaryID in the background
                                        ' template; GetBoundaryRange searches for this same value
                                        ' when the range option is on.
                                        backgroundDepositionString = backgroundDepositionString.Replace("BoundaryID", CStr(pBndSourceID))
                                        Try
                                            adoQuery = New OleDbCommand(backgroundDepositionString, m_connection)
                                            adoQuery.CommandTimeout = 0
                                            ' A failed background sum leaves backgroundDeposition
                                            ' at the 0 it was given for this area. The boundary
                                            ' then still gets a row but adds nothing to the
                                            ' totals.
                                            backgroundDeposition = CDbl(adoQuery.ExecuteScalar)
                                        Catch e As Exception
                                        End Try

                                        ' The boundary source joins a selected group only when
                                        ' that group's member list contains its ID. It then
                                        ' follows the same merge-or-create rule as the grouped
                                        ' sources above.
                                        For iCnt = 0 To ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems.Count - 1
                                            pGroupIDGO = m_groupValueList.Item(ApConfigIXDEZO.frmSelectSources.lbGroupsSources.SelectedItems(iCnt))
                                            pSortedList = CType(m_groupSourceIDRef.Item(pGroupIDGO), SortedList)
                                            ' The ID is converted to Long to match the member
                                            ' keys; a non-numeric boundary ID throws here and ends
                                            ' the run through the surrounding catch.
                                            If pSortedList.ContainsKey(CType(pBndSourceID, Long)) Then
                                                ApConfigBasic.HashtableAddValue(sourceIDHash, CStr(pBndSourceID), pGroupIDGO, False)
                                            End If
                                        Next

                                        Dim pCursor As ICursor
                                        Dim pGDepFeature As IRow
                                        ' In every branch below, the boundary amount is added to
                                        ' both domainDeposition and sum_deposition. It therefore
                                        ' counts toward the total and never ends up in "Other
                                        ' sources".
                                        If "" & ApConfigBasic.HashtableGetValue(sourceIDHash, CStr(pBndSourceID), Nothing, True) <> "" Then
                                            groupDeposition = ApConfigBasic.HashtableGetValue(sourceIDHash, CStr(pBndSourceID), Nothing, True)
                                            If "" & ApConfigBasic.HashtableGetValue(depositionHash, CStr(groupDeposition), Nothing, True) <> "" Then
                                                Dim pQueryFilter As IQueryFilter
                                                pQueryFilter = New QueryFilter
                                                pQueryFilter.WhereClause = apFieldSourceName.Name & "='" & m_groupDescList.Item(CType(groupDeposition, Long)) & "'" & " AND " & apFieldAreaID.Name & "=" & selectionFeature.OID
                                                pCursor = pGLayer2.Search(pQueryFilter, False)
                                                If Not pCursor Is Nothing Then
                                                    pGDepFeature = CType(pCursor.NextRow, IRow)
                                                    If Not pGDepFeature Is Nothing Then
                                                        Dim newDeposition As Object
                                                        ' The boundary amount is added to the group's stored
                                                        ' value, as for grouped sources in the reader loop.
                                                        newDeposition = backgroundDeposition + pGDepFeature.Value(apFieldCellValue.index)
                                                        pGDepFeature.Value(apFieldCellValue.index) = newDeposition
                                                        pGDepFeature.Store()
                                                        domainDeposition = domainDeposition + backgroundDeposition
                                                        sum_deposition = sum_deposition + backgroundDeposition
                                                        ApConfigBasic.HashtableAddValue(depositionHash, CStr(groupDeposition), newDeposition, True)
                                                    End If
                                                End If
                                                If Not pCursor Is Nothing Then
                                                    Marshal.ReleaseComObject(pCursor)
                                                    pCursor = Nothing
                                                End If
                                            Else
                                                ' First member of this group in this area: a new row
                                                ' starts at the boundary amount.
                                                pGDepFeature = pGLayer2.CreateRow
                                                pGDepFeature.Value(apFieldAreaID.index) = selectionFeature.OID
                                                pGDepFeature.Value(apFieldSourceName.index) = "" & m_groupDescList.Item(CType(groupDeposition, Long))
                                                pGDepFeature.Value(apFieldCellValue.index) = backgroundDeposition
                                                pGDepFeature.Store()
                                                domainDeposition = domainDeposition + backgroundDeposition
                                                sum_deposition = sum_deposition + backgroundDeposition
                                                ApConfigBasic.HashtableAddValue(depositionHash, CStr(groupDeposition), backgroundDeposition, True)
                                            End If
                                        Else
                                            ' An ungrouped boundary gets its own row and its own
                                            ' slice under the boundary name.
                                            pGDepFeature = pGLayer2.CreateRow
                                            pGDepFeature.Value(apFieldAreaID.index) = selectionFeature.OID
                                            pGDepFeature.Value(apFieldSourceName.index) = boundaryName
                                            pGDepFeature.Value(apFieldCellValue.index) = backgroundDeposition
                                            pGDepFeature.Store()
                                            pSourcesArry.Add(FormatNumber(backgroundDeposition, 2))
                                            pSourcesDesc.Add(boundaryName)
                                            domainDeposition = domainDeposition + backgroundDeposition
                                            sum_deposition = sum_deposition + backgroundDeposition
                                        End If
                                        ' BoundaryID in the total query gets the boundary ID
                                        ' looked up above.
                                        massTransferSQLCmd = massTransferSQLCmd.Replace("BoundaryID", CStr(pBndSourceID))
                                        ' With a boundary, the total statement runs in place of
                                        ' the sources statement; a failure ends the run.
                                        adoQuery = New OleDbCommand(massTransferSQLCmd, m_connection)
                                        adoQuery.CommandTimeout = 0
                                        Try
                                            iTotal = adoQuery.ExecuteNonQuery
                                        Catch e As Exception
                                            msgReturn = e.ToString
                                            Exit Function
                                        End Try

                                    Catch e As Exception
                                        ' A failure in the lookup, the group mapping or the chart
                                        ' rows ends the run with its text.
                                        msgReturn = e.ToString
                                        Exit Function
                                    End Try
                                End If

                                ' Group slices are appended after all individual sources and after
                                ' the individual boundary slice. Groups therefore always come last
                                ' in the pie arrays, whatever their size.
                                For Each pKey In depositionHash.Keys
                                    ' Hashtable enumeration order is not defined, so group slices
                                    ' have no fixed order among themselves; each value is the
                                    ' group's final total for this area.
                                    sourceDeposition = ApConfigBasic.HashtableGetValue(depositionHash, CStr(pKey), Nothing, True)
                                    pSourcesArry.Add(FormatNumber(sourceDeposition, 2))
                                    ' The hash keys are ID text, converted back to Long for the
                                    ' name lookup.
                                    pSourcesDesc.Add(m_groupDescList.Item(CType(pKey, Long)))
                                Next

                                Dim maxContributeSQLcmd As String
                                maxContributeSQLcmd = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionMax")
                                If maxContributeSQLcmd = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute maximum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                Dim maxValue As Double

                                adoQuery = New OleDbCommand(maxContributeSQLcmd, m_connection)
                                adoQuery.CommandTimeout = 0
                                Try
                                    ' Failures are ignored. maxValue and minValue bound the
                                    ' classes of the grid renderer set up later.
                                    maxValue = CDbl(adoQuery.ExecuteScalar)
                                Catch e As Exception
                                End Try

                                Dim minContributeSQLcmd As String
                                minContributeSQLcmd = ApConfigIXDEZO.GetSQLQuery(myIXDEZOTable, "ComputeDepositionMin")
                                If minContributeSQLcmd = "" Then
                                    ApConfigG.ShowMessage("SQL query string to compute minimum deposition is not defined in EPASQLString table in ArcHydro Schema Database!", m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                                    Exit Function
                                End If
                                Dim minValue As Double

                                adoQuery = New OleDbCommand(minContributeSQLcmd, m_connection)
                                adoQuery.CommandTimeout = 0
                                Try
                                    minValue = CDbl(adoQuery.ExecuteScalar)
                                Catch e As Exception
                                End Try

                                Dim bTotalDomain As Boolean
                                ' No remainder slice is added when the chart count equals the
                                ' number of sources selected for the domain. Otherwise "Other
                                ' sources" is sum_deposition minus domainDeposition: a total of
                                ' 120.0 with 95.5 charted gives 24.5.
                                If iNumber = ApConfigIXDEZO.frmSelectSources.lbDomain.SelectedItems.Count Then
                                    bTotalDomain = False
                                Else
                                    bTotalDomain = True
                                End If
                                If bTotalDomain = True Then
                                    Dim pIDDFeature As IRow
                                    pIDDFeature = pGLayer2.CreateRow
                                    pIDDFeature.Value(apFieldAreaID.index) = selectionFeature.OID
                                    pIDDFeature.Value(apFieldSourceName.index) = "Other sources"
                                    pIDDFeature.Value(apFieldCellValue.index) = sum_deposition - domainDeposition
                                    pIDDFeature.Store()
                                    ' The remainder is appended to the pie arrays too, so it is
                                    ' always the last slice.
                                    pSourcesArry.Add(FormatNumber(sum_deposition - domainDeposition, 2))
                                    pSourcesDesc.Add("Other sources")
                                End If

                                '---------------------------
                                'set up unit for chart title
                                '---------------------------

                                strChartTitle = ApConfigIXDEZO.frmSelectSources.txtChartTitle.Text

                                Dim ChartUnitTitle As String
                                ChartUnitTitle = ""

                                ' The unit comes from configuration only; empty means no unit in
                                ' the title.
                                ChartUnitTitle = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "Unit", "", "")

                                Dim ChartSubtitle As String
                                Dim rangeStr As String
                                ChartSubtitle = ""
                                rangeStr = ""

                                If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled = True And ApConfigIXDEZO.frmSelectSources.chkRange.Checked = True Then
                                    If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled = True And ApConfigIXDEZO.frmSelectSources.chkRange.Checked = True Then
                                        ' backgroundDepositionString already has this area's cells
                                        ' and the chosen boundary ID in place. GetBoundaryRange
                                        ' swaps that ID for each model boundary from query3 in
                                        ' turn and returns the results through the four ByRef
                                        ' variables.
                                        Call GetBoundaryRange(m_connection, query3, backgroundDepositionString, pBndSourceID, bvaluemin, bvaluemax, bndminid, bndmaxid)
                                    End If
                                    ' The range uses the min and max from GetBoundaryRange at two
                                    ' decimals, e.g. "1.50 g - 7.00 g".
                                    rangeStr = "Boundary Range  = " & FormatNumber(bvaluemin, 2) & " g - " & FormatNumber(bvaluemax, 2) & " g"
                                End If
                                ' The total is shown to one decimal and the area to two, e.g.
                                ' "Total mercury = 120.0 g. Total Area  = 504.00 Sq km."
                                ChartSubtitle = "Total mercury = " & FormatNumber(sum_deposition, 1) & " g." & " Total Area  = " & FormatNumber(dDomainArea, 2) & " Sq km."

                                '-------------------------------------------
                                'start making pie chart, and map deposition
                                '-------------------------------------------
                                'size of map variables
                                Dim baseMapName As String
                                ' The prefix is empty in result-table-only mode and "Map_"
                                ' otherwise. An extent ID found below replaces either one with
                                ' "<extent ID>_".
                                baseMapName = ""
                                If blnCreateDBOnly = False Then
                                    baseMapName = "Map_"
                                End If

                                Dim pArea As IArea
                                Dim vCentroid As IPoint
                                Dim lExtentCount As Long
                                lExtentCount = 0
                                pFlateralName = ""
                                pFlateralArea = 0

                                ' The extent feature hit by the study area's centroid is looked
                                ' up. The centroid is projected only when the reference names
                                ' differ, and only the first hit is used.
                                If iExtentIDFieldIndex > -1 Or blnZoomToRelatedFeature = True Then
                                    ' ShapeCopy gives a copy, so projecting the centroid leaves
                                    ' the feature's own shape untouched.
                                    vCentroid = CType(selectionFeature.ShapeCopy, IArea).Centroid
                                    If blnProjectFeatures = True Then
                                        vCentroid.Project(pExtentSpatialRef)
                                    End If

                                    ' SpatialQuery returns a cursor over extent features
                                    ' intersecting the centroid and sets lExtentCount by
                                    ' reference.
                                    pExtentCursor = ApConfig.SpatialQuery(pExtentFc, vCentroid, esriSpatialRelEnum.esriSpatialRelIndexIntersects, lExtentCount)
                                    If lExtentCount > 0 Then
                                        pExtentFeature = pExtentCursor.NextFeature

                                        If iExtentIDFieldIndex > -1 Then
                                            ' An extent ID is used only when it is not null and
                                            ' not blank after trimming. It then replaces the
                                            ' file-name prefix for this area.
                                            If Not IsDBNull(pExtentFeature.Value(iExtentIDFieldIndex)) Then
                                                If Trim(CStr(pExtentFeature.Value(iExtentIDFieldIndex))) <> "" Then
                                                    pFlateralName = Trim(CStr(pExtentFeature.Value(iExtentIDFieldIndex)))
                                                    Dim s As Char
                                                    For Each s In vInvalidChar
                                                        ' Each invalid character is replaced on its own, so
                                                        ' "A:B" becomes "A_B".
                                                        pFlateralName = pFlateralName.Replace(s, "_")
                                                    Next
                                                    Dim p As Char
                                                    For Each p In vInvalidPathChar
                                                        pFlateralName = pFlateralName.Replace(p, "_")
                                                    Next
                                                    baseMapName = pFlateralName & "_"
                                                End If
                                            End If
                                        End If

                                        ' The extent feature's area is taken from a copy of its
                                        ' shape, in the extent dataset's own units.
                                        pArea = CType(pExtentFeature.ShapeCopy, IArea)

                                        ' Extent area is the shape area times the square of the
                                        ' length factor. With a factor of 0.001, an area of
                                        ' 2,500,000 gives 2.5.
                                        pFlateralArea = pArea.Area * dLengthConv * dLengthConv
                                    End If
                                    If Not pExtentCursor Is Nothing Then
                                        Marshal.ReleaseComObject(pExtentCursor)
                                        pExtentCursor = Nothing
                                    End If
                                End If

                                pStudyAreaName = ""

                                If Not IsDBNull(selectionFeature.Value(iIDFieldIndex)) Then
                                    ' The ID value becomes trimmed text, so a numeric ID such as
                                    ' 42 gives "42".
                                    pStudyAreaName = Trim(CStr(selectionFeature.Value(iIDFieldIndex)))
                                End If

                                ' Characters not allowed in file or path names become underscores,
                                ' so "A/B" becomes "A_B". An empty or null ID falls back to the
                                ' OID.
                                If pStudyAreaName <> "" Then
                                    Dim s As Char
                                    For Each s In vInvalidChar
                                        pStudyAreaName = pStudyAreaName.Replace(s, "_")
                                    Next
                                    Dim p As Char
                                    For Each p In vInvalidPathChar
                                        pStudyAreaName = pStudyAreaName.Replace(p, "_")
                                    Next
                                End If
                                If pStudyAreaName = "" Then
                                    ' The OID becomes the name, e.g. "17", when the ID field holds
                                    ' nothing usable.
                                    pStudyAreaName = selectionFeature.OID
                                End If

                                ' The title is "<header> - <area name>", with " (<unit>)" added
                                ' only when a unit is configured.
                                strChartTitle = strChartTitle & " - " & pStudyAreaName
                                If ChartUnitTitle <> "" Then
                                    strChartTitle = strChartTitle & " (" & ChartUnitTitle & ")"
                                End If

                                Dim pBase As String
                                pBase = baseMapName

                                ' The report ID is prefix, dataset base name, "_" and the area
                                ' name, e.g. "Map_Lakes_42".
                                mxdname = pBase & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName

                                Dim fn As String
                                If blnCreateDBOnly = False Then
                                    ' A new chart form per area, disposed after the map stage; its
                                    ' size is the configured chart size in pixels.
                                    Dim frmTeeChart3 As New frmTeeChartPro3
                                    frmTeeChart3.Width = dPieChartWidth
                                    frmTeeChart3.Height = dPieChartHeight
                                    ' Values and names are passed as parallel lists in the order
                                    ' they were added: individual sources, an ungrouped boundary,
                                    ' groups, then "Other sources".
                                    frmTeeChart3.SetValues(pSourcesArry, pSourcesDesc, strChartTitle, ChartSubtitle, rangeStr)

                                    ' Percent marks use two decimals when the percent option is
                                    ' chosen.
                                    If ApConfigIXDEZO.frmSelectSources.radPct.Checked Then
                                        frmTeeChart3.TChartDeposition.Series(0).Marks.Style = Styles.MarksStyles.Percent
                                        frmTeeChart3.TChartDeposition.Series(0).PercentFormat = "##.##%"
                                    End If

                                    frmTeeChart3.TChartDeposition.SubHeader.Alignment = System.Drawing.StringAlignment.Near
                                    frmTeeChart3.TChartDeposition.Header.Alignment = System.Drawing.StringAlignment.Near
                                    ' The chart is drawn before the legend width is read below.
                                    frmTeeChart3.TChartDeposition.Draw()

                                    frmTeeChart3.TChartDeposition.Legend.Symbol.Squared = True
                                    Dim dWidth2 As Double
                                    ' The first legend column is clamped to
                                    ' iLegendMinWidth..iLegendMaxWidth (300 to 350 by default).
                                    ' Auto width is turned off only when clamping is needed.
                                    dWidth2 = frmTeeChart3.TChartDeposition.Legend.ColumnWidths(0).ToString
                                    If dWidth2 < iLegendMinWidth Then
                                        ' Auto width is switched off so the assigned width is used
                                        ' instead of the computed one.
                                        frmTeeChart3.TChartDeposition.Legend.ColumnWidthAuto = False
                                        frmTeeChart3.TChartDeposition.Legend.ColumnWidths(0) = iLegendMinWidth
                                    ElseIf dWidth2 > iLegendMaxWidth Then
                                        frmTeeChart3.TChartDeposition.Legend.ColumnWidthAuto = False
                                        frmTeeChart3.TChartDeposition.Legend.ColumnWidths(0) = iLegendMaxWidth
                                    End If
                                    Dim iCount As Integer
                                    ' iCount is the number of slices in the series after
                                    ' SetValues.
                                    iCount = frmTeeChart3.TChartDeposition.Series(0).Count
                                    Dim pValue As Double

                                    frmTeeChart3.TChartDeposition.Series(0).ValueMarkText(0)
                                    strParam = ""
                                    For j = 0 To iCount - 1
                                        ' With the "##.##%" pattern, a share too small to show at
                                        ' two decimals leaves only the "%" sign. If any mark reads
                                        ' exactly that, the pattern gains a third decimal.
                                        If frmTeeChart3.TChartDeposition.Series(0).ValueMarkText(j) = "%" Then
                                            If ApConfigIXDEZO.frmSelectSources.radPct.Checked Then
                                                frmTeeChart3.TChartDeposition.Series(0).Marks.Style = Styles.MarksStyles.Percent
                                                frmTeeChart3.TChartDeposition.Series(0).PercentFormat = "##.###%"
                                            End If
                                        End If
                                    Next
                                    ' Repaint and refresh recalculate mark positions, which the
                                    ' overlap step reads next.
                                    frmTeeChart3.Pie1.Repaint()
                                    frmTeeChart3.Refresh()
                                    Dim w As Integer
                                    Dim r As Integer
                                    w = frmTeeChart3.TChartDeposition.Bitmap.Width
                                    're-arrange labels to avoid overlap
                                    Dim bOverlap2 As Boolean
                                    bOverlap2 = False
                                    ' Rearrangement needs at least three slices.
                                    If iCount >= 3 Then
                                        For j = 0 To iCount - 1
                                            ' A slice counts as small when its share of
                                            ' sum_deposition is below dMinAreaPercent (0.02 unless
                                            ' configured). A small slice among the last two never
                                            ' triggers the rearrangement. The scan stops at the
                                            ' first small slice and leaves j at its index.
                                            If frmTeeChart3.TChartDeposition.Series(0)(j).Y / sum_deposition < dMinAreaPercent Then
                                                If j > iCount - 3 Then Exit For
                                                bOverlap2 = True
                                                Exit For
                                            End If
                                        Next

                                        If bOverlap2 = True Then
                                            Dim jPos As Steema.TeeChart.Styles.SeriesMarks.Position
                                            Dim pPos As Steema.TeeChart.Styles.SeriesMarks.Position
                                            Dim pPosColl As Steema.TeeChart.Styles.SeriesMarks.MarkPositions
                                            Dim w2 As Integer
                                            Dim l As Integer
                                            Dim h As Integer
                                            pPosColl = frmTeeChart3.TChartDeposition.Series(0).Marks.Positions
                                            ' Marks are pinned from slice j onward. Mark j keeps
                                            ' its position. Each later mark is stacked above the
                                            ' previous one at the same left edge, 2 px apart, and
                                            ' widened to at least mark j's width. A mark whose top
                                            ' is at 200, followed by one 20 px high, puts the
                                            ' second mark's top at 178.
                                            pPos = pPosColl.Item(j)
                                            ' r and l start at mark j's top-left corner; r then
                                            ' moves upward with each stacked mark.
                                            r = pPos.LeftTop.Y
                                            l = pPos.LeftTop.X
                                            ' Custom marks use the coordinates set here rather
                                            ' than the chart's automatic placement.
                                            pPos.Custom = True
                                            pPos.LeftTop.X = l
                                            pPos.LeftTop.Y = r
                                            w2 = pPos.Width
                                            ' If mark j would run past the chart's right edge, it
                                            ' is pulled left so it ends one mark height short of
                                            ' the edge. This happens only when the new position
                                            ' still stays right of the arrow's origin. With width
                                            ' 900, mark width 150 and mark height 20, the new left
                                            ' is 730.
                                            If l + w2 > dPieChartWidth Then
                                                If dPieChartWidth - w2 > pPos.ArrowFrom.X Then
                                                    l = dPieChartWidth - w2 - pPos.Height
                                                    pPos.LeftTop.X = l
                                                    pPos.ArrowTo.X = l
                                                End If
                                            End If
                                            For iCnt = j + 1 To iCount - 1
                                                jPos = pPosColl.Item(iCnt)
                                                jPos.Custom = True

                                                jPos.LeftTop.Y = r - jPos.Height - 2
                                                jPos.LeftTop.X = l
                                                ' The arrow ends at the mark's left edge, halfway
                                                ' down: a top of 178 with height 20 puts it at 188.
                                                jPos.ArrowTo.Y = jPos.LeftTop.Y + jPos.Height / 2
                                                jPos.ArrowTo.X = l

                                                If jPos.Width < w2 Then
                                                    ' Narrower marks are widened to w2, so the stack has
                                                    ' a common width.
                                                    jPos.Width = w2
                                                End If
                                                w = frmTeeChart3.TChartDeposition.Bitmap.Width
                                                ' The next mark stacks above this one.
                                                r = jPos.LeftTop.Y
                                            Next
                                        End If
                                    End If
                                    frmTeeChart3.Refresh()
                                    ' fn has no extension yet; the exporter below appends the one
                                    ' for the chosen format, e.g. "<folder>Pie_Lakes_42.png".
                                    fn = dirString & "Pie_" & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName
                                    ' When the pie is inserted into the map, the image is written
                                    ' under a Temp subfolder of the export folder. The subfolder
                                    ' is created if missing.
                                    If blnInsertPieChart = True Then
                                        fn = dirString & "Temp\Pie_" & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName
                                        If Not System.IO.Directory.Exists(dirString & "Temp") Then
                                            System.IO.Directory.CreateDirectory(dirString & "Temp")
                                        End If
                                    End If

                                    Dim piechartname As String
                                    piechartname = ""
                                    ' Each format's export size is set to the configured chart
                                    ' size. An unknown format falls back to JPEG, matching the
                                    ' .jpg extension chosen earlier.
                                    Select Case Trim(UCase(strExportFile))
                                        Case "BITMAP"
                                            frmTeeChart3.TChartDeposition.Export.Image.Bitmap.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.Bitmap.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.Bitmap.Save(fn & ".bmp")
                                        Case "GIF"
                                            frmTeeChart3.TChartDeposition.Export.Image.GIF.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.GIF.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.GIF.Save(fn & ".gif")
                                        Case "JPEG"
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Save(fn & ".jpg")
                                        Case "PDF"
                                            frmTeeChart3.TChartDeposition.Export.Image.PDF.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.PDF.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.PDF.Save(fn & ".pdf")
                                        Case "PNG"
                                            frmTeeChart3.TChartDeposition.Export.Image.PNG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.PNG.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.PNG.Save(fn & ".png")
                                        Case "POSTSCRIPT"
                                            frmTeeChart3.TChartDeposition.Export.Image.EPS.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.EPS.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.EPS.Save(fn & ".eps")
                                        Case "SVG"
                                            frmTeeChart3.TChartDeposition.Export.Image.SVG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.SVG.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.SVG.Save(fn & ".svg")
                                        Case "TIFF"
                                            frmTeeChart3.TChartDeposition.Export.Image.TIFF.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.TIFF.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.TIFF.Save(fn & ".tif")
                                        Case Else
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Save(fn & ".jpg")
                                    End Select

                                    ' The picture for the map is a separate header-less JPEG when
                                    ' headers are off. It is a JPEG copy when the export format is
                                    ' SVG or PDF. Otherwise the exported file itself is used.
                                    If blnInsertPieChart = True Then
                                        ' The insert spec is "PieChart;" followed by the picture
                                        ' path; the bounds are appended in the map stage.
                                        piechartname = "PieChart;" & fn & strImageExtension
                                        If blnShowHeaders = False Then
                                            ' Headers are hidden only after the main export, so
                                            ' the saved file keeps them and only the copy for
                                            ' insertion lacks them.
                                            frmTeeChart3.TChartDeposition.Header.Visible = False
                                            frmTeeChart3.TChartDeposition.SubHeader.Visible = False
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Height = dPieChartHeight
                                            ' The header-less copy is saved beside the exported
                                            ' file with the "_forinsert.jpg" suffix.
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Save(fn & "_forinsert.jpg")
                                            piechartname = "PieChart;" & fn & "_forinsert.jpg"
                                        ElseIf strImageExtension = ".svg" Or strImageExtension = ".pdf" Then
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Width = dPieChartWidth
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Height = dPieChartHeight
                                            frmTeeChart3.TChartDeposition.Export.Image.JPEG.Save(fn & "_forinsert.jpg")
                                            piechartname = "PieChart;" & fn & "_forinsert.jpg"
                                        End If
                                    End If
                                    Dim pPropSet As IPropertySet
                                    Dim pFWorkspace As IFeatureWorkspace
                                    Dim pTable As ITable
                                    Dim iClasses As Integer
                                    Dim sClassMethod As String
                                    ' DepositionMap is opened through an OLE DB workspace on the
                                    ' same connection string. This lets it be joined one-to-one to
                                    ' the grid layer on Cell_ID.
                                    pPropSet = New PropertySet
                                    ' The workspace is opened from the stored connection string,
                                    ' so it reads the same database the SQL above wrote to.
                                    pPropSet.SetProperty("CONNECTSTRING", m_connString)
                                    pFWorkspace = CType(New OLEDBWorkspaceFactory, IWorkspaceFactory).Open(pPropSet, 0)
                                    ' Four classes with Natural Breaks are the defaults; the
                                    ' form's choices replace them only when the whole legend is
                                    ' updated.
                                    iClasses = 4
                                    sClassMethod = "Natural Breaks (Jenks)"
                                    Dim pDataset As IDataset
                                    Dim _ColorFrom As IRgbColor
                                    Dim _ColorMiddle As IRgbColor
                                    Dim _ColorTo As IRgbColor
                                    Try
                                        ' If DepositionMap cannot be opened, the catch below
                                        ' reports it and the batch moves on to the next area.
                                        pTable = pFWorkspace.OpenTable("DepositionMap")
                                        pDataset = CType(pTable, IDataset)
                                        m_mouseCursor.SetCursor(2)
                                        m_app.StatusBar.Message(0) = "Joining the grid layer with total deposition from all sources"
                                        ' The join is one-to-one from the grid's CELL_ID field to
                                        ' Cell_ID in DepositionMap, so each grid cell takes its
                                        ' own row.
                                        ApConfigIXDEZO.JoinLayerAndTable(pGFLayer, CType(pTable, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne, apFieldCellID.Name, "Cell_ID")
                                        'apply class breaks renderer to the grid layer

                                        If ApConfigIXDEZO.frmSelectSources.radUpdateAllLegend.Checked = True Then
                                            ' The three colour buttons give the start, middle and
                                            ' end colours of the ramp.
                                            _ColorFrom = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.R, _
                                            ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor1.BackColor.B)
                                            _ColorTo = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.R, _
                                            ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor3.BackColor.B)
                                            _ColorMiddle = ApConfigWork.apProgMgr.pUtils.GetRGBColor(ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.R, _
                                            ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.G, ApConfigIXDEZO.frmSelectSources.btnColor2.BackColor.B)

                                            sClassMethod = ApConfigIXDEZO.frmSelectSources.cboClassMethod.Text
                                            If IsNumeric(ApConfigIXDEZO.frmSelectSources.cboClasses.Text) Then
                                                ' Int truncates a fractional entry, so "5.7" gives 5
                                                ' classes.
                                                iClasses = Int(ApConfigIXDEZO.frmSelectSources.cboClasses.Text)
                                            End If
                                            ' Total_Value is classified between minValue and
                                            ' maxValue, the results of the stored max and min
                                            ' queries.
                                            ApConfigIXDEZO.SetLayerClassBreaksRenderer(m_doc, pGFLayer, "Total_Value", "Total_Value", maxValue, minValue, sClassMethod, iClasses, esriShapeType.esriShapePolygon, _ColorFrom, _ColorTo, _ColorMiddle)
                                        End If
                                        ApConfig.ReAssignSelectionSet(m_map, pGFLayer, Nothing)
                                        ' The table of contents and view are refreshed so the new
                                        ' join and renderer are drawn before the views switch.
                                        m_doc.UpdateContents()
                                        m_doc.ActiveView.Refresh()
                                        ' The map view and then the page layout are each made
                                        ' active and refreshed, leaving the document in layout
                                        ' view.
                                        m_doc.ActiveView = CType(m_doc.FocusMap, IActiveView)
                                        m_doc.ActiveView.Refresh()
                                        m_doc.ActiveView = m_doc.PageLayout
                                        m_doc.ActiveView.Refresh()

                                        Dim pixFile As String
                                        ' pixFile is the map image path, e.g.
                                        ' "<folder>Map_Lakes_42.jpg"; vDAfileName1 is the same
                                        ' name without the folder and is what the log records.
                                        pixFile = dirString & baseMapName & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName & strImageExtension
                                        vDAfileName1 = baseMapName & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName & strImageExtension

                                        Dim pMapExporter As New MapExporter

                                        Dim strDataLayers As String
                                        ' The spec begins with the alias and the layer's location,
                                        ' dataset and name joined with backslashes.
                                        strDataLayers = pFc.AliasName & ";" & pApLayer.TargetLocation & "\" & pApLayer.TargetDataset & "\" & pApLayer.Name
                                        ' Filter and selection flags are read from the options
                                        ' dialog once more; they match the values saved after it
                                        ' closed.
                                        blnFilterByFeature = frmTeeChart.chkFilter.Checked
                                        blnShowSelected = frmTeeChart.chkShowSelected.Checked

                                        ' The data-layer spec is
                                        ' "alias;location\dataset\name;filter;selection". With
                                        ' filtering on, the filter part is "<OID field>=<this
                                        ' OID>". With filtering off it is empty, hence ";;". The
                                        ' selection part uses this OID, or -9999 when
                                        ' show-selected is off.
                                        If blnFilterByFeature = True Then
                                            strDataLayers = strDataLayers & ";" & pFc.OIDFieldName & "=" & selectionFeature.OID
                                            If blnShowSelected = True Then
                                                strDataLayers = strDataLayers & ";" & pFc.OIDFieldName & "=" & selectionFeature.OID
                                            Else
                                                strDataLayers = strDataLayers & ";" & pFc.OIDFieldName & "=" & -9999
                                            End If
                                        Else
                                            If blnShowSelected = True Then
                                                strDataLayers = strDataLayers & ";;" & pFc.OIDFieldName & "=" & selectionFeature.OID
                                            Else
                                                strDataLayers = strDataLayers & ";;" & pFc.OIDFieldName & "=" & -9999
                                            End If
                                        End If

                                        Dim strExtent As String
                                        ' The zoom extent is the related extent feature's envelope
                                        ' when that option is on and one was found; otherwise it
                                        ' is the study feature's envelope. Expand with asRatio
                                        ' True scales about the centre, so 100 units wide becomes
                                        ' 120 at the default 1.2.
                                        If blnZoomToFeature = True Then
                                            If blnZoomToRelatedFeature = True AndAlso lExtentCount > 0 Then
                                                ' The extent feature found by the centroid lookup
                                                ' supplies the envelope.
                                                pEnvelope = pExtentFeature.Extent
                                                pEnvelope.Expand(dExpansionFactor, dExpansionFactor, True)
                                                ' The envelope is written as "xmin;ymin;xmax;ymax".
                                                strExtent = pEnvelope.XMin & ";" & pEnvelope.YMin & ";" & pEnvelope.XMax & ";" & pEnvelope.YMax
                                            End If
                                            If lExtentCount = 0 Or blnZoomToRelatedFeature = False Then
                                                pEnvelope = selectionFeature.Extent
                                                pEnvelope.Expand(dExpansionFactor, dExpansionFactor, True)
                                                strExtent = pEnvelope.XMin & ";" & pEnvelope.YMin & ";" & pEnvelope.XMax & ";" & pEnvelope.YMax
                                            End If
                                        End If
                                        Dim pSpatialRef As ISpatialReference
                                        pSpatialRef = selectionFeature.Extent.SpatialReference

                                        Dim strStudy As String
                                        ' strStudy holds three "name;text" parts separated by "|":
                                        ' the map description naming the ID field and value, the
                                        ' header and the subheader.
                                        strStudy = "Deposition Map;Deposition Map for " & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & " with " & strID & " = " & pStudyAreaName
                                        strStudy = strStudy & "|Header;" & strChartTitle
                                        strStudy = strStudy & "|Subheader;" & ChartSubtitle
                                        ' The range line follows the subheader after a line break.
                                        If rangeStr <> "" Then strStudy = strStudy & vbCrLf & rangeStr

                                        If blnInsertPieChart = True Then
                                            If piechartname = "" Then
                                                piechartname = "PieChart;" & dirString & "Pie_" & ApConfigWork.apProgMgr.pUtils.GetDatasetBaseName(pFc.AliasName, ".", "") & "_" & pStudyAreaName & strImageExtension
                                            End If
                                            piechartname = piechartname & ";" & strXMin & ";" & strYMin & ";" & strXMax & ";" & strYMax
                                        End If
                                    Catch e As Exception
                                        ' An error in the map stage is shown in a message box, and
                                        ' the loop goes on with the next feature.
                                        MsgBox("Plot Deposition Wk " & e.ToString, , Nothing)
                                    End Try
                                    ' The chart form is disposed whether or not the map stage
                                    ' failed.
                                    frmTeeChart3.Dispose()
                                End If
                                ' pExtentFeature is declared outside the loop, so it is released
                                ' and cleared after each feature.
                                If Not pExtentFeature Is Nothing Then
                                    Marshal.ReleaseComObject(pExtentFeature)
                                    pExtentFeature = Nothing
                                End If
                            End If

                            If Not pResultTable Is Nothing Then
                                Dim iRowCnt As Integer
                                Dim pRow As IRow
                                Dim pRowCursor As ICursor
                                Dim dValue As Double
                                Dim arrayValues As New ArrayList
                                Dim arrayNames As New ArrayList
                                Dim pResultQueryFilter As IQueryFilter = New QueryFilter
                                ' BatchGraphValues holds rows for every processed area, so this
                                ' filter reads back only this area's rows. Names are kept in a
                                ' list beside the amounts and sorted together with them.
                                pResultQueryFilter.WhereClause = apFieldAreaID.Name & "=" & CStr(selectionFeature.OID)
                                ' iRowCnt decides how many ranked columns are written, so it uses
                                ' the same filter as the cursor that reads the rows.
                                iRowCnt = pGLayer2.RowCount(pResultQueryFilter)
                                pRowCursor = pGLayer2.Search(pResultQueryFilter, False)
                                pRow = pRowCursor.NextRow
                                While Not pRow Is Nothing
                                    ' A null CELL_VALUE makes CDbl throw, which ends the run
                                    ' through the outer catch.
                                    dValue = CDbl(pRow.Value(apFieldCellValue.index))
                                    arrayValues.Add(dValue)
                                    arrayNames.Add(pRow.Value(apFieldSourceName.index))
                                    pRow = pRowCursor.NextRow
                                End While
                                Dim sortKeys() As Object = arrayValues.ToArray()
                                Dim sortNames() As Object = arrayNames.ToArray()
                                ' Sort followed by Reverse puts the amounts in descending order,
                                ' so index 0 is the largest contributor.
                                System.Array.Sort(sortKeys, sortNames)
                                System.Array.Reverse(sortNames)
                                System.Array.Reverse(sortKeys)
                                If Not pRowCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pRowCursor)
                                    pRowCursor = Nothing
                                End If
                                value = ""
                                ' One result row per processed area; the report ID ties it to the
                                ' map and pie file names.
                                Dim pResultRow As IRow = pResultTable.CreateRow
                                pResultRow.Value(aptReportID.index) = mxdname
                                pResultRow.Value(aptStudyAreaID.index) = pStudyAreaName
                                ' STUDYAREASQKM is the domain area: the AreaFraction result times
                                ' the cell area.
                                pResultRow.Value(aptStudyAreaSqKM.index) = dDomainArea
                                If Not pExtentFc Is Nothing AndAlso pFlateralName <> "" Then
                                    ' Extent columns are filled only when a non-blank extent ID
                                    ' was found for this area.
                                    pResultRow.Value(aptExtentAreaID.index) = pFlateralName
                                    pResultRow.Value(aptExtentAreaSqKM.index) = pFlateralArea
                                End If
                                ' The total is stored rounded to one decimal, the same rounding
                                ' the chart subtitle uses.
                                pResultRow.Value(aptTotalDeposition.index) = FormatNumber(sum_deposition, 1)
                                If ApConfigIXDEZO.frmSelectSources.chkRange.Enabled And ApConfigIXDEZO.frmSelectSources.chkRange.Checked Then
                                    ' The background range names come from the boundary lookup
                                    ' list, using the IDs that GetBoundaryRange returned.
                                    pResultRow.Value(aptBackgroundMinName.index) = m_bndDescList.Item(bndminid)
                                    pResultRow.Value(aptBackgroundMinValue.index) = bvaluemin
                                    pResultRow.Value(aptBackgroundMaxName.index) = m_bndDescList.Item(bndmaxid)
                                    pResultRow.Value(aptBackgroundMaxValue.index) = bvaluemax
                                End If
                                ' Up to seven ranked amounts are written. With rows 9.1, 4.0 and
                                ' 2.2, only FIRST through THIRD are filled and the other columns
                                ' stay empty.
                                If iRowCnt > 0 Then
                                    pResultRow.Value(aptFirstSourceName.index) = sortNames(0)
                                    pResultRow.Value(aptFirstSourceDep.index) = sortKeys(0)
                                End If
                                If iRowCnt > 1 Then
                                    pResultRow.Value(aptSecondSourceName.index) = sortNames(1)
                                    pResultRow.Value(aptSecondSourceDep.index) = sortKeys(1)
                                End If
                                If iRowCnt > 2 Then
                                    pResultRow.Value(aptThirdSourceName.index) = sortNames(2)
                                    pResultRow.Value(aptThirdSourceDep.index) = sortKeys(2)
                                End If
                                If iRowCnt > 3 Then
                                    pResultRow.Value(aptFourthSourceName.index) = sortNames(3)
                                    pResultRow.Value(aptFourthSourceDep.index) = sortKeys(3)
                                End If
                                If iRowCnt > 4 Then
                                    pResultRow.Value(aptFifthSourceName.index) = sortNames(4)
                                    pResultRow.Value(aptFifthSourceDep.index) = sortKeys(4)
                                End If
                                If iRowCnt > 5 Then
                                    pResultRow.Value(aptSixthSourceName.index) = sortNames(5)
                                    pResultRow.Value(aptSixthSourceDep.index) = sortKeys(5)
                                End If
                                If iRowCnt > 6 Then
                                    pResultRow.Value(aptSeventhSourceName.index) = sortNames(6)
                                    pResultRow.Value(aptSeventhSourceDep.index) = sortKeys(6)
                                End If
                                ' Store writes the finished row to the result table.
                                pResultRow.Store()
                            End If

                            ' In result-table-only mode the map stage does not run, so the
                            ' exported-file part of this line is empty.
                            ApConfig.Write2Log("Area feature OID =  " & CStr(selectionFeature.OID) & ", Exported File = " & vDAfileName1, False, -1, True, "", Nothing)

                            ' The next feature comes from the main cursor; the loop ends when it
                            ' returns Nothing.
                            selectionFeature = selectionCursor.NextFeature
                        Loop

                        If Not pResultTable Is Nothing Then
                            '-----------------------------------------------------------------------------------
                            'Start the parts that write deposition to EXCEL:
                            'If the excel file is locked, the file will not be saved - delete before starting
                            '----------------------------------------------------------------------------------
                            Dim pRowIndex As Integer
                            Dim pColIndex As Integer
                            Dim pOLApp As Object
                            Dim pOLBk As Object
                            Dim pOLKst As Object ' Excel.Worksheet
                            Dim pSysTableRow As IRow
                            Dim pExportCursor As ICursor
                            Dim xlsExtension As String
                            Dim subKey As RegistryKey
                            Dim subKeyValue As String
                            Dim strSubKey As String
                            Dim pExcelTitle As String


                            ' The spreadsheet extension is .xlsx only for the CurVer values
                            ' Excel.Application.12 and Excel.Application.14. Any other value, or a
                            ' missing key, keeps .xls.
                            xlsExtension = ".xls"
                            strSubKey = "Excel.Application\CurVer"
                            ' The current Excel version is read from the classes root without
                            ' write access.
                            subKey = Registry.ClassesRoot.OpenSubKey(strSubKey, False)
                            If Not subKey Is Nothing Then
                                ' GetValue("") reads the key's default value, such as
                                ' "Excel.Application.14".
                                subKeyValue = CStr(subKey.GetValue(""))
                                If (subKeyValue = "Excel.Application.12") Then
                                    xlsExtension = ".xlsx"
                                End If
                                If (subKeyValue = "Excel.Application.14") Then
                                    xlsExtension = ".xlsx"
                                End If
                            End If

                            ' The workbook takes the result table's name, including its timestamp
                            ' suffix, so each run writes a new file.
                            pExcelTitle = dirString & resAPTbl.Name & xlsExtension

                            Try
                                ' If Excel cannot be started, the spreadsheet is skipped without a
                                ' message. The result table is still added to the map below.
                                pOLApp = CreateObject("Excel.Application")
                            Catch e As Exception
                            End Try

                            If Not pOLApp Is Nothing Then
                                ' A new workbook's Sheet1 receives the table.
                                pOLBk = pOLApp.Workbooks.Add
                                pOLKst = pOLBk.Sheets("Sheet1")

                                ' The export reads every row of the result table, one per
                                ' processed area; numCount appears only in the progress message.
                                pExportCursor = pResultTable.Search(Nothing, False)
                                Dim numCount As Integer
                                numCount = pResultTable.RowCount(Nothing)

                                Dim fieldD As ApField
                                Dim pApFields As ApFields

                                Dim pFCdictionary As New Hashtable
                                resAPTbl.Fields.UpdateFieldsIndex(pResultTable)
                                pApFields = resAPTbl.Fields
                                ' Each field's column is found by name, then by alias, then by
                                ' alias lookup on the alias and on the name. An index of -1 means
                                ' no column, and that field is left out of the header row.
                                For Each fieldD In pApFields.Values
                                    fieldD.index = pExportCursor.Fields.FindField(fieldD.Name)
                                    If fieldD.index < 0 Then
                                        fieldD.index = pExportCursor.Fields.FindField(fieldD.AliasName)
                                    End If
                                    If fieldD.index < 0 Then
                                        fieldD.index = pExportCursor.Fields.FindFieldByAliasName(fieldD.AliasName)
                                    End If
                                    If fieldD.index < 0 Then
                                        fieldD.index = pExportCursor.Fields.FindFieldByAliasName(fieldD.Name)
                                    End If
                                    ' Indexes are stored by tag so the header and data loops find
                                    ' each field's column the same way.
                                    pFCdictionary.Add(fieldD.TagName, fieldD.index)
                                Next
                                Dim bytTranspose As Boolean = False
                                Dim lngIDIndex As Integer
                                Dim pColCnt As Integer
                                ' Alias names go to row 1, each in the column equal to the field's
                                ' index in the cursor. Data then starts at row 2, one result row
                                ' per sheet row, because bytTranspose is fixed to False.
                                If 1 Then
                                    pColCnt = 1
                                    For Each fieldD In pApFields.Values
                                        lngIDIndex = pFCdictionary.Item(fieldD.TagName)
                                        If lngIDIndex >= 0 And pColCnt >= 0 Then
                                            If bytTranspose Then
                                                pOLKst.Cells(lngIDIndex, pColCnt) = fieldD.AliasName
                                            Else
                                                pOLKst.Cells(pColCnt, lngIDIndex) = fieldD.AliasName
                                            End If
                                        End If
                                    Next
                                    ' pColCnt becomes 2, the sheet row of the first data record.
                                    pColCnt = pColCnt + 1
                                End If

                                pSysTableRow = pExportCursor.NextRow

                                Do Until (pSysTableRow Is Nothing)
                                    For Each fieldD In pApFields.Values
                                        If fieldD.index >= 0 Then
                                            ' Null values concatenate to empty text and leave
                                            ' their cell blank.
                                            value = "" & pSysTableRow.Value(fieldD.index)
                                        Else
                                            value = fieldD.Value
                                            If value Is Nothing Then
                                                value = ""
                                            End If
                                        End If

                                        ' Empty values leave the cell blank. Numeric text is
                                        ' rounded to one decimal, so 12.345 is written as 12.3.
                                        If value <> "" Then
                                            lngIDIndex = pFCdictionary.Item(fieldD.TagName)

                                            If lngIDIndex >= 0 Then
                                                If bytTranspose Then
                                                    pRowIndex = lngIDIndex
                                                    pColIndex = pColCnt
                                                Else
                                                    ' Records map to sheet rows and fields to columns,
                                                    ' since bytTranspose is False.
                                                    pRowIndex = pColCnt
                                                    pColIndex = lngIDIndex
                                                End If
                                            End If

                                            If pRowIndex >= 0 And pColIndex >= 0 Then
                                                If IsNumeric(value) Then
                                                    ' Math.Round rounds halves to even by default, so
                                                    ' 12.25 becomes 12.2. Numeric-looking names, such as
                                                    ' an area ID "42", are written as numbers too.
                                                    pOLKst.cells(pRowIndex, pColIndex) = Math.Round(CDbl(value), 1)
                                                Else
                                                    pOLKst.Cells(pRowIndex, pColIndex) = value
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Next sheet row.
                                    pColCnt = pColCnt + 1
                                    pSysTableRow = pExportCursor.NextRow
                                    ApConfigWork.apProgMgr.SetMsg("Exporting " & iCnt & " of " & CStr(numCount) & " records -> " & pOLBk.Name)

                                Loop


                                ' A failed save throws to the outer catch, so in that case the
                                ' result table is not added to the map.
                                pOLBk.SaveAs(pExcelTitle)
                                ' close(True) closes the workbook after it has been saved.
                                pOLBk.close(True)

                                If Not pOLKst Is Nothing Then
                                    Marshal.ReleaseComObject(pOLKst)
                                    pOLKst = Nothing
                                End If
                                If Not pOLBk Is Nothing Then
                                    Marshal.ReleaseComObject(pOLBk)
                                    pOLBk = Nothing
                                End If
                                If Not pExportCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pExportCursor)
                                    pExportCursor = Nothing
                                End If
                                If Not pOLApp Is Nothing Then
                                    ' Excel is quit only after the sheet, workbook and cursor
                                    ' references are released.
                                    pOLApp.Quit()
                                    Marshal.ReleaseComObject(pOLApp)
                                    pOLApp = Nothing
                                End If
                            End If

                            ' The result table is added to the map's table collection after the
                            ' export.
                            CType(ApConfigWork.apProgMgr.pMap, ITableCollection).AddTable(pResultTable)
                        End If
                        ApConfig.Write2Log("Batch Deposition function successfully completed. " & CStr(numID) & " features have been processed.", False, -1, True, "", Nothing)
                        ' The study-area layer is left with no definition query.
                        CType(pFLayer, IFeatureLayerDefinition).DefinitionExpression = ""
                        Dim pFSelect As IFeatureSelection
                        pFSelect = pFLayer
                        ' The selection is re-applied from the OIDs captured before the loop.
                        ' AddList reads numID entries starting at FIDList(0).
                        pFSelect.SelectionSet.AddList(numID, FIDList(0))
                        ' SelectionChanged notifies listeners that the selection set was rebuilt.
                        pFSelect.SelectionChanged()
                        m_activeView.Refresh()
                        Dim strBatch As String
                        strBatch = "Batch deposition successfully completed." & vbCrLf & vbCrLf & "Outputs have been exported to " & dirString & "."
                        If strSkippedIDs <> "" Then
                            strBatch = strBatch & vbCrLf & vbCrLf & "The following feature(s) could not be processed. " & "OID=: " & vbCrLf & strSkippedIDs
                        End If
                        ' This box is shown directly, so it appears even when PlotDepositionWp was
                        ' called with a nonzero silent.
                        MsgBox(strBatch, MsgBoxStyle.OkOnly, m_caption)
                    End If
                End If
            End If

        Catch ex As Exception
            ' The full exception text goes back to the caller for display; only the short message
            ' goes to the log.
            msgReturn = ex.ToString
            ApConfig.Write2Log("Batch Deposition Error " & ex.Message, False, -1, True, "", Nothing)
        Finally
            'add code to clean up and dispose all objects created by this function
            If Not pStudyAreaCursor Is Nothing Then
                Marshal.ReleaseComObject(pStudyAreaCursor)
                pStudyAreaCursor = Nothing
            End If
            If Not selectionCursor Is Nothing Then
                Marshal.ReleaseComObject(selectionCursor)
                selectionCursor = Nothing
            End If
            If Not pExtentSelectCursorCursor Is Nothing Then
                Marshal.ReleaseComObject(pExtentSelectCursorCursor)
                pExtentSelectCursorCursor = Nothing
            End If
            If Not pSysCursor Is Nothing Then
                Marshal.ReleaseComObject(pSysCursor)
                pSysCursor = Nothing
            End If
            ' StopEditing(False) ends an edit session begun during the run without saving its edits.
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ' StopOperation closes any open edit operation before the session ends.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            If Not adoQuery Is Nothing Then
                adoQuery = Nothing
            End If

            ' The connection is also closed here, since PlotDepositionWk is public and can run
            ' without OnClick.
            If Not m_connection Is Nothing Then
                If m_connection.State = ConnectionState.Open Then
                    m_connection.Close()
                    m_connection = Nothing
                End If
            End If
            ' Clearing the shared form makes the next run rebuild its lists from the database.
            If Not ApConfigIXDEZO.frmSelectSources Is Nothing Then
                ApConfigIXDEZO.frmSelectSources = Nothing
            End If
            If Not frmTeeChart Is Nothing Then
                frmTeeChart = Nothing
            End If
            ' The extent cursor is released here in case an exception left it open.
            If Not pExtentCursor Is Nothing Then
                Marshal.ReleaseComObject(pExtentCursor)
                pExtentCursor = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Runs the background-sum query once per model boundary and returns the smallest and largest
    ''' sums, with the boundary IDs that produced them. The ByRef outputs are assigned only when at
    ''' least one sum is numeric; otherwise the caller's variables keep their current values. All
    ''' errors are swallowed.
    ''' </summary>
    Public Function GetBoundaryRange(ByVal connection As OleDbConnection, ByVal queryModelBoundary As String, ByVal queryBoundarySum As String, ByVal boundaryID As Long, ByRef minValue As Double, ByRef maxValue As Double, ByRef minbndid As Long, ByRef maxbndid As Long)
        Try
            Dim adoCmd As New OleDbCommand
            Dim OLEDBTeeChart As OleDbDataReader
            Dim modelBndID As Long
            Dim arrayValues As New ArrayList
            Dim pBoundaryID As New ArrayList
            Dim iCnt As Long
            Dim dValue As Double
            Dim vValue As Object
            Dim sqlString As String
            Dim hashBoundary As New Hashtable

            adoCmd = New OleDbCommand(queryModelBoundary, m_connection)
            adoCmd.CommandTimeout = 0
            Try
                ' All boundary IDs are read and the reader is closed before the per-boundary
                ' queries, so the connection is free for each later command.
                OLEDBTeeChart = adoCmd.ExecuteReader()
                While OLEDBTeeChart.Read()
                    ' Each ID is converted to Long on assignment; a null or non-numeric ID throws,
                    ' and the outer handlers end the search with the outputs unchanged.
                    modelBndID = OLEDBTeeChart.GetValue(0)
                    pBoundaryID.Add(modelBndID)
                End While
                OLEDBTeeChart.Close()

                For iCnt = 0 To pBoundaryID.Count - 1
                    modelBndID = CLng(pBoundaryID.Item(iCnt))
                    ' The per-boundary query is made by text substitution of "Source_ID =
                    ' <boundaryID>". The background template must therefore contain "Source_ID =
                    ' BoundaryID" with single spaces. With no boundary chosen, the text searched
                    ' for is "Source_ID = -999".
                    sqlString = queryBoundarySum.Replace("Source_ID = " & boundaryID, "Source_ID = " & modelBndID)

                    Try
                        adoCmd = New OleDbCommand(sqlString, m_connection)
                        adoCmd.CommandTimeout = 0
                        vValue = adoCmd.ExecuteScalar
                        ' A null or non-numeric sum is skipped, so that boundary takes no part in
                        ' the range.
                        If IsNumeric(vValue) Then
                            dValue = CDbl(vValue)
                            arrayValues.Add(dValue)
                            ' When two boundaries give the same sum, the first one keeps the ID,
                            ' and min or max report that boundary.
                            If Not hashBoundary.Contains(dValue) Then
                                hashBoundary.Add(dValue, modelBndID)
                            End If
                        End If

                    Catch e As Exception

                    End Try
                Next
                If arrayValues.Count > 0 Then
                    ' Sorting once and then reversing gives both ends. Sums 3.2, 1.5 and 7.0 sort
                    ' to 1.5, 3.2, 7.0, giving min 1.5 and max 7.0.
                    arrayValues.Sort()
                    minValue = arrayValues.Item(0)
                    ' Sums 3.2 from boundary 11, 1.5 from boundary 4 and 7.0 from boundary 9 give
                    ' a minimum of 1.5 with ID 4 and a maximum of 7.0 with ID 9.
                    minbndid = hashBoundary.Item(minValue)
                    ' Reversing the ascending list puts the largest sum at index 0.
                    arrayValues.Reverse()
                    maxValue = arrayValues.Item(0)
                    maxbndid = hashBoundary.Item(maxValue)
                End If

            Catch e As Exception
            End Try
        Catch ex As Exception
        End Try
    End Function
End Class
