' Adds an ArcMap command that exports one selected feature of a configured key layer, together
' with its related child and grandchild records, into a new shapefile folder or personal
' geodatabase. OnCreate loads the tool configuration. OnClick asks the user for an export type and
' resolves that type's layer tree from the configuration into m_ApLayers. ExportDataWp then maps
' those layers to map layers and calls ExportDataWk, which copies the schemas and the matching
' rows level by level. OnClick must run before the export methods, because it sets m_map and
' m_ApLayers, which they use.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.AHMapExporter

''' <summary>
''' The Guid on the class must stay equal to ClassId, so that the COM registration and the constant
''' name the same class.
''' </summary>
<Guid("3e90644e-445c-4895-9f33-2cf2a609fdd4"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class AHExportData
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs identify the class and its interfaces to COM; changing them breaks any
    ''' existing registration of the command.
    ''' </summary>
    Public Const ClassId As String = "3e90644e-445c-4895-9f33-2cf2a609fdd4"
    Public Const InterfaceId As String = "fcfcb561-30a8-49bc-aa8f-a3d2dc9a3647"
    Public Const EventsId As String = "145a96e9-10cd-4a1e-bec7-111dcfcae9b5"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration to place the command in the ArcMap commands category, so it can
    ''' be added to toolbars; Unreg removes it again.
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
    ''' Root layer tree of the chosen export type, read from configuration in OnClick. It is not
    ''' mapped to map layers; ExportDataWk reads tag names and the field-to-child-layer links from
    ''' it.
    ''' </summary>
    Private m_ApLayers As ApLayers
    ''' <summary>
    ''' Tag name of the export type. It starts as the configured ActiveNode default and is then
    ''' replaced by the user's choice in the dialog.
    ''' </summary>
    Private m_activeexportnode As String
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map captured in OnClick. ExportDataWp uses its name as a dialog title, and
    ''' ExportDataWk uses it to restore the selection.
    ''' </summary>
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
    Private m_activenode As String
    ''' <summary>
    ''' Sets the fixed caption, category, message, tooltip and name that ArcMap shows for the
    ''' command; any failure is reported in a message box rather than thrown.
    ''' </summary>
    Sub New()
        MyBase.New()

        Try
            m_caption = "Export Data"
            m_category = "ImpactAnalysis"
            m_message = "Export Data"
            m_toolTip = "Export Data"
            m_name = "Export Data"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Does work only when the hook is the ArcMap application. It loads the tool configuration
    ''' file, then fills in the help file and help topic that the base command exposes.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If TypeOf hook Is IMxApplication Then

                m_app = hook
                m_doc = m_app.Document
                ApHydro.ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApHydro.ApConfig.helpFileName
                m_helpTopic = "Export Data"
                'Build selected lyr help topic if exist
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                m_helpID = 256

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the command: it checks that the framework and the saved document exist, lets the user
    ''' pick an export type, loads that type's layer tree, and hands off to ExportDataWp. Each early
    ''' Return leaves the map untouched.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If
            'check to see whether the mxd is saved or not.   
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) Then
                Return
            End If

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursorClass
            Dim nodeExportType As Xml.XmlNode
            ' Looks up the ApExports parameter node of the ExportData function; the selection
            ' dialog lists the export types found under it.
            nodeExportType = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "ApExports", "", "")
            If nodeExportType Is Nothing Then
                MsgBox("ExportData node not defined under ApFunctions!")
                Return
            End If
            ' The ActiveNode attribute gives the export type that the dialog shows as selected at
            ' first.
            m_activeexportnode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(nodeExportType, "ActiveNode", Nothing)
            '1 show export type option to the user
            Dim frm As New frmSelectDataExport(nodeExportType, m_activeexportnode)
            frm.ShowDialog()
            If frm Is Nothing Then Return
            If frm.bCancel Then
                frm.Dispose()
                frm = Nothing
                Return
            End If
            ' The selected combo item is used directly as the tag name in the XPath lookup below.
            m_activeexportnode = frm.cboExportType.SelectedItem
            frm.Dispose()
            frm = Nothing
            'get the node based on the type selected
            nodeExportType = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "ApExports/ApExport[@TagName='" & m_activeexportnode & "']/ApLayers", "", "")
            If Not nodeExportType Is Nothing Then
                m_ApLayers = ApConfigWork.apProgMgr.GetApLayers(nodeExportType, "TagName")
            Else
                MsgBox("ExportData node not defined under ApFunctions!")
                Return
            End If

            ' Passing 0 means the result message of the export is shown to the user.
            ExportDataWp(0)

        Catch ex As Exception
            ' StrComp returns 0 only when the texts are equal, ignoring case. So an exception
            ' whose message is exactly 20000 is dropped silently, and any other message is shown.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The command is never greyed out; the checks for a loaded framework, a saved document and a
    ''' selection happen only when it is clicked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Wrape function for exporting geographic data in the map for impact analysis 
    ''' </summary>
    ''' <param name="silent"></param>
    ''' <remarks></remarks>
    Private Sub ExportDataWp(ByVal silent As Integer)
        ' Gathers every configured layer into one flat collection, has the framework map each one
        ' to a layer in the map, and passes the result to ExportDataWk. Errors are shown in a
        ' message box instead of being thrown to OnClick.
        Dim strErr As String
        Dim apLayers As ApLayers
        Dim retDictionary As dCollection
        Dim ap As ApLayer
        Try
            apLayers = New ApLayers
            ' Flattens three levels: root layers, the layers hung under their fields, and the
            ' layers under those child layers' fields. Each one is marked as input, so the
            ' framework resolves all of them in a single pass.
            For Each ap In m_ApLayers.Values
                ap.ForInput = True
                apLayers.Add(ap, ap.TagName)
                For Each apfield In ap.Fields.Values
                    If Not apfield.ApLayers Is Nothing Then
                        For Each apChildlayer In apfield.ApLayers.Values
                            apChildlayer.ForInput = True
                            apLayers.Add(apChildlayer, apChildlayer.TagName)

                            For Each apChildField In apChildlayer.Fields.Values
                                If Not apChildField.ApLayers Is Nothing Then
                                    For Each apchildfieldlayer In apChildField.ApLayers.Values
                                        apchildfieldlayer.ForInput = True
                                        apLayers.Add(apchildfieldlayer, apchildfieldlayer.TagName)
                                    Next
                                End If
                            Next

                        Next
                    End If
                Next
            Next
            ' Each entry is stored under a resource-string key, so the framework can read the
            ' dialog caption, help file, help topic, title and config file by key.
            retDictionary = New dCollection
            retDictionary.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyCaption))
            retDictionary.Add(ApHydro.ApConfig.AppPath + ApHydro.ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyHelpFile))
            retDictionary.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyHelpTopic))
            ' Limits the number of features allowed on the input layers to 1, which matches
            ' ExportDataWk's rule of exactly one selected feature.
            retDictionary.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyNumberOfFeaturesAllowed))
            retDictionary.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyTitle))
            retDictionary.Add(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ap_KeyXMLFile))
            ' The returned collection holds the resolved layers at position 0 and an error object
            ' at position 1. A Nothing result means the lookup failed as a whole.
            retDictionary = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, retDictionary)
            If retDictionary Is Nothing Then
                strErr = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(strErr)
            End If
            ' When no layers come back, an error whose message is 20000 ends the export quietly;
            ' any other error is rethrown with its own text in front of the generic message.
            apLayers = retDictionary.GetValue(0)
            If apLayers Is Nothing Then
                Dim apErr As ApError = retDictionary.GetValue(1)
                If Not apErr Is Nothing Then
                    strErr = "Problem with input themes.  Operation cancelled!"
                    If apErr.Message <> CStr(20000) Then
                        strErr = apErr.ToString() & " " & strErr
                        Throw New ApplicationException(strErr)
                    End If
                End If
            Else
                If apLayers.Count = 0 Then
                    strErr = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(strErr)
                End If
                ' ExportDataWk returns Nothing when it exits early after showing its own message.
                ' In VB, Nothing compares equal to the empty string, so no second message box
                ' appears.
                Dim strMesg As String = ExportDataWk(apLayers, Caption)
                If strMesg <> "" Then
                    If silent = 0 Then
                        MsgBox(strMesg, MsgBoxStyle.Information, Caption)
                    End If
                End If
            End If


        Catch ex As Exception
            ' Every failure in this method, including the ones thrown above, ends here as an
            ' information message.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
        End Try
    End Sub
    ''' <summary>
    ''' Export geograhic data in the map for impact analysis 
    ''' </summary>
    ''' <param name="apLayers"></param>
    ''' <param name="title"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ExportDataWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        ' Exports the one selected key feature and walks the configured tree. For each field of
        ' the key layer that has child layers, it copies the child features whose TOFIELD matches
        ' that field's value. For each such child, it then copies the grandchild rows whose
        ' TOFIELD matches the child's field. It returns a message for the caller to show, the
        ' exception text on failure, or Nothing or "" when it stops after telling the user itself.
        Dim selectedFeature As IFeature
        Dim FeatureClass As IFeatureClass
        Dim o As String
        Dim SelectionFeatureLayer As IFeatureLayer
        Dim FeatureCursor As IFeatureCursor
        Dim SelectionSet As ISelectionSet
        Dim blnIsSelectionEmpty As Boolean
        Dim arhydroDefaultDB As IWorkspace
        Dim count As Long
        Dim exportWorkspace As IWorkspace
        Dim FClist As IFeatureCursor
        Dim childChildInterationFacilityRowCursor As ICursor
        Dim exportFields As ApFields
        Dim ChildInteractionFacilitySequenceFeatureClass_New As IFeatureClass
        Dim ChildInteractionFacilitySequenceTable As ITable
        Dim blnWasEditing As Boolean = False

        Try
            ' Records whether an edit session was already open, so the error handler stops only a
            ' session that began during this export.
            If Not ApConfigWork.Editor Is Nothing Then
                blnWasEditing = (ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)
            End If
            Dim selectedApLayer As ApLayer
            Dim apLayer As ApLayer
            Dim nameFieldIndex As String

            Dim apField3 As ApField

            Dim selectedLayerTagName As String

            ' The key layer tag is taken only when the root tree holds exactly one layer; its
            ' resolved counterpart is then looked up in the flattened collection.
            If m_ApLayers.Count = 1 Then
                For Each Layer As ApLayer In m_ApLayers.Values
                    selectedLayerTagName = Layer.TagName
                Next
            End If
            selectedApLayer = apLayers.GetApLayerByTagName(selectedLayerTagName)
            SelectionFeatureLayer = CType(selectedApLayer.pLayer, IFeatureLayer)
            FeatureClass = SelectionFeatureLayer.FeatureClass
            ' Refreshes the field indexes of the configured fields against the real feature class.
            ' The name lookup and SearchFieldIndex below rely on these indexes.
            selectedApLayer.Fields.UpdateFieldsIndex(FeatureClass)

            'find the name field index
            Dim apnamefield As ApField
            apnamefield = selectedApLayer.Fields.GetApFieldByTagName("NAME")

            ' A configured NAME field takes priority; without one, the class is searched for a
            ' field literally named NAME.
            If apnamefield Is Nothing Then
                nameFieldIndex = FeatureClass.FindField("NAME")
            Else
                nameFieldIndex = apnamefield.index
            End If

            ' A negative index means the field is missing. Exit Function then returns Nothing as
            ' the result.
            If CDbl(nameFieldIndex) < 0 Then 'the name field is not found
                MsgBox("Name field not found in key layer " & selectedApLayer.Name & ".", MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If

            Dim reason As String
            ' The helper returns a non-empty reason on failure. Otherwise it fills the cursor, the
            ' count, the selection set and whether the selection was empty.
            reason = ApHydro.ApConfig.GetSelectionFeatureLayer(SelectionFeatureLayer, FeatureCursor, count, SelectionSet, blnIsSelectionEmpty)
            If reason <> "" Then
                Return "Could not get the selection set for " & selectedApLayer.Name & "."
            End If
            ' Exactly one selected feature is required, because the output names and all child
            ' queries come from that single feature.
            If count <> 1 Then
                Dim response As Long
                response = MsgBox("You must select one and only one feature to process from " & selectedApLayer.Name & "." _
                       & vbCrLf & "Please select one feature and rerun the function.", MsgBoxStyle.OkOnly, m_caption)
                Return ""
            End If
            Dim frmExportData As New frmExportData
            Dim exportfolder As String = ""
            exportfolder = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "ExportDir", "", "")
            Dim savedOutputType As String = ""
            savedOutputType = ApConfigWork.apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "OutputType", "", "")
            ' Only a stored value of 0 or 1 is applied to the output type list. Any other value,
            ' or text that is not a number, leaves the form's own default.
            If IsNumeric(savedOutputType) Then
                If CInt(savedOutputType) = 0 Or CInt(savedOutputType) = 1 Then
                    frmExportData.cboExportType.SelectedIndex = CInt(savedOutputType)
                End If
            End If
            frmExportData.txtOutputPath.Text = exportfolder
            Dim gs As IGeoDataset = FeatureClass
            ' The form starts with the key class's spatial reference. The reference read back from
            ' the form is passed to every copy below.
            frmExportData.m_SpatialRef = gs.SpatialReference
            If Not gs.SpatialReference Is Nothing Then frmExportData.txtSpatialRef.Text = gs.SpatialReference.Name
            frmExportData.ShowDialog()
            If frmExportData Is Nothing Then Exit Function
            If frmExportData.bCancel Then
                frmExportData.Dispose()
                Exit Function
            End If
            ' The folder and the output type are saved to configuration right away, so the next
            ' run suggests the same choices.
            exportfolder = frmExportData.txtOutputPath.Text

            ApConfigWork.apProgMgr.SetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "ExportDir", exportfolder, "")
            Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference = frmExportData.m_SpatialRef
            Dim OutputType As Integer
            ' Index 0 produces shapefiles in the folder; any other index produces a personal
            ' geodatabase file inside it.
            OutputType = frmExportData.cboExportType.SelectedIndex
            frmExportData.Dispose()
            ApConfigWork.apProgMgr.SetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ExportData", "OutputType", OutputType, "")


            ' Held only so that the Finally block can release it.
            arhydroDefaultDB = CType(FeatureClass, IDataset).Workspace
            selectedFeature = FeatureCursor.NextFeature
            If Not selectedFeature Is Nothing Then
                ' A null name leaves the prefix empty. For example, a feature named Site1 gives
                ' the prefix Site1_ followed by the report timestamp, while a null name gives just
                ' _ followed by the timestamp.
                If Not IsDBNull(selectedFeature.Value(nameFieldIndex)) Then
                    o = selectedFeature.Value(nameFieldIndex)
                End If
            Else
                MsgBox("No selected feature found in feature class " & FeatureClass.AliasName & ".", MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If
            Dim dnow As DateTime = Now()
            Dim timeinmilliseconds As Boolean = True
            Dim iyear As Integer = 0
            Dim imonth As Integer = 0
            Dim iday As Integer = 0
            Dim ihour As Integer = 0
            Dim iminute As Integer = 0
            Dim isec As Integer = 0
            Dim imillsec As Integer = 0
            Dim sreportdate As String
            ' The helper formats the current time as report text, in milliseconds because the flag
            ' is set. The timestamp keeps repeated exports of the same feature apart.
            sreportdate = ApConfigImpact.getReportDateTimeAsString(dnow, timeinmilliseconds, iyear, imonth, iday, ihour, iminute, isec, imillsec)
            o = o & "_" & sreportdate

            'creating export workspace and layers
            Dim exportFeatureClass As IFeatureClass
            Dim outputFieldMappingCollection As Hashtable
            Dim blnNewWorkspace As Boolean
            ' The geodatabase is named after the prefix, for example Site1_<timestamp>.mdb in the
            ' chosen folder.
            If OutputType = 0 Then
                exportWorkspace = ApConfigImpact.CreateShapeWorkspace(exportfolder)
            Else
                exportWorkspace = ApConfigWork.apProgMgr.pUtils.CreateMDBWorkSpace(o & ".mdb", blnNewWorkspace, exportfolder)
                'make sure the workspace is an instance of editable workspace
                Dim pEditableWorkspace As IWorkspaceEdit
                pEditableWorkspace = exportWorkspace
            End If
            If OutputType = 0 Then
                ' Shapefile output creates a copy of the key class's schema whose names start with
                ' the prefix and an underscore, and it fills the field mapping that later row
                ' copies use. Geodatabase output needs no mapping, so that mapping is cleared.
                exportFeatureClass = ApConfigImpact.CopyFeatureClass2ShapeFile(FeatureClass, exportWorkspace, blnNewWorkspace, outputFieldMappingCollection, Nothing, exportFields, "Shape", o & "_", "", sr)
            Else
                exportFeatureClass = ApConfigImpact.CopyFeatureClassRoot(FeatureClass, exportWorkspace, blnNewWorkspace, Nothing, exportFields, Nothing, sr)
                outputFieldMappingCollection = Nothing
            End If
            ' The selected feature has already been read, so its cursor is released here; the
            ' Finally block skips it because it is now Nothing.
            If Not FeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(FeatureCursor)
                FeatureCursor = Nothing
            End If
            'copy the selected feature to the new feature classes
            blnNewWorkspace = ApConfigImpact.CopyRow2Table(exportFeatureClass, selectedFeature, exportFields, outputFieldMappingCollection)
            'go through all layers
            apLayer = m_ApLayers.GetApLayerByTagName(selectedLayerTagName)
            ' The walk uses the unmapped root tree to find which fields carry child layers, while
            ' field indexes and map layers come from the mapped collection.
            For Each apField3 In apLayer.Fields.Values
                Dim SearchFieldIndex As Integer
                ' SearchFieldIndex is the position of this field in the key class. Its value in
                ' the selected feature links the feature to the child records.
                SearchFieldIndex = selectedApLayer.Fields.GetApFieldByTagName(apField3.TagName).index
                If Not apField3.ApLayers Is Nothing Then
                    'go through each sublayer for one data layer
                    For Each childapLayer1 In apField3.ApLayers.Values

                        Dim childInteractionFacilityApField As ApLayer = apField3.ApLayers.GetApLayerByTagName(childapLayer1.TagName)
                        Dim childSelectionFeatureLayer As IFeatureLayer = apLayers.GetApLayerByTagName(childapLayer1.TagName).pLayer
                        If Not childSelectionFeatureLayer Is Nothing Then
                            ' A child layer that has no map layer is skipped. Otherwise the child
                            ' class schema is copied with the same prefix and output type as the
                            ' key class.
                            Dim childSelectionFeatureClass As IFeatureClass = childSelectionFeatureLayer.FeatureClass

                            Dim childExportFeatureClass As IFeatureClass
                            If OutputType = 0 Then
                                childExportFeatureClass = ApConfigImpact.CopyFeatureClass2ShapeFile(childSelectionFeatureClass, exportWorkspace, blnNewWorkspace, outputFieldMappingCollection, Nothing, exportFields, "Shape", o & "_", "", sr)
                            Else
                                childExportFeatureClass = ApConfigImpact.CopyFeatureClassRoot(childSelectionFeatureClass, exportWorkspace, blnNewWorkspace, Nothing, exportFields, Nothing, sr)
                                outputFieldMappingCollection = Nothing
                            End If
                            Dim toFieldInChildLayer As ApField
                            toFieldInChildLayer = childapLayer1.Fields.GetApFieldByTagName("TOFIELD")
                            If Not toFieldInChildLayer Is Nothing Then
                                Dim q1 As IQueryFilter
                                q1 = New QueryFilter
                                ' The link value is joined into the query without quotes. For
                                ' example, a TOFIELD named PARENTID and a key value of 42 give
                                ' PARENTID=42, and a null value gives PARENTID is Null.
                                If Not IsDBNull(selectedFeature.Value(SearchFieldIndex)) Then
                                    q1.WhereClause = toFieldInChildLayer.Name & "=" & selectedFeature.Value(SearchFieldIndex)
                                Else
                                    q1.WhereClause = toFieldInChildLayer.Name & " is Null"
                                End If
                                FClist = childSelectionFeatureClass.Search(q1, False)
                                Dim childFC As IFeature
                                childFC = FClist.NextFeature
                                While Not childFC Is Nothing
                                    ' Each matching child feature is copied; after that, its own
                                    ' linked grandchild records are exported.
                                    blnNewWorkspace = ApConfigImpact.CopyRow2Table(childExportFeatureClass, childFC, exportFields, outputFieldMappingCollection)
                                    ' This inner walk runs once for every matching child feature.
                                    ' It uses the child layer's configured fields to find the
                                    ' grandchild layers.
                                    For Each apField4 In childInteractionFacilityApField.Fields.Values

                                        If Not apField4.ApLayers Is Nothing Then
                                            For Each apLayerField4ApLayer In apField4.ApLayers.Values
                                                Dim childChildInterationFacilitySelectionTable As IFeatureClass = Nothing
                                                Dim selectedChildChildLayer As ApLayer
                                                selectedChildChildLayer = apLayers.GetApLayerByTagName(apLayerField4ApLayer.TagName)
                                                Dim selectedChildChildFeatureLayer As IFeatureLayer = selectedChildChildLayer.pLayer
                                                Dim selectedChildChildTable As ITable
                                                ' A grandchild that has a map layer is handled as a
                                                ' feature class. Otherwise it is handled as a
                                                ' standalone table and copied under its configured
                                                ' name.
                                                If Not selectedChildChildFeatureLayer Is Nothing Then
                                                    childChildInterationFacilitySelectionTable = selectedChildChildFeatureLayer.FeatureClass
                                                    selectedChildChildTable = childChildInterationFacilitySelectionTable

                                                    selectedChildChildLayer.Fields.UpdateFieldsIndex(childChildInterationFacilitySelectionTable)
                                                    If OutputType = 0 Then
                                                        ChildInteractionFacilitySequenceFeatureClass_New = ApConfigImpact.CopyFeatureClass2ShapeFile(childChildInterationFacilitySelectionTable, exportWorkspace, blnNewWorkspace, outputFieldMappingCollection, Nothing, exportFields, "Shape", o & "_", "", sr)
                                                    Else
                                                        ChildInteractionFacilitySequenceFeatureClass_New = ApConfigImpact.CopyFeatureClassRoot(childChildInterationFacilitySelectionTable, exportWorkspace, blnNewWorkspace, Nothing, exportFields, Nothing, sr)
                                                        outputFieldMappingCollection = Nothing
                                                    End If
                                                Else
                                                    selectedChildChildTable = selectedChildChildLayer.pTable
                                                    selectedChildChildLayer.Fields.UpdateFieldsIndex(selectedChildChildTable)
                                                    If OutputType = 0 Then
                                                        ChildInteractionFacilitySequenceTable = ApConfigImpact.CopyTable2ShapeFileWks(selectedChildChildTable, exportWorkspace, blnNewWorkspace, outputFieldMappingCollection, Nothing, exportFields, selectedChildChildLayer.Name, o, "")
                                                    Else
                                                        ChildInteractionFacilitySequenceTable = ApConfigImpact.CopyTableRoot(selectedChildChildTable, exportWorkspace, blnNewWorkspace, Nothing, exportFields, selectedChildChildLayer.Name)
                                                        outputFieldMappingCollection = Nothing
                                                    End If
                                                End If
                                                If Not selectedChildChildTable Is Nothing Then

                                                    Dim toFieldInChildChildLayer As ApField
                                                    toFieldInChildChildLayer = apLayerField4ApLayer.Fields.GetApFieldByTagName("TOFIELD")
                                                    If Not toFieldInChildChildLayer Is Nothing Then
                                                        Dim childInteractionFacilityFieldApFieldIndex As Integer
                                                        ' The link index is read from the mapped child
                                                        ' layer, because childFC comes from that layer's
                                                        ' feature class.
                                                        childInteractionFacilityFieldApFieldIndex = apLayers.GetApLayerByTagName(childapLayer1.TagName).Fields.GetApFieldByTagName(apField4.TagName).index
                                                        q1 = New QueryFilter
                                                        If Not IsDBNull(childFC.Value(childInteractionFacilityFieldApFieldIndex)) Then
                                                            q1.WhereClause = toFieldInChildChildLayer.Name & "=" & childFC.Value(childInteractionFacilityFieldApFieldIndex)
                                                        Else
                                                            q1.WhereClause = toFieldInChildChildLayer.Name & " is Null"
                                                        End If
                                                        ' Feature layers are read through a feature cursor
                                                        ' and tables through a row cursor; each cursor is
                                                        ' released as soon as its loop ends.
                                                        If Not selectedChildChildFeatureLayer Is Nothing Then

                                                            Dim childChildInterationFacilitySelection As IFeatureCursor
                                                            childChildInterationFacilitySelection = childChildInterationFacilitySelectionTable.Search(q1, False)
                                                            Dim childChilInterationFacilityFC As IFeature
                                                            childChilInterationFacilityFC = childChildInterationFacilitySelection.NextFeature
                                                            While Not childChilInterationFacilityFC Is Nothing

                                                                blnNewWorkspace = ApConfigImpact.CopyRow2Table(ChildInteractionFacilitySequenceFeatureClass_New, childChilInterationFacilityFC, exportFields, outputFieldMappingCollection)

                                                                childChilInterationFacilityFC = childChildInterationFacilitySelection.NextFeature
                                                            End While
                                                            If Not childChildInterationFacilitySelection Is Nothing Then
                                                                Marshal.ReleaseComObject(childChildInterationFacilitySelection)
                                                                childChildInterationFacilitySelection = Nothing
                                                            End If
                                                        Else
                                                            childChildInterationFacilityRowCursor = selectedChildChildTable.Search(q1, False)

                                                            Dim childChilInterationFacilityRow As IRow
                                                            childChilInterationFacilityRow = childChildInterationFacilityRowCursor.NextRow
                                                            While Not childChilInterationFacilityRow Is Nothing

                                                                blnNewWorkspace = ApConfigImpact.CopyRow2Table(ChildInteractionFacilitySequenceTable, childChilInterationFacilityRow, exportFields, outputFieldMappingCollection)

                                                                childChilInterationFacilityRow = childChildInterationFacilityRowCursor.NextRow
                                                            End While
                                                            If Not childChildInterationFacilityRowCursor Is Nothing Then
                                                                Marshal.ReleaseComObject(childChildInterationFacilityRowCursor)
                                                                childChildInterationFacilityRowCursor = Nothing
                                                            End If
                                                        End If

                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next

                                    childFC = FClist.NextFeature
                                End While
                                If Not FClist Is Nothing Then
                                    Marshal.ReleaseComObject(FClist)
                                    FClist = Nothing
                                End If
                            End If
                        End If

                    Next

                End If

            Next

            ' Restores the selection set that the selection helper captured, but only when one
            ' existed.
            If Not blnIsSelectionEmpty Then
                ApHydro.ApConfig.ReAssignSelectionSet(m_map, SelectionFeatureLayer, SelectionSet)

            End If
            Return "Export Data successfully completed!"
        Catch ex As Exception
            ' On failure, an edit session begun during the export is stopped and editing ends
            ' without saving edits.
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' The full exception text, with stack trace, is returned as the result message rather
            ' than thrown.
            Return ex.ToString
        Finally
            ' Releases the COM cursors, workspaces and the key feature class on every path;
            ' releasing right away frees their locks instead of waiting for garbage collection.
            If Not FeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(FeatureCursor)
                FeatureCursor = Nothing
            End If
            If Not arhydroDefaultDB Is Nothing Then
                Marshal.ReleaseComObject(arhydroDefaultDB)
                arhydroDefaultDB = Nothing
            End If
            If Not exportWorkspace Is Nothing Then
                Marshal.ReleaseComObject(exportWorkspace)
                exportWorkspace = Nothing
            End If
            If Not FClist Is Nothing Then
                Marshal.ReleaseComObject(FClist)
                FClist = Nothing
            End If
            If Not childChildInterationFacilityRowCursor Is Nothing Then
                Marshal.ReleaseComObject(childChildInterationFacilityRowCursor)
                childChildInterationFacilityRowCursor = Nothing
            End If
            If Not FeatureClass Is Nothing Then
                Marshal.ReleaseComObject(FeatureClass)
                FeatureClass = Nothing
            End If
        End Try

    End Function
End Class
