' Adds an ArcMap command that exports one selected area-of-interest feature into a new shapefile
' folder or personal geodatabase, along with the related records it reaches through configured
' fields. OnClick reads the active dataset and export entries from the ArcHydroTools XML
' configuration. It loads the configured layer tree into m_ApLayers and keeps the export
' function's XML path in m_ExportNodePath. ExportDataWp flattens that tree, resolves it against
' the map's layers and hands the result to ExportDataWk. ExportDataWk asks for output settings,
' copies the schemas and the selected row, then walks two levels of related layers, copying rows
' whose TOFIELD column matches a parent value.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.esriSystem.UID
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Framework.Application
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' The COM class attribute ties the three GUID constants below to this class, so ArcMap can create
''' the command through COM registration.
''' </summary>
<ComClass(ExportData.ClassId, ExportData.InterfaceId, ExportData.EventsId)> _
Public Class ExportData
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' Configured layer tree for the active export, read from XML in OnClick; ExportDataWp and
    ''' ExportDataWk both read it, so OnClick must run first.
    ''' </summary>
    Private m_ApLayers As ApLayers
    ''' <summary>
    ''' TagName of the active ApExport entry, taken from the ApExports node's ActiveNode attribute
    ''' in OnClick and used to pick which ApLayers block is loaded.
    ''' </summary>
    Dim m_activeexportnode As String
    ''' <summary>
    ''' XPath of the ExportData ApFunction element for the active dataset; ExportDataWk appends
    ''' ExportDir and OutputType to it to read and write the saved dialog settings.
    ''' </summary>
    Dim m_ExportNodePath As String

