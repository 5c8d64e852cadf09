' Adds an ArcMap command that writes one .docx report per report feature and logs each file in a
' REPORTREF table stored beside the report layer's data. OnClick first checks that the framework
' is loaded and the document is saved. It then lets the user pick a report type from the
' GenerateReport configuration and loads that type's Bookmarks field set into m_paramApFields.
' GenerateReportWp turns those fields into a merged list of input layers, has the framework
' resolve them against the map, and passes them to GenerateReportWk. GenerateReportWk picks an
' output folder, prepares the reference table, calls CreateReport and SaveToReportRefTable for
' each chosen feature, and returns a summary string. m_activereportnode and m_paramApFields carry
' the chosen report type between these steps, so OnClick must run before the other two.
Imports ESRI.PRIREFEN.ApFramework.ApLayers
Imports ESRI.PRIREFEN.ApFramework.ApFields
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApUniqueIDMgr.UniqueIDMgr
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApCollections
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Math

<Guid(AHGenerateReport.ClassId), _
ClassInterface(ClassInterfaceType.None)> _
Partial Public Class AHGenerateReport
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    'These  GUIDs provide the COM identity for this class
    'and its COM interfaces. If you change them, existing
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "3dcf57b0-479e-42ea-ac8e-36e43be3fa57"
    Public Const InterfaceId As String = "4cf07f3f-ca9f-46fb-8300-4014562f0e40"
    Public Const EventsId As String = "511909c4-6cbe-4b3a-9b88-40a11d7a44f5"
#End Region

    'input parameters
    Private m_paramApFields As ApFields

    Private m_XMLDoc As Xml.XmlDocument
    ''' <summary>
    ''' Tag name of the report type chosen in the dialog. OnClick sets it, and GenerateReportWk
    ''' reads it again to rebuild the Bookmarks XPath, so it must be set before GenerateReportWk
    ''' runs.
    ''' </summary>
    Private m_activereportnode As String

    Private ccImageFormat As String = ".bmp"
    Private ccResolution As Integer = 96

    'App framework objects
    Private m_app As IApplication
    ''' <summary>
    ''' The document and map are read again on every OnClick, so these hold whatever was current at
    ''' the last click.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor

    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Built once in OnCreate and passed to the framework in GenerateReportWp's parameter
    ''' collection as the help topic.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Function used to register ActiveX class with ActiveX Control Category
    ''' </summary>
    ''' <param name="regKey">string</param>
    ''' <remarks></remarks>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)

        'Register the custom command category with the ArcGIS Commands component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Function used to unregister ActiveX class from ActiveX Control Category
    ''' </summary>
    ''' <param name="regKey">string</param>
    ''' <remarks></remarks>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the custom command category with the ArcGIS Commands component category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

    Public Sub New()
        MyBase.New()

        ' A failure here is shown in a message box rather than thrown, so the constructor still
        ' completes.
        Try
            m_caption = "Generate Report" '   'localizable text
            m_category = "ImpactAnalysis"
            m_message = "Generate Report" 'localizable text 
            m_toolTip = "Generate Report" 'localizable text

            m_name = "GenerateReport"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    ''' <summary>
    ''' Runs when ArcMap creates the command. When the hook is not an ArcMap application nothing is
    ''' stored and m_app stays Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document

                'set help file: 
                init(m_app, "ArcHydroTools.xml")
                MyBase.m_helpFile = helpFileName

                'set the help topic:
                m_helpTopic = "Generate Report"

                ' An empty topic falls back to the caption, so ConstructHelpTopic is given a
                ' non-empty name.
                m_helpTopic = CStr(IIf(m_helpTopic = "", m_caption, m_helpTopic))
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)

                MyBase.m_helpID = 255  'set to 0 for classes; give positive integer value for docking windows

            End If
        Catch ex As Exception
            ' Creation errors go through the framework's ShowMsg instead of escaping to the host.
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            ' apProgMgr is the shared framework manager that every configuration read below
            ' depends on, so the click stops here without it.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' Stops unless IsDocumentSaved reports the map document as saved. GenerateReportWk can
            ' later derive the report folder from the document's path.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False) = False Then
                Exit Sub
            End If

            ' Read again here because the user may have switched documents or focus maps since
            ' OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap

            ' IMap and IActiveView are interfaces on the same map object, so this is a COM
            ' interface cast rather than a separate view.
            m_activeView = m_map

            m_mouseCursor = New MouseCursor

            ' Reads the ApReports node of the GenerateReport function from the configuration named
            ' for ArcHydroTools.xml. This node is handed to the dialog, whose combo box supplies
            ' the chosen report type.
            Dim nodeAH As Xml.XmlNode = _
             ApConfigWork.apProgMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), _
                "GenerateReport", "ApReports", "", "")
            If nodeAH Is Nothing Then
                MsgBox("GenerateReport node not defined under ApFunctions!")
                Exit Sub
            End If

            ' The ActiveNode attribute gives the report type the dialog starts with. Nothing is
            ' passed as the fallback value when the attribute is absent.
            Me.m_activereportnode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(nodeAH, "ActiveNode", Nothing)


            ' ShowDialog blocks until the form closes. The form object stays usable afterwards, so
            ' bCancel and the combo box are read before Dispose.
            Dim frm As frmSelectReport = New frmSelectReport(nodeAH, m_activereportnode)
            frm.ShowDialog()

            If frm Is Nothing Then
                Exit Sub
            End If

            If (frm.bCancel = True) Then
                frm.Dispose()
                frm = Nothing
                Exit Sub
            End If

            ' The selected item becomes the tag name in the XPath below. For example, choosing
            ' Culvert yields
            ' ApReports/ApReport[@TagName='Culvert']/ApFields[@TagName='Bookmarks'].
            m_activereportnode = frm.cboReportType.SelectedItem
            frm.Dispose()
            nodeAH = ApConfigWork.apProgMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), _
                "GenerateReport", "ApReports/ApReport[@TagName='" & m_activereportnode & "']/ApFields[@TagName='" & "Bookmarks" & "']", "", "")

            ' GetApFields turns the Bookmarks node into the field set that GenerateReportWp walks
            ' to find input layers.
            If Not nodeAH Is Nothing Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(nodeAH)
            Else
                MsgBox("GenerateReport node not defined under ApFunctions!")
                Exit Sub
            End If

            ' Silent is 0 here, so the summary is shown unless the user declined the prompt.
            GenerateReportWp(0, m_activereportnode)

        Catch ex As Exception
            ' An exception whose message is exactly 20000 (compared as text, ignoring case) is
            ' swallowed without a message box. Any other exception is shown with the command
            ' caption as the title.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then    'operation interrupted
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Enables/Disables the Tool 
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is always enabled, and the checks for the framework and a saved document
            ' happen in OnClick instead.
            Return True

        End Get
    End Property



    ''' <summary>
    ''' Builds the input layer list from m_paramApFields, asks the framework to match those layers
    ''' to the map, then runs GenerateReportWk and shows its summary. Any silent value other than 0
    ''' suppresses the summary box. Errors, including those thrown inside this method, end in a
    ''' message box with the full exception text and do not reach OnClick's handler.
    ''' </summary>
    Private Sub GenerateReportWp(ByVal silent As Integer, ByVal sReportTypeName As String)
        Dim errString As String
        Try

            Dim pApLayers As ApLayers = New ApLayers

            Dim pApLayer As ApLayer
            Dim pApField As ApField
            Dim pApLayers1, pApLayersFromField, pApLayersFromField1 As ApLayers, _
            pApLayer1, pApLayerFromField, pApLayerFromField1 As ApLayer
            Dim pApFieldFromField, pApFieldFromField1, pApField1 As ApField
            ' Each Bookmarks field may list layers. Those layers, plus layers reached through
            ' their FROMFIELD field up to two levels deep, are merged into pApLayers without
            ' duplicates.
            For Each pApField In m_paramApFields.Values
                pApField.AllowNull = 1

                pApLayers1 = pApField.ApLayers
                ' A field with no layer list, or an empty one, adds nothing.
                If (pApLayers1 Is Nothing) OrElse (pApLayers1.Count <= 0) Then
                Else 'add themes to the target field
                    For Each pApLayer1 In pApLayers1.Values
                        ' Layers tagged MAPELEMENTSLAYER (compared trimmed and in upper case) are
                        ' not added. Their FROMFIELD chain below is still followed, because that
                        ' check sits outside this If.
                        If (Trim(UCase(pApLayer1.TagName)) <> "MAPELEMENTSLAYER") Then
                            ' Top-level layers are matched by TagName. When a layer is already
                            ' listed, only fields whose Name is not yet present are appended, so
                            ' fields from the first occurrence take precedence.
                            pApLayer = pApLayers.GetApLayerByTagName(pApLayer1.TagName)
                            If pApLayer Is Nothing Then
                                ' ForInput is set only on layers newly added to the list.
                                pApLayer1.ForInput = True
                                pApLayers.Add(pApLayer1, pApLayer1.TagName)
                                'if layer already included in the list, check if there are other fields need be added for the layer
                            Else
                                'ignore if field already exists
                                For Each pApField1 In pApLayer1.Fields.Values
                                    If pApLayer.Fields.GetApFieldByName(pApField1.Name) Is Nothing Then
                                        pApLayer.Fields.Add(pApField1, pApField1.TagName)
                                    End If
                                Next
                            End If
                        End If

                        'add theme from field to the list
                        pApFieldFromField = pApLayer1.Fields.GetApFieldByTagName("FROMFIELD")
                        ' FROMFIELD leads to further layers, and both the field and its layer list
                        ' must be present before they are followed.
                        If (Not pApFieldFromField Is Nothing) AndAlso (Not pApFieldFromField.ApLayers Is Nothing) Then
                            pApLayersFromField = pApFieldFromField.ApLayers
                            For Each pApLayerFromField In pApLayersFromField.Values
                                If (Trim(UCase(pApLayerFromField.TagName)) <> "MAPELEMENTSLAYER") Then
                                    ' Layers reached through FROMFIELD are matched by Name rather
                                    ' than TagName, but they are still stored under their TagName
                                    ' key.
                                    pApLayer = pApLayers.GetApLayerByName(pApLayerFromField.Name)
                                    If pApLayer Is Nothing Then
                                        pApLayerFromField.ForInput = True
                                        pApLayers.Add(pApLayerFromField, pApLayerFromField.TagName)
                                    Else
                                        'ignore if field already exists
                                        For Each pApField1 In pApLayerFromField.Fields.Values
                                            If pApLayer.Fields.GetApFieldByName(pApField1.Name) Is Nothing Then
                                                pApLayer.Fields.Add(pApField1, pApField1.TagName)
                                            End If
                                        Next
                                    End If
                                End If


                                ' At the second level, the FROMFIELD of a FROMFIELD layer is
                                ' followed once more and nothing deeper is visited. For example,
                                ' Bookmark field to layer A, A's FROMFIELD to layer B, and B's
                                ' FROMFIELD to layer C puts A, B and C in the list.
                                pApFieldFromField1 = pApLayerFromField.Fields.GetApFieldByTagName("FROMFIELD")
                                If (Not pApFieldFromField1 Is Nothing) AndAlso (Not pApFieldFromField1.ApLayers Is Nothing) Then
                                    pApLayersFromField1 = pApFieldFromField1.ApLayers
                                    For Each pApLayerFromField1 In pApLayersFromField1.Values
                                        If (Trim(UCase(pApLayerFromField1.TagName)) <> "MAPELEMENTSLAYER") Then
                                            pApLayer = pApLayers.GetApLayerByName(pApLayerFromField1.Name)
                                            If pApLayer Is Nothing Then
                                                pApLayerFromField1.ForInput = True
                                                pApLayers.Add(pApLayerFromField1, pApLayerFromField1.TagName)
                                            Else
                                                'ignore if field already exists
                                                For Each pApField1 In pApLayerFromField1.Fields.Values
                                                    If pApLayer.Fields.GetApFieldByName(pApField1.Name) Is Nothing Then
                                                        pApLayer.Fields.Add(pApField1, pApField1.TagName)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If

                            Next
                        End If

                    Next
                End If
            Next

            ' This runs after merging, so fields added from any branch get the same MustExist
            ' value before the framework resolves the layers.
            For Each pApLayer In pApLayers.Values
                For Each pApField In pApLayer.Fields.Values
                    pApField.MustExist = 2
                Next
            Next
            Dim pCollection As dCollection
            'add the required themes
            pCollection = New dCollection
            ' The collection is keyed by framework resource strings. It carries the caption, help
            ' file path, help topic, map name and configuration node name that the layer lookup
            ' uses, and NumberOfLayers is passed as 1.
            pCollection.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_Caption))
            pCollection.Add(AppPath() & helpFileName, _
            ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_HelpFile))
            pCollection.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_HelpTopic))
            pCollection.Add(1, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_NumberOfLayers))
            pCollection.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_Map))
            pCollection.Add(ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApKeyConstants.cApKey_NodeXmlSettings))

            ' GetApLayersByCollection returns a collection whose item 0 holds the resolved
            ' ApLayers and whose item 1 holds an ApError when resolution failed, as read below.
            pCollection = apProgMgr.GetApLayersByCollection(pApLayers, pCollection)

            If pCollection Is Nothing Then
                errString = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(errString)
            End If

            pApLayers = pCollection.GetValue(0)
            ' When no layers come back, an ApError whose message is 20000 ends the run quietly,
            ' and any other ApError is thrown with its text prepended. No layers and no error also
            ' ends quietly.
            If pApLayers Is Nothing Then
                Dim pApErr As ApError = pCollection.GetValue(1)
                If Not pApErr Is Nothing Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    If pApErr.Message <> CStr(20000) Then 'operation interrupted
                        errString = pApErr.ToString & " " & errString
                        Throw New ApplicationException(errString)
                    End If
                End If
                Exit Sub
            End If

            ' An empty but non-null list is treated as a failure rather than an interruption.
            If pApLayers.Count = 0 Then
                errString = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(errString)
            End If

            Dim successString As String = GenerateReportWk(pApLayers, Caption, m_paramApFields, sReportTypeName)
            If (successString <> "") Then
                ' The summary is suppressed in silent mode and when GenerateReportWk reports that
                ' the user declined its prompt. That check ignores case and surrounding spaces.
                If (silent = 0 AndAlso Trim(UCase(successString)) <> "OPERATION CANCELLED.") Then
                    pApProgMgr.pUtils.ShowMsgBox(successString, sReportTypeName & " Report", Nothing, 1)

                End If
            End If

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Information, "GenerateReportWp")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Writes one report per chosen feature of the layer tagged REPORTLAYER and returns a text
    ''' summary. The summary holds the count and the folder, then one line per file with
    ''' CreateReport's result code. apLayers must contain REPORTLAYER. The body reads
    ''' m_paramApFields, which it reloads from configuration.
    ''' </summary>
    Public Function GenerateReportWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields, ByVal sReportTypeDisplayName As String) As String
        Dim pFClsReport As IFeatureClass
        Dim pFLayerReport As IFeatureLayer
        Dim pFCursorReport As IFeatureCursor
        Dim pSelection As ISelectionSet = Nothing
        Dim bClearSelection As Boolean = False
        Dim rtnString As String = "Reports"
        Dim bCancel As Boolean = False
        Dim pGp As IGeoProcessor
        Dim pGpUtilities As IGPUtilities2
        Dim varArray As IVariantArray
        Dim bOverWriteOutput, bAddOutputsToMap As Boolean
        Dim bInEditSession As Boolean
        Dim pTableReportRef As ITable
        Dim paramNode As Xml.XmlNode
        Dim pRptFeature As IFeature
        Dim reportFileLocation As String
        Dim reportTable As String = "REPORTREF"

        Dim pWSUnknownWeir As IWorkspace
        ' Default file-name prefix when no display name is given.
        Dim reportType As String = "RPT"
        Dim reportCode As String
        Dim reportName As String
        Dim iFID As Integer
        Dim iCounter As Integer
        Dim iCreateReportResult As Integer = 0

        Try

            ' Spaces are removed so the display name can prefix a file name. For example, Impact
            ' Analysis becomes ImpactAnalysis.
            If sReportTypeDisplayName <> "" Then
                reportType = sReportTypeDisplayName.Replace(" ", "")
            End If

            'get the report features.
            Dim pLayer As ApLayer = apLayers.GetApLayerByTagName("REPORTLAYER")
            pFLayerReport = pLayer.pLayer
            pFClsReport = pFLayerReport.FeatureClass
            pLayer.Fields.UpdateFieldsIndex(pFClsReport)

            'to refresh the fields dictionary as ApReports might be changed after the report layers in the attributes are collected,should be removed for early version of leca
            paramNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), _
                "GenerateReport", "ApReports/ApReport[@TagName='" & m_activereportnode & "']/ApFields[@TagName='" & "Bookmarks" & "']", "", "")

            ' When the node is not found, the fields loaded in OnClick are kept.
            If Not paramNode Is Nothing Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(paramNode)
            End If

            ' Reads the ReportLocation value from the GenerateReport configuration, and an empty
            ' value means no configured folder.
            reportFileLocation = apProgMgr.GetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), _
             "GenerateReport", "ApReports/ReportLocation", "", "")
            Dim bMkDirOverWrite As Boolean = False
            If reportFileLocation <> "" Then
                bInEditSession = apProgMgr.pUtils.MakeSureDirectoryExist(reportFileLocation, bMkDirOverWrite)
            End If

            ' Folder order: the configured location first, then a Reports folder beside the map
            ' document, then a Reports folder under the temp path. The flag holds
            ' MakeSureDirectoryExist's result at each stage. For example, a document folder of
            ' C:\Proj gives C:\Proj\Reports.
            If Not bInEditSession Then
                reportFileLocation = apProgMgr.pUtils.GetMxdPath(m_app)
                reportFileLocation = IIf(reportFileLocation.EndsWith("\"), reportFileLocation, reportFileLocation & "\")
                reportFileLocation &= "Reports"
                bInEditSession = apProgMgr.pUtils.MakeSureDirectoryExist(reportFileLocation, bMkDirOverWrite)
                If bInEditSession = False Then
                    reportFileLocation = apProgMgr.pUtils.pUtilsSup.ReturnTempPath()
                    reportFileLocation = IIf(reportFileLocation.EndsWith("\"), reportFileLocation, reportFileLocation & "\")
                    reportFileLocation &= "Reports"
                    bInEditSession = apProgMgr.pUtils.MakeSureDirectoryExist(reportFileLocation, bMkDirOverWrite)
                End If
            End If
            ' Ensures a trailing backslash so file names can be appended directly, so
            ' C:\Proj\Reports becomes C:\Proj\Reports\. If every stage failed, the temp-based path
            ' is still used.
            reportFileLocation = IIf(reportFileLocation.EndsWith("\"), reportFileLocation, reportFileLocation & "\")

            pGpUtilities = New GPUtilities

            pGp = New GeoProcessor
            varArray = New VarArray

            ' The geoprocessor's current settings are saved here and restored in the outer
            ' Finally. While the table is prepared, outputs are kept off the map and existing
            ' outputs may be overwritten.
            bOverWriteOutput = pGp.OverwriteOutput
            bAddOutputsToMap = pGp.AddOutputsToMap
            pGp.AddOutputsToMap = False
            pGp.OverwriteOutput = True

            Try
                ' REPORTREF lives in the same workspace as the report feature class. When
                ' OpenTable cannot find it, it is created with CreateTable_management and then
                ' reopened by path.
                pWSUnknownWeir = CType(pFClsReport, IDataset).Workspace
                pTableReportRef = pApProgMgr.pUtils.OpenTable(pWSUnknownWeir, reportTable, "")
                If pTableReportRef Is Nothing Then
                    varArray = New VarArray
                    varArray.Add(pWSUnknownWeir.PathName)
                    varArray.Add(reportTable)
                    pGp.Execute("CreateTable_management", varArray, Nothing)
                    pTableReportRef = TryToOpenTableFromString(pWSUnknownWeir.PathName & "\" & reportTable, Nothing)
                End If


                ' Each missing column is added with AddField_management: FEATUREID as LONG, TYPE
                ' as TEXT 80, REPORTCODE as TEXT 50, DATETIME as DATE, and FILENAME and FILEPATH
                ' as TEXT 120. The arguments are positional, so the empty strings keep the length
                ' and NULLABLE in their slots.
                If Not pTableReportRef Is Nothing Then
                    If pTableReportRef.Fields.FindField("FEATUREID") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("FEATUREID")
                        varArray.Add("LONG")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("FEATUREID")
                    End If
                    If pTableReportRef.Fields.FindField("TYPE") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("TYPE")
                        varArray.Add("TEXT")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("80")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("TYPE")
                    End If
                    If pTableReportRef.Fields.FindField("REPORTCODE") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("REPORTCODE")
                        varArray.Add("TEXT")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("50")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("REPORTCODE")
                    End If
                    If pTableReportRef.Fields.FindField("DATETIME") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("DATETIME")
                        varArray.Add("DATE")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("DATETIME")
                    End If
                    If pTableReportRef.Fields.FindField("FILENAME") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("FILENAME")
                        varArray.Add("TEXT")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("120")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("FILENAME")
                    End If

                    If pTableReportRef.Fields.FindField("FILEPATH") < 0 Then
                        varArray = New VarArray
                        varArray.Add(pWSUnknownWeir.PathName & "\" & reportTable)
                        varArray.Add("FILEPATH")
                        varArray.Add("TEXT")
                        varArray.Add("")
                        varArray.Add("")
                        varArray.Add("120")
                        varArray.Add("")
                        varArray.Add("NULLABLE")
                        varArray.Add("")
                        varArray.Add("")
                        pGp.Execute("AddField_management", varArray, Nothing)
                        iCounter = pTableReportRef.Fields.FindField("FILEPATH")
                    End If


                End If
            Catch ex As Exception
            End Try

            ' Errors while opening or extending the table are swallowed, so pTableReportRef can be
            ' Nothing here. In that case no edit session is started, and each SaveToReportRefTable
            ' call fails inside its own Try and writes no row.
            If Not pTableReportRef Is Nothing Then
                pGpUtilities.SetupEditSession(pTableReportRef)
            End If

            Try
                ' The layer's current selection is captured first. It decides which features are
                ' reported and is handed back to ReAssignSelectionSet in the outer Finally.
                pSelection = CType(pFLayerReport, IFeatureSelection).SelectionSet
                Dim id As Integer = pSelection.Count
                ' The summary header uses the selection count, and it is rebuilt from the feature
                ' count when nothing is selected.
                rtnString = CStr(id) & " report(s) generated in " & reportFileLocation
                Dim sWarningMsg As String = ""
                If id > 0 Then
                    Call pSelection.Search(Nothing, False, pFCursorReport)

                    ' A single selected feature is reported without a prompt. Several selected
                    ' features trigger a yes/no prompt, and none selected offers to report every
                    ' feature of the class.
                    If pSelection.Count = 1 Then
                        pRptFeature = pFCursorReport.NextFeature
                        Try
                            ' HYDROID identifies the feature in the file name and in the table.
                            ' When reading it fails, or the value is zero or negative, the
                            ' ObjectID is used instead.
                            iFID = pApProgMgr.pUtils.GetValue(pRptFeature, "HYDROID")
                        Catch ex As Exception
                            iFID = -1
                        End Try
                        If iFID <= 0 Then
                            iFID = pRptFeature.OID
                        End If
                        reportCode = pApProgMgr.pUtils.GetValue(pRptFeature, "REPORTCODE")
                        'max allowed length of an attachment file name is 100 in AH 1.3
                        reportName = reportType & "_" & IIf(reportCode = "", iFID, reportCode) & "_"
                        ' The name is the prefix, then the report code or ID, then the first 14
                        ' characters of the current time string, then .docx. For example, prefix
                        ' ImpactAnalysis, an empty REPORTCODE and HYDROID 42 give
                        ' ImpactAnalysis_42_ followed by those 14 characters.
                        reportName &= ApFramework.ApConfigBasic.GetDateTimeAsString(Date.Now, True, 0, 0, 0, 0, 0, 0, 0).Substring(0, 14) & ".docx"

                        ' CreateReport writes the file at the folder plus the name and may fill
                        ' sWarningMsg. A result of 20003 stops the whole run.
                        iCreateReportResult = CreateReport(pRptFeature, apLayers, reportFileLocation & reportName, sWarningMsg)
                        If iCreateReportResult = 20003 Then 'operation cancelled 20003
                            ' Exit Function skips the final assignment, so the caller gets
                            ' Nothing, which VB compares equal to an empty string, and no summary
                            ' is shown. The Finally blocks still restore settings and selection.
                            Exit Function
                        End If
                        ' A reference row is stored only after CreateReport returns something
                        ' other than 20003. TYPE receives the display name with its spaces, not
                        ' the file prefix.
                        SaveToReportRefTable(pTableReportRef, reportCode, iFID, sReportTypeDisplayName, reportName, reportFileLocation)
                        rtnString = rtnString & vbCrLf & reportName & " - " & CStr(iCreateReportResult)
                        If Not pFCursorReport Is Nothing Then
                            ' Set to Nothing after release so the Finally blocks below skip it.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorReport)
                            pFCursorReport = Nothing
                        End If
                    ElseIf MessageBox.Show(CStr(id) & " features are selected," & vbCrLf _
                      & "Would you like to generate one report for each of the selected features?", _
                      m_caption, MessageBoxButtons.YesNo, _
                      MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' sWarningMsg is reset for each feature, so a warning is reported only
                        ' against the file that produced it.
                        pRptFeature = pFCursorReport.NextFeature
                        While Not pRptFeature Is Nothing
                            sWarningMsg = ""
                            Try
                                iFID = pApProgMgr.pUtils.GetValue(pRptFeature, "HYDROID")
                            Catch ex As Exception
                                iFID = -1
                            End Try
                            If iFID <= 0 Then
                                iFID = pRptFeature.OID
                            End If

                            reportCode = pApProgMgr.pUtils.GetValue(pRptFeature, "REPORTCODE")
                            reportName = reportType & "_" & IIf(reportCode = "", iFID, reportCode) & "_"
                            reportName &= ApFramework.ApConfigBasic.GetDateTimeAsString(Date.Now, True, 0, 0, 0, 0, 0, 0, 0).Substring(0, 14) & ".docx"

                            iCreateReportResult = CreateReport(pRptFeature, apLayers, reportFileLocation & reportName, sWarningMsg)
                            rtnString = rtnString & vbCrLf & reportName & " - " & CStr(iCreateReportResult)
                            ' Warnings are appended only when the result code is -1.
                            If iCreateReportResult = -1 AndAlso sWarningMsg <> "" Then
                                rtnString = rtnString & " Warning: " & sWarningMsg
                            End If
                            If iCreateReportResult = 20003 Then 'operation cancelled 20003
                                Exit Function
                            End If
                            SaveToReportRefTable(pTableReportRef, reportCode, iFID, sReportTypeDisplayName, reportName, reportFileLocation)

                            pRptFeature = pFCursorReport.NextFeature
                        End While
                    Else
                        rtnString = "Operation cancelled."
                        ' Exit Try leaves the inner Try through its Finally, and the outer Finally
                        ' still restores settings and selection.
                        Exit Try
                    End If

                Else
                    ' With no filter, FeatureCount counts the whole feature class.
                    id = pFClsReport.FeatureCount(Nothing)
                    rtnString = CStr(id) & " report(s) generated in " & reportFileLocation
                    If MessageBox.Show("No features are selected." & vbCrLf _
                      & "Would you like to generate one report for each of " & CStr(id) & " features?", _
                      m_caption, MessageBoxButtons.YesNo, _
                      MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' With no filter, Search returns every feature of the class, not just
                        ' those shown on the layer.
                        pFCursorReport = pFClsReport.Search(Nothing, False)
                        pRptFeature = pFCursorReport.NextFeature
                        While Not pRptFeature Is Nothing
                            sWarningMsg = ""
                            Try
                                iFID = pApProgMgr.pUtils.GetValue(pRptFeature, "HYDROID")
                            Catch ex As Exception
                                iFID = -1
                            End Try
                            If iFID <= 0 Then
                                iFID = pRptFeature.OID
                            End If
                            reportCode = pApProgMgr.pUtils.GetValue(pRptFeature, "REPORTCODE")
                            reportName = reportType & "_" & IIf(reportCode = "", iFID, reportCode) & "_"
                            reportName &= ApFramework.ApConfigBasic.GetDateTimeAsString(Date.Now, True, 0, 0, 0, 0, 0, 0, 0).Substring(0, 14) & ".docx"
                            iCreateReportResult = CreateReport(pRptFeature, apLayers, reportFileLocation & reportName, sWarningMsg)
                            If iCreateReportResult = 20003 Then 'operation cancelled 20003
                                Exit Function
                            End If
                            SaveToReportRefTable(pTableReportRef, reportCode, iFID, sReportTypeDisplayName, reportName, reportFileLocation)
                            rtnString = rtnString & vbCrLf & reportName & " - " & CStr(iCreateReportResult)
                            If iCreateReportResult = -1 AndAlso sWarningMsg <> "" Then
                                rtnString = rtnString & " Warning: " & sWarningMsg
                            End If
                            pRptFeature = pFCursorReport.NextFeature
                        End While
                    Else
                        rtnString = "Operation cancelled."
                        Exit Try
                    End If
                End If
            Catch ex As Exception
                ' Errors during report generation are appended to the summary instead of thrown,
                ' so the per-file lines already written are kept.
                rtnString = rtnString & vbCrLf & ex.ToString
            Finally
                If (Not pFCursorReport Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorReport)
                    pFCursorReport = Nothing
                End If
            End Try


        Catch ex As Exception
            ' Errors outside the inner block, such as a missing REPORTLAYER, also end up in the
            ' returned text.
            If rtnString = "" Then
                rtnString = ex.ToString()
            Else
                rtnString = rtnString & vbCrLf & ex.ToString()
            End If
        Finally
            If Not pGp Is Nothing Then
                pGp.AddOutputsToMap = bAddOutputsToMap
                pGp.OverwriteOutput = bOverWriteOutput
            End If
            ' Closes the session opened by SetupEditSession, under the same condition that started
            ' it.
            If Not pTableReportRef Is Nothing AndAlso Not pGpUtilities Is Nothing Then
                pGpUtilities.CleanupEditSession(False)
            End If
            ' Puts the captured selection back on the report layer. pSelection is Nothing if the
            ' run failed before it was read.
            If Not bClearSelection Then ReAssignSelectionSet(m_map, pFLayerReport, pSelection)
            If (Not pFCursorReport Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursorReport)
                pFCursorReport = Nothing
            End If
            ' The feature class COM reference is released here, but the feature layer is not.
            If (Not pFClsReport Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFClsReport)
                pFClsReport = Nothing
            End If
        End Try
        GenerateReportWk = rtnString
    End Function

    ''' <summary>
    ''' Appends one REPORTREF row describing a written report and returns it, or returns Nothing if
    ''' any step fails, including when the table is Nothing. REPORTCODE is left unset when empty.
    ''' DATETIME is taken when the row is stored, not from the file-name stamp.
    ''' </summary>
    Public Function SaveToReportRefTable(ByVal pTableReportRef As ITable, ByVal sReportCode As String, _
            ByVal iFID As Integer, ByVal sReportType As String, ByVal sFileName As String, ByVal sFilePath As String) As IRow
        Dim pRowNew As IRow = Nothing
        Try
            pRowNew = pTableReportRef.CreateRow

            If sReportCode <> "" Then pApProgMgr.pUtils.SetValue(pRowNew, "REPORTCODE", sReportCode)
            pApProgMgr.pUtils.SetValue(pRowNew, "FEATUREID", iFID)
            pApProgMgr.pUtils.SetValue(pRowNew, "DATETIME", Date.Now)
            pApProgMgr.pUtils.SetValue(pRowNew, "TYPE", sReportType)
            pApProgMgr.pUtils.SetValue(pRowNew, "FILENAME", sFileName)
            pApProgMgr.pUtils.SetValue(pRowNew, "FILEPATH", sFilePath)

            ' Store commits the row within the edit session that GenerateReportWk sets up when the
            ' table exists.
            pRowNew.Store()
        Catch ex As Exception
            pRowNew = Nothing
        End Try
        Return pRowNew
    End Function

    ''' <summary>
    ''' Thin wrapper over WriteReportWithWord with the fixed title Impact Analysis Report. RptName
    ''' is the full output path, and sWarningMsg is passed by reference so warnings reach the
    ''' caller. On an exception it shows the error and returns -1. Otherwise it returns
    ''' WriteReportWithWord's code, narrowed from Long to Integer.
    ''' </summary>
    Public Function CreateReport(ByVal pfeature As IFeature, ByVal apLayers As ApLayers, _
    Optional ByVal RptName As String = "", Optional ByRef sWarningMsg As String = "") As Integer
        Dim rptResult As Long = -1

        Dim lMillisec As Long

        Try
            Dim sApplDir As String = AppPath()
            Dim sMsg As String = "Impact Analysis Report"

            lMillisec = 1000
            'Create the Report
            rptResult = WriteReportWithWord(pfeature, apLayers, sMsg, "", RptName, sWarningMsg)

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
        Return rptResult
    End Function

End Class