#Region "COM GUIDs"
    Public Const ClassId As String = "18ee8802-29d3-4209-a060-5424fb904d83"
    Public Const InterfaceId As String = "f2b298cc-e18e-4430-b802-5a1eff3f4eae"
    Public Const EventsId As String = "cbccfd75-e2e8-40e6-8f75-cb28990cc05f"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registration with the ArcMap command category runs when the assembly is registered for COM,
    ''' and the matching unregister call removes it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the caption, category, tooltip and icon that ArcMap shows for the command; the icon
    ''' comes from a bitmap embedded in this assembly.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try

            m_caption = "Export Analysis Data"
            m_category = "ImpactAnalysis"
            m_message = "Export Analysis Data" ' localizable text
            m_toolTip = "Export Analysis Data" ' localizable text
            m_name = "ExportAnalysisData" ' unique id, non-localizable (e.g. "MyCategory_MyCommand")
            ' Any failure here, such as a missing embedded resource, is reported in a message box
            ' and not rethrown, so the command can still be created without its icon.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ImpactAnalysis.database_small_with_sparkle.bmp"))
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView

    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String


    Dim m_activenode As String

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap application hook is accepted; with any other hook m_app stays
            ' Nothing, and OnClick would then fail when it reads m_app.Document.
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ApHydro.ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApHydro.ApConfig.helpFileName
                m_helpTopic = "Export Analysis Data"
                ' Falls back to the caption when the topic is blank, then ConstructHelpTopic turns
                ' the plain topic text into the form the help system expects.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                m_helpID = 252

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Overrides Sub OnClick()
        Try

            ' apProgMgr comes from the ApFramework and supplies the XML manager and utilities used
            ' below, so nothing can run without it.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' The user must save the map document first; if it is unsaved, the helper shows the
            ' given prompt and the command stops.
            If apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip) = False Then Exit Sub

            ' The document and focus map are re-read on every click, so the export works on
            ' whichever map is active at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap

            m_mouseCursor = New MouseCursorClass

            Dim node As XmlNode
            Dim tagpath, tagpath1, tagpath2 As String

            ' Builds the path to the ImpactAnalysis datasets element; its ActiveNode attribute
            ' names the dataset whose ExportData settings are used.
            tagpath = "FrameworkConfig/" + ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") + "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            node = apProgMgr.XMLMgr.GetNodeByName(tagpath)
            m_activenode = apProgMgr.XMLMgr.GetAttributeValue(node, "ActiveNode")


            ' Within the active dataset, the ApExports element's ActiveNode attribute selects
            ' which ApExport entry supplies the layer list.
            tagpath1 = tagpath + "/ApFunctionDataset[@TagName='" + m_activenode + "']" + "/ApFunction[@TagName='ExportData']" + "/ApExports"
            node = apProgMgr.XMLMgr.GetNodeByName(tagpath1)
            m_activeexportnode = apProgMgr.XMLMgr.GetAttributeValue(node, "ActiveNode")


            m_ExportNodePath = "FrameworkConfig/" + ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") + "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" + m_activenode + "']" + "/ApFunction[@TagName='ExportData']"

            ' Example: with dataset ActiveNode "Basin1" and export ActiveNode "Exp1", this
            ' resolves to
            ' .../ApFunctionDataset[@TagName='Basin1']/ApFunction[@TagName='ExportData']/ApExports/ApExport[@TagName='Exp1']/ApLayers.
            tagpath2 = m_ExportNodePath & "/ApExports/ApExport[@TagName='" & m_activeexportnode & "']/ApLayers"

            node = apProgMgr.XMLMgr.GetNodeByName(tagpath2)
            ' If the ApLayers element is absent, the command stops here and m_ApLayers keeps any
            ' value from an earlier click.
            If node Is Nothing = False Then
                m_ApLayers = ApConfigWork.apProgMgr.GetApLayers(node)
            Else
                MsgBox("ExportData node not defined under ApFunctions!")
                Exit Sub
            End If

            ' Passing 0 means not silent, so ExportDataWp shows the result message from the
            ' worker.
            Call ExportDataWp(0)

        Catch ex As Exception
            ' A user cancellation reaches here as an exception carrying the framework's
            ' cancelled-message text; it is matched case-insensitively and suppressed, and every
            ' other error is shown.
            If StrComp(ex.Message, ApKeyConstants.defaultOperationCancelledMsg, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If


        End Try

    End Sub
    ''' <summary>
    ''' Occurs when the state of the command changes 
    ''' </summary>
    ''' <value></value>
    ''' <returns>Specifies the new state of the command</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Return True to indicate that the command is Enabled otherwise false

            Return True

        End Get
    End Property

    ''' <summary>
    ''' Collects the configured layers, resolves them against the map through the framework, and
    ''' runs the export. A non-zero silent value hides the final result message but not error
    ''' messages.
    ''' </summary>
    Private Sub ExportDataWp(ByVal silent As Integer)
        Try
            'first get all inputs from apLayers

            Dim apLayers As ApLayers
            Dim apLayer As ApLayer
            Dim dcol As dCollection
            Dim msg As String

            ' Flattens the tree into one collection, so the framework can match all three levels
            ' of the configuration in a single pass: top layers, layers named by their fields, and
            ' layers named by those layers' fields.
            apLayers = New ApLayers
            For Each apLayer In m_ApLayers.Values
                ' ForInput marks each layer as an input that must be matched to a map layer or
                ' table, rather than an output the framework would create.
                apLayer.ForInput = True 'for input only
                apLayers.Add(apLayer, apLayer.TagName)
                For Each field As ApField In apLayer.Fields.Values
                    If field.ApLayers Is Nothing = False Then
                        For Each ToapLayer As ApLayer In field.ApLayers.Values
                            ToapLayer.ForInput = True
                            apLayers.Add(ToapLayer, ToapLayer.TagName)
                            For Each fromField As ApField In ToapLayer.Fields.Values
                                If fromField.ApLayers Is Nothing = False Then
                                    For Each FromapLayer As ApLayer In fromField.ApLayers.Values
                                        FromapLayer.ForInput = True
                                        apLayers.Add(FromapLayer, FromapLayer.TagName)
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next
            Next

            ' Settings for the framework's layer-matching step, each keyed by a resource string:
            ' dialog title, help file and topic, map name and configuration node name.
            Dim mcol As dCollection
            mcol = New dCollection
            mcol.Add(Me.Caption, apProgMgr.GetResString(ApKeyConstants.titleString))
            mcol.Add(AppPath() & ApHydro.ApConfig.helpFileName, apProgMgr.GetResString(ApKeyConstants.helpFilePath))
            mcol.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.helpTopic))
            ' minLayers of 1 tells the matching step that at least one layer must be resolved.
            mcol.Add(1, apProgMgr.GetResString(ApKeyConstants.minLayers))

            mcol.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.obuName))
            mcol.Add(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApKeyConstants.configXml))

            ' A Nothing result means the matching step itself failed, which is reported as a
            ' problem with the input themes.
            dcol = apProgMgr.GetApLayersByCollection(apLayers, mcol)
            If dcol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If

            ' Slot 0 holds the resolved layers and slot 1 an ApError when resolution did not
            ' succeed.
            apLayers = dcol.GetValue(0)
            ' With no resolved layers, an error is raised only when the ApError is not the
            ' cancellation message; a user cancel ends quietly with no message.
            If apLayers Is Nothing Then
                Dim apError As ApError = dcol.GetValue(1)
                If apError Is Nothing = False Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    If apError.Message <> CStr(ApKeyConstants.defaultOperationCancelledMsg) Then
                        msg = apError.ToString & " " & msg
                        Throw New System.ApplicationException(msg)
                    End If
                End If
            Else
                ' A resolved but empty collection is treated as a failure, because ExportDataWk
                ' needs at least the key layer.
                If apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(msg)
                End If
                Dim retmsg As String = ""
                retmsg = ExportDataWk(apLayers, Caption)
                ' A cancelled dialog leaves the worker's message as Nothing, which VB compares as
                ' equal to an empty string, so no box appears in that case.
                If retmsg <> "" Then
                    If silent = 0 Then MsgBox(retmsg, MsgBoxStyle.Information, Caption)
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
        End Try

    End Sub

    ''' <summary>
    ''' Copies the single selected key feature, and the rows linked to it, into a new output
    ''' workspace, and returns a message for the caller to show. Errors are caught, their text is
    ''' returned, and any edit session opened during the run is rolled back. COM cursors, workspaces
    ''' and the key feature class are released in the Finally block.
    ''' </summary>
    Function ExportDataWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim msg As String
        Dim FeatCls As IFeatureClass
        Dim AOIfeatCur As IFeatureCursor
        Dim workspace As IWorkspace
        Dim aoiWorkspace As IWorkspace
        Dim aoiP2FeatureCursor As IFeatureCursor
        Dim aoiP2FromFourtTableCursor As ICursor
        Dim aoiP2FromFourtCursor As IFeatureCursor
        Dim blnWasEditing As Boolean = False

        Try
            ' Records whether editing was already on, so the error handler only closes an edit
            ' session that this export opened.
            If Not ApConfigWork.Editor Is Nothing Then blnWasEditing = (ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)
            Dim ApLayer As ApLayer

            Dim clsApLayer As ApLayer
            Dim sTagName As String
            ' The key layer's tag is taken from the configuration only when exactly one top-level
            ' layer is defined.
            If m_ApLayers.Count = 1 Then
                For Each clsApLayer In m_ApLayers.Values
                    sTagName = clsApLayer.TagName
                Next
            End If

            ' The resolved copy is used because it carries the map layer and the current field
            ' indexes; the configured copy in m_ApLayers carries the link tree.
            ApLayer = apLayers.GetApLayerByTagName(sTagName)

            Dim aoiFeatlayer As IFeatureLayer
            aoiFeatlayer = ApLayer.pLayer
            FeatCls = aoiFeatlayer.FeatureClass
            ' Refreshes each configured field's index against the real feature class, so the
            ' .index values read below match its column positions.
            ApLayer.Fields.UpdateFieldsIndex(FeatCls)

            Dim clsApField As ApField
            Dim AOIidx As String

            ' The area name comes from the field tagged NAME in the configuration if there is one,
            ' otherwise from a column literally called NAME; a negative index means neither
            ' exists.
            clsApField = ApLayer.Fields.GetApFieldByTagName("NAME")
            Dim pGeoDS As IGeoDataset = FeatCls
            If clsApField Is Nothing Then
                AOIidx = FeatCls.FindField("NAME")
            Else
                AOIidx = clsApField.index
            End If

            If AOIidx < 0 Then
                MsgBox("Name field not found in key layer " & ApLayer.Name & ".", MsgBoxStyle.OkOnly, m_caption)

            Else
                Dim co As Long
                Dim aoiselSet As ISelectionSet
                Dim resel As Boolean

                ' A non-empty return from the selection helper means the selection could not be
                ' read. The helper also returns the cursor over the selection, its count, the
                ' selection set and the resel flag used at the end.
                If GetSelectionFeatureLayer(aoiFeatlayer, AOIfeatCur, co, aoiselSet, resel) <> "" Then
                    msg = "Could not get the selection set for " & ApLayer.Name & "."
                    Return msg
                End If

                ' Exactly one selected feature is required, because one feature drives the export
                ' and the output name; zero or several end with a message and an empty result.
                If co <> 1 Then
                    MsgBox("You must select one and only one feature to process from " & ApLayer.Name & "." + vbCrLf + "Please select one feature and rerun the function.", MsgBoxStyle.OkOnly, m_caption)
                    msg = ""
                    Return msg
                End If

                Dim ExportDataFrom As New frmExportData

                Dim sOutputPath As String
                sOutputPath = ""

                Dim xmlNode As XmlNode
                Dim xmlTagPath As String
                Dim iExportType As Integer
                ' The last-used output folder stored under ExportDir pre-fills the dialog, and the
                ' chosen folder is written back to the same node later.
                xmlTagPath = m_ExportNodePath + "/ExportDir"
                xmlNode = apProgMgr.XMLMgr.GetNodeByName(xmlTagPath)
                If xmlNode Is Nothing = False Then
                    sOutputPath = xmlNode.InnerText
                End If

                Dim ExportType As String = ""

                xmlTagPath = m_ExportNodePath + "/OutputType"
                Dim xmlTypeNode As XmlNode
                xmlTypeNode = apProgMgr.XMLMgr.GetNodeByName(xmlTagPath)
                If xmlTypeNode Is Nothing = False Then
                    ExportType = xmlTypeNode.InnerXml
                End If

                ' Only the stored values "0" (shapefile) and "1" (personal geodatabase) preselect
                ' the output type; any other value leaves the dialog's own default.
                If IsNumeric(ExportType) AndAlso (CInt(ExportType) = 0 Or CInt(ExportType) = 1) Then
                    ExportDataFrom.cboExportType.SelectedIndex = CInt(ExportType)
                End If

                ExportDataFrom.txtOutputPath.Text = sOutputPath
                ' The dialog starts with the key feature class's spatial reference, and the user
                ' may change it; the reference it holds afterwards is applied to every copied
                ' class.
                ExportDataFrom.m_SpatialRef = pGeoDS.SpatialReference

                If Not pGeoDS.SpatialReference Is Nothing Then
                    ExportDataFrom.txtSpatialRef.Text = pGeoDS.SpatialReference.Name
                End If
                ' ShowDialog blocks until the user closes the form, and its fields are read after
                ' it returns.
                ExportDataFrom.ShowDialog()

                Dim bPointAddressDerive As Boolean = False

                If ExportDataFrom Is Nothing = False Then
                    ' On cancel, msg has not been assigned, so the function returns Nothing and
                    ' the caller shows nothing.
                    If ExportDataFrom.bCancel Then
                        ExportDataFrom.Dispose()
                        Return msg
                    End If
                    sOutputPath = ExportDataFrom.txtOutputPath.Text

                    ' The chosen folder and type are written back into the loaded XML nodes, so
                    ' the dialog remembers them on the next run.
                    If xmlNode Is Nothing = False Then
                        xmlNode.InnerText = sOutputPath
                    End If

                    Dim aoiSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
                    Dim row As IFeature
                    Dim copyAoiPolygonClass As IFeatureClass

                    aoiSpatialRef = ExportDataFrom.m_SpatialRef
                    iExportType = ExportDataFrom.cboExportType.SelectedIndex
                    ExportDataFrom.Dispose()
                    If Not xmlTypeNode Is Nothing Then
                        xmlTypeNode.InnerXml = iExportType
                    End If


                    workspace = (CType(FeatCls, IDataset)).Workspace


                    ' The selection cursor has exactly one feature here, so one NextFeature call
                    ' gives the key row; its NAME value becomes the stem of the output names.
                    row = AOIfeatCur.NextFeature
                    Dim aoiName As String
                    If row Is Nothing = False Then
                        If IsDBNull(row.Value(CInt(AOIidx))) = False Then
                            aoiName = row.Value(CInt(AOIidx))
                        End If
                    Else
                        MsgBox("No selected feature found in feature class " & FeatCls.AliasName & ".", MsgBoxStyle.OkOnly, m_caption)
                        Return msg
                    End If

                    Dim curRecTime As Date = Now()
                    ' Example: NAME "Mill Creek" becomes "Mill Creek_" followed by the report
                    ' timestamp string. A null NAME leaves aoiName as Nothing, which VB joins as
                    ' empty, so the name starts with "_".
                    aoiName = aoiName + "_" + ApConfigImpact.getReportDateTimeAsString(curRecTime, True)

                    ' Type 0 writes shapefiles into the chosen folder; any other type creates a
                    ' personal geodatabase named after the timestamped area name, for example
                    ' "Mill Creek_<timestamp>.mdb", inside that folder.
                    If iExportType = 0 Then
                        aoiWorkspace = ApConfigImpact.CreateShapeWorkspace(sOutputPath)
                    Else
                        aoiWorkspace = apProgMgr.pUtils.CreateMDBWorkSpace((aoiName & ".mdb"), bPointAddressDerive, sOutputPath)
                        Dim aoiWorkspaceEdit As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit = aoiWorkspace
                    End If

                    Dim aoiFCMaptable As Hashtable
                    Dim dMapFields As ApFields

                    ' In shapefile mode each copied class gets the aoiName & "_" prefix and uses
                    ' aoiFCMaptable when copying fields. In geodatabase mode that table is cleared
                    ' to Nothing after the copy. The same split repeats at every level below.
                    If iExportType = 0 Then
                        copyAoiPolygonClass = ApConfigImpact.CopyFeatureClass2ShapeFile(FeatCls, aoiWorkspace, bPointAddressDerive, aoiFCMaptable, Nothing, dMapFields, , aoiName & "_", , aoiSpatialRef)
                    Else
                        copyAoiPolygonClass = ApConfigImpact.CopyFeatureClassRoot(FeatCls, aoiWorkspace, bPointAddressDerive, Nothing, dMapFields, , aoiSpatialRef)
                        aoiFCMaptable = Nothing
                    End If

                    ' The cursor is released once the key row has been read, because the selection
                    ' cursor is no longer needed.
                    If Not AOIfeatCur Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(AOIfeatCur)
                        AOIfeatCur = Nothing
                    End If


                    ' Copies the selected key row into the new class, using the field mapping
                    ' produced when the schema was copied.
                    bPointAddressDerive = ApConfigImpact.CopyRow2Table(copyAoiPolygonClass, row, dMapFields, aoiFCMaptable)

                    Dim ClsMainApLayer As ApLayer = m_ApLayers.GetApLayerByTagName(sTagName)


                    ' The link tree is walked from the configured layer; each field whose ApLayers
                    ' is set links the key row to second-level layers through that field's value.
                    For Each clsMainField As ApField In ClsMainApLayer.Fields.Values
                        ' The column index comes from the resolved layer, whose indexes were
                        ' refreshed against the key feature class, so it is valid for reading the
                        ' key row.
                        Dim OutPutMainFieldIndex As Integer = ApLayer.Fields.GetApFieldByTagName(clsMainField.TagName).index
                        If Not clsMainField.ApLayers Is Nothing Then
                            For Each OutputSubApLayer As ApLayer In clsMainField.ApLayers.Values

                                Dim ClsOutputSubApLayer As ApLayer = clsMainField.ApLayers.GetApLayerByTagName(OutputSubApLayer.TagName)
                                Dim aoiP2Third As IFeatureLayer
                                ' The resolved entry supplies the actual map layer; a second-level
                                ' entry with no feature layer is skipped entirely.
                                Dim aoiP2ThirdApLayer As ApLayer = apLayers.GetApLayerByTagName(OutputSubApLayer.TagName)
                                aoiP2Third = aoiP2ThirdApLayer.pLayer

                                If Not aoiP2Third Is Nothing Then
                                    Dim copyoiP2ThirdPolygonClass As IFeatureClass
                                    Dim aoiP2ThirdFldsFC As IFeatureClass
                                    aoiP2ThirdFldsFC = aoiP2Third.FeatureClass
                                    aoiP2ThirdApLayer.Fields.UpdateFieldsIndex(aoiP2ThirdFldsFC)

                                    ' The second-level schema is copied once per linked layer,
                                    ' before its matching rows are searched.
                                    If iExportType = 0 Then
                                        copyoiP2ThirdPolygonClass = ApConfigImpact.CopyFeatureClass2ShapeFile(aoiP2ThirdFldsFC, aoiWorkspace, bPointAddressDerive, aoiFCMaptable, Nothing, dMapFields, , aoiName & "_", , aoiSpatialRef)
                                    Else
                                        copyoiP2ThirdPolygonClass = ApConfigImpact.CopyFeatureClassRoot(aoiP2ThirdFldsFC, aoiWorkspace, bPointAddressDerive, Nothing, dMapFields, , aoiSpatialRef)
                                        aoiFCMaptable = Nothing
                                    End If

                                    ' The child layer's field tagged TOFIELD is the column
                                    ' compared with the parent value; with no TOFIELD, only the
                                    ' schema is exported.
                                    Dim aoiP2FltField As ApField = OutputSubApLayer.Fields.GetApFieldByTagName("TOFIELD")
                                    If Not aoiP2FltField Is Nothing Then
                                        Dim aoiP2QueryFltr As IQueryFilter = New QueryFilter
                                        ' Example: TOFIELD column "HydroID" and parent value 42
                                        ' give the filter "HydroID=42", and a null parent value
                                        ' gives "HydroID is Null". The value is inserted into the
                                        ' filter without quotes.
                                        If Not IsDBNull(row.Value(OutPutMainFieldIndex)) Then
                                            aoiP2QueryFltr.WhereClause = aoiP2FltField.Name & "=" & row.Value(OutPutMainFieldIndex)
                                        Else
                                            aoiP2QueryFltr.WhereClause = aoiP2FltField.Name & " is Null"
                                        End If
                                        ' A non-recycling cursor is requested because each
                                        ' returned feature is kept and read again in the nested
                                        ' fourth-level loop below.
                                        aoiP2FeatureCursor = aoiP2ThirdFldsFC.Search(aoiP2QueryFltr, False)
                                        Dim aoiP2FeatureRow As IFeature = aoiP2FeatureCursor.NextFeature

                                        Do Until aoiP2FeatureRow Is Nothing
                                            bPointAddressDerive = ApConfigImpact.CopyRow2Table(copyoiP2ThirdPolygonClass, aoiP2FeatureRow, dMapFields, aoiFCMaptable)

                                            ' For each matching second-level row, fields of that
                                            ' layer that themselves link to layers lead one level
                                            ' deeper, to third-level layers or tables.
                                            For Each aoiP2FromThird As ApField In ClsOutputSubApLayer.Fields.Values
                                                If Not aoiP2FromThird.ApLayers Is Nothing Then
                                                    For Each OutputsubsubApLayer As ApLayer In aoiP2FromThird.ApLayers.Values
                                                        Dim aoiP2Fourth As IFeatureLayer
                                                        Dim copyoiP2FourtPolygonClass As IFeatureClass
                                                        Dim copyoiP2FourtTable As ITable
                                                        Dim aoiP2FourtFix As ITable
                                                        Dim ClsOutputSubSubApLayer As ApLayer
                                                        Dim aoiP2FourthFldsFC As IFeatureClass = Nothing
                                                        Dim fieldIndex As Integer
                                                        ClsOutputSubSubApLayer = apLayers.GetApLayerByTagName(OutputsubsubApLayer.TagName)
                                                        aoiP2Fourth = ClsOutputSubSubApLayer.pLayer
                                                        ' A third-level entry may be a feature layer or a
                                                        ' standalone table; features are copied as a feature
                                                        ' class and tables through the table-copy helpers.
                                                        If Not aoiP2Fourth Is Nothing Then 'Fourth level has feature layer
                                                            aoiP2FourthFldsFC = aoiP2Fourth.FeatureClass
                                                            aoiP2FourtFix = aoiP2FourthFldsFC
                                                            ClsOutputSubSubApLayer.Fields.UpdateFieldsIndex(aoiP2FourthFldsFC)
                                                            If iExportType = 0 Then
                                                                copyoiP2FourtPolygonClass = ApConfigImpact.CopyFeatureClass2ShapeFile(aoiP2FourthFldsFC, aoiWorkspace, bPointAddressDerive, aoiFCMaptable, Nothing, dMapFields, , aoiName & "_", , aoiSpatialRef)
                                                            Else
                                                                copyoiP2FourtPolygonClass = ApConfigImpact.CopyFeatureClassRoot(aoiP2FourthFldsFC, aoiWorkspace, bPointAddressDerive, Nothing, dMapFields, , aoiSpatialRef)
                                                                aoiFCMaptable = Nothing
                                                            End If
                                                        Else
                                                            ' Table path: pTable is used in place of a layer; if
                                                            ' it is also Nothing, aoiP2FourtFix stays Nothing
                                                            ' and this link is skipped.
                                                            aoiP2FourtFix = ClsOutputSubSubApLayer.pTable
                                                            ClsOutputSubSubApLayer.Fields.UpdateFieldsIndex(aoiP2FourtFix)
                                                            If iExportType = 0 Then
                                                                copyoiP2FourtTable = ApConfigImpact.CopyTable2ShapeFileWks(aoiP2FourtFix, aoiWorkspace, bPointAddressDerive, aoiFCMaptable, Nothing, dMapFields, ClsOutputSubSubApLayer.Name, aoiName & "_", "")
                                                            Else
                                                                copyoiP2FourtTable = ApConfigImpact.CopyTableRoot(aoiP2FourtFix, aoiWorkspace, bPointAddressDerive, Nothing, dMapFields, ClsOutputSubSubApLayer.Name)
                                                                aoiFCMaptable = Nothing
                                                            End If
                                                        End If
                                                        If Not aoiP2FourtFix Is Nothing Then
                                                            'get from fields
                                                            Dim aoiP2FromFourtField As ApField = OutputsubsubApLayer.Fields.GetApFieldByTagName("TOFIELD")
                                                            If Not aoiP2FromFourtField Is Nothing Then
                                                                ' The parent value is read from the current
                                                                ' second-level row using the index of the linking
                                                                ' field in the resolved second-level layer.
                                                                fieldIndex = aoiP2ThirdApLayer.Fields.GetApFieldByTagName(aoiP2FromThird.TagName).index
                                                                Dim QueryFltr As IQueryFilter = New QueryFilter
                                                                If Not IsDBNull(aoiP2FeatureRow.Value(fieldIndex)) Then
                                                                    QueryFltr.WhereClause = aoiP2FromFourtField.Name & "=" & aoiP2FeatureRow.Value(fieldIndex)
                                                                Else
                                                                    QueryFltr.WhereClause = aoiP2FromFourtField.Name & " is Null"
                                                                End If

                                                                ' The search runs against the feature class or the
                                                                ' table, matching how the destination was created
                                                                ' above, and each cursor is released right after its
                                                                ' loop.
                                                                If Not aoiP2Fourth Is Nothing Then
                                                                    aoiP2FromFourtCursor = aoiP2FourthFldsFC.Search(QueryFltr, False)
                                                                    Dim aoiP2FromFourtRow As IFeature = aoiP2FromFourtCursor.NextFeature
                                                                    Do Until aoiP2FromFourtRow Is Nothing
                                                                        bPointAddressDerive = ApConfigImpact.CopyRow2Table(copyoiP2FourtPolygonClass, aoiP2FromFourtRow, dMapFields, aoiFCMaptable)
                                                                        aoiP2FromFourtRow = aoiP2FromFourtCursor.NextFeature
                                                                    Loop

                                                                    If Not aoiP2FromFourtCursor Is Nothing Then
                                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FromFourtCursor)
                                                                        aoiP2FromFourtCursor = Nothing
                                                                    End If
                                                                Else
                                                                    aoiP2FromFourtTableCursor = aoiP2FourtFix.Search(QueryFltr, False)
                                                                    Dim aoiP2FromFourtRow As IRow = aoiP2FromFourtTableCursor.NextRow
                                                                    Do Until aoiP2FromFourtRow Is Nothing
                                                                        bPointAddressDerive = ApConfigImpact.CopyRow2Table(copyoiP2FourtTable, aoiP2FromFourtRow, dMapFields, aoiFCMaptable)
                                                                        aoiP2FromFourtRow = aoiP2FromFourtTableCursor.NextRow
                                                                    Loop

                                                                    If Not aoiP2FromFourtTableCursor Is Nothing Then
                                                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FromFourtTableCursor)
                                                                        aoiP2FromFourtTableCursor = Nothing
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next

                                                End If
                                            Next
                                            aoiP2FeatureRow = aoiP2FeatureCursor.NextFeature
                                        Loop
                                        If Not aoiP2FeatureCursor Is Nothing Then
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FeatureCursor)
                                            aoiP2FeatureCursor = Nothing
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' When the selection helper reports resel as False, the saved selection set is
                    ' reapplied to the key layer through ReAssignSelectionSet.
                    If resel = False Then
                        ReAssignSelectionSet(m_map, aoiFeatlayer, aoiselSet)
                    End If
                    msg = "Export Analysis Data successfully completed!"

                End If
            End If

        Catch ex As Exception
            ' If an edit session begun during the export is open when an error occurs, the pending
            ' operation is closed and the edits are discarded (StopEditing(False) does not save).
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)

            End If

            ' The full exception text, including the stack trace, becomes the return value, and
            ' ExportDataWp shows it like a normal result message.
            msg = ex.ToString()

        Finally
            ' Each COM object still held is released here, so workspaces and cursors are let go on
            ' success, on an early return and after an error alike.
            If Not AOIfeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(AOIfeatCur)
                AOIfeatCur = Nothing
            End If
            If Not workspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspace)
                workspace = Nothing
            End If
            If Not aoiWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiWorkspace)
                aoiWorkspace = Nothing
            End If
            If Not aoiP2FeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FeatureCursor)
                aoiP2FeatureCursor = Nothing
            End If
            If Not aoiP2FromFourtTableCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FromFourtTableCursor)
                aoiP2FromFourtTableCursor = Nothing
            End If
            If Not aoiP2FromFourtCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aoiP2FromFourtCursor)
                aoiP2FromFourtCursor = Nothing
            End If
            If Not FeatCls Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(FeatCls)
                FeatCls = Nothing
            End If

        End Try

        Return msg

    End Function

End Class
