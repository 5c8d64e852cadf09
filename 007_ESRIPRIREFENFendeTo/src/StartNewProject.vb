' Runs a command that starts defining a new project. On click it checks that the document is
' saved, that the configuration loads and that the Spatial Analyst license is available, then
' reconciles the stored main view name with the active map. StartNewProjectWp defines the
' ProjectArea and ProjectPoint temporary layers with their fields, resolves them through
' GetApLayersByCollection against the current map view's configuration, and sets their renderers.
' OnClick then assigns a domain to the point layer's HYELEMTYPE field and shows frmStartNewProject
' modally with both layers. On OK it saves the inside choice and lists the next steps.
' StartNewProjectWp reads m_map, so OnClick must set m_map before calling it.
Imports System.Collections.Hashtable
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Datasourcesfile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SpatialAnalyst


''' <summary>
''' COM-visible command class; the three GUID constants below identify it to COM, so changing them
''' breaks existing registrations.
''' </summary>
<ComClass(StartNewProject.ClassId, StartNewProject.InterfaceId, StartNewProject.EventsId)> _
Public NotInheritable Class StartNewProject
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "7241306A-CAF4-4A05-B52E-97C70F129A10"
    Public Const InterfaceId As String = "A60B805D-6A1D-4743-8CE9-8199CFFA0C6B"
    Public Const EventsId As String = "5656EFB4-3CBB-4E9A-BFD6-2728E1BD78FC"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called at COM registration to add the class to the ArcMap commands category under the given
    ''' registry key; Unreg removes it.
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

#Region "Local Variables "
    ''' <summary>
    ''' m_doc and m_map are refreshed at the start of every OnClick; m_helpTopic is set once in
    ''' OnCreate.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_helpTopic As String
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Fills the BaseCommand display fields and loads the configuration so the help file name is
    ''' known before the first click. For a category "Tools", m_name becomes "Tools_Start New
    ''' Project ", keeping the caption's trailing space.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Start New Project "
        m_message = "Start a new project"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName

        ' Reads the help topic stored for "StartNewProject" under the config node; when it is
        ' empty the caption is used instead.
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "StartNewProject", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_Topic), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Dim apl As ApLayer
        Dim apl1 As ApLayer
        Dim prjLayers As ApLayers = Nothing
        Dim ex As String
        Try
            ' The focus map is read on each click because the user can switch the active map
            ' between clicks.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ex = ""
            ' The checks run in order (saved document, configuration, license), and each one stops
            ' the command with its own message.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                ex = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(ex, MsgBoxStyle.Information, m_caption)
                Return
            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                ex = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(ex, MsgBoxStyle.Information, m_caption)
                Return
            End If
            ' CheckSpatialAnalystLicense writes any problem into ex; an empty ex means the command
            ' can continue.
            RasterHelper.CheckSpatialAnalystLicense(ex)
            If ex <> "" Then
                MsgBox(ex, MsgBoxStyle.Information, m_caption)
                Return
            End If
            Dim mainMapName As String
            Dim locMessage As Integer
            ' On the first run the active map is stored as the main view. If a different main view
            ' is already stored, the user either adopts the active map or cancels, which leaves
            ' the configuration unchanged.
            mainMapName = ApConfigWork.apProgMgr.GetElementName(m_map)
            If HMSConfig.MainProjectViewName = "" Then
                ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "MainViewName", mainMapName, "")
                HMSConfig.MainProjectViewName = mainMapName
            ElseIf HMSConfig.MainProjectViewName <> mainMapName Then
                locMessage = MsgBox("Main View '" & HMSConfig.MainProjectViewName & "' is not the active map." & vbCrLf & _
                          "Would you like to use active map '" & mainMapName & "' as Main View?", _
                          MsgBoxStyle.YesNo)
                If locMessage = MsgBoxResult.Yes Then
                    ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "MainViewName", mainMapName, "")
                    HMSConfig.MainProjectViewName = mainMapName
                Else
                    Return
                End If
            End If
            ' Closes a form left open by an earlier click so the shared field refers to only one
            ' form.
            If Not HMSNewProjectForms.newProjectForm Is Nothing Then HMSNewProjectForms.newProjectForm.Close()
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' On success ex comes back empty. The value "20000" ends the command without a message
            ' box; any other text is shown.
            StartNewProjectWp(prjLayers, ex)
            If ex <> "" Then
                If ex <> CStr(20000) Then
                    MsgBox(ex, MsgBoxStyle.Information, m_caption)
                End If
                Return
            End If
            ' These tag names must match the ones StartNewProjectWp gave the layers.
            apl = prjLayers.GetApLayerByTagName("ProjectArea")
            apl1 = prjLayers.GetApLayerByTagName("ProjectPoint")
            Dim gp As IGeoProcessor
            gp = New GeoProcessor
            Dim field As ApField
            ' AssignDomainToField_management takes the layer, the field name and the domain name
            ' in that order; here it runs on the ProjectPoint layer's HYELEMTYPE field.
            field = apl1.Fields.GetApFieldByTagName("HYELEMTYPE")
            Dim ap1 As IVariantArray
            ap1 = New VarArray
            ap1.Add(apl1.pLayer)
            ap1.Add(field.Name)
            ap1.Add(field.DomainName)
            gp.Execute("AssignDomainToField_management", ap1, Nothing)
            Dim layerCol As Hashtable
            ' The form receives both layers keyed by their tag names.
            layerCol = New Hashtable
            layerCol.Add("ProjectArea", apl)
            layerCol.Add("ProjectPoint", apl1)
            ''Show the new project form
            Dim frmStartNewProject As New frmStartNewProject(m_app, layerCol)
            ' The form is stored in the shared field before ShowDialog. The field is checked again
            ' after the dialog returns because it is shared and may have been cleared.
            HMSNewProjectForms.newProjectForm = frmStartNewProject
            HMSNewProjectForms.newProjectForm.ShowDialog()
            If HMSNewProjectForms.newProjectForm Is Nothing Then Exit Sub
            ' If m_ok is False the dialog was not confirmed, so the shared reference is cleared
            ' and nothing is saved.
            If Not HMSNewProjectForms.newProjectForm.m_ok Then
                HMSNewProjectForms.newProjectForm = Nothing
                Exit Sub
            End If
            Dim locInside As Integer
            ' InsideMain is saved as "1" when rdoInside is checked and "0" otherwise.
            If HMSNewProjectForms.newProjectForm.rdoInside.Checked = True Then
                locInside = 1
            Else
                locInside = 0
            End If
            ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "InsideMain", CStr(locInside), "")
            Dim prjMessage As String
            ' The success message uses the project name currently shown in the form's combo box.
            prjMessage = "Project " & HMSNewProjectForms.newProjectForm.cboProjectName.Text & " has been successfully defined."
            prjMessage = prjMessage & vbCrLf
            prjMessage = prjMessage & vbCrLf & "Next steps:"
            prjMessage = prjMessage & vbCrLf & "1. Run 'Add Project Points' to define the outlet/inlet points."
            prjMessage = prjMessage & vbCrLf & "2. Run 'Generate Project' to create the project."
            ApConfigG.ShowMessage(prjMessage, m_caption, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
        Catch ex1 As Exception
            ' The "20000" value is also silent when it arrives as an exception message; the
            ' comparison ignores case.
            If StrComp(ex1.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex1.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

#End Region


#Region "Private Functions"

    ''' <summary>
    ''' Defines the two project layers and resolves them against the configuration. The results come
    ''' back through the ByRef parameters: prjLayers holds the resolved layers, and exMessage is
    ''' non-empty on any failure or cancellation.
    ''' </summary>
    Private Function StartNewProjectWp( _
      ByRef prjLayers As ApLayers, _
      ByRef exMessage As String _
      ) As Integer
        Dim locCol As dCollection
        Dim retCol As dCollection
        Dim apErr As ApError
        Dim apl As ApLayer
        Dim apFlds As ApFields
        Dim apFld As ApField
        Dim ApEnvNode As Xml.XmlNode
        Dim hmsF As HMSFunctions
        Dim flayer As IFeatureLayer
        Dim locError As Integer
        Try
            prjLayers = New ApLayers
            'Define Select Project output layers
            apl = prjLayers.Create("ProjectArea", False, ApLayer.ApLayerType.FeatureClassType, ApLayer.ApLayerCreation.NewTempLayer)
            apFlds = apl.Fields
            apFld = apFlds.Create("HYDROID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("NAME", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("METADATA", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ISDONE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apl.Fields = apFlds
            prjLayers.Add(apl, apl.TagName)
            ' ProjectPoint gets its own field set. Its HYELEMTYPE field later receives a domain in
            ' OnClick.
            apl = prjLayers.Create("ProjectPoint", False, ApLayer.ApLayerType.FeatureClassType, ApLayer.ApLayerCreation.NewTempLayer)
            apFlds = apl.Fields
            apFld = apFlds.Create("PROJECTID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("NAME", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("TYPE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ISDONE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ISINTERACTIVE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("HYELEMTYPE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apl.Fields = apFlds
            prjLayers.Add(apl, apl.TagName)
            ' locError is 0 only when layer nodes for both ProjectPoint and ProjectArea exist
            ' under this map view's entry; it is 1 if either is missing. ProjectArea is looked up
            ' only when ProjectPoint was found. The map name is inserted into the path, so a map
            ' named "Layers" matches MapView[@TagName='Layers'].
            locError = 0
            ApEnvNode = ApConfigWork.pApProgMgr.XMLMgr.GetNodeByName(HMSConfig.C_FrameworkConfigNodeName & "/" & ApConfig.ConfigNodeName("") & "/" & _
                           ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & m_map.Name & _
                           "']/" & ApConfigWork.K_LayersNode & "/" & ApConfigWork.K_LayerNode & "[@TagName='ProjectPoint']", Nothing)
            If ApEnvNode Is Nothing Then
                locError = 1
            Else
                ApEnvNode = ApConfigWork.pApProgMgr.XMLMgr.GetNodeByName(HMSConfig.C_FrameworkConfigNodeName & "/" & ApConfig.ConfigNodeName("") & "/" & _
                               ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & m_map.Name & _
                               "']/" & ApConfigWork.K_LayersNode & "/" & ApConfigWork.K_LayerNode & "[@TagName='ProjectArea']", Nothing)
                If ApEnvNode Is Nothing Then
                    locError = 1
                End If
            End If

            ' Each setting is stored under a key taken from the resource strings. The help entry
            ' trims the topic and turns spaces into underscores, so "Start New Project " becomes
            ' "...htm#Start_New_Project".
            locCol = New dCollection
            locCol.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Caption))
            locCol.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & _
                       Replace(Trim(m_helpTopic), " ", "_", , , CompareMethod.Binary), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.HTML_Help_File))
            locCol.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_Topic))
            locCol.Add(locError, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Error_Level))
            locCol.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Map_View))
            locCol.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.XML_Config_Node))
            retCol = ApConfigWork.apProgMgr.GetApLayersByCollection(prjLayers, locCol)
            ' A Nothing result from GetApLayersByCollection is reported as a cancelled operation.
            If retCol Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return 0
            End If
            ' In the returned collection, key "0" holds the resolved layers and key "1" holds an
            ' ApError when resolution failed.
            prjLayers = CType(retCol.GetValue(CStr(0)), ApLayers)
            ' No layers and no error sets exMessage to "20000", which ends the command quietly.
            If prjLayers Is Nothing Then
                apErr = CType(retCol.GetValue(CStr(1)), ApError)
                If apErr Is Nothing Then
                    'No operation. Not defined output
                    exMessage = CStr(20000)
                    Return 0
                Else
                    exMessage = apErr.Message
                    Return 0
                End If
            Else
                ' Renderers are applied by layer name. Any exception here is caught and ignored,
                ' so the resolved layers are still returned even when styling fails.
                Try
                apl = prjLayers.GetApLayerByName("ProjectPoint")
                hmsF = New HMSFunctions
                flayer = CType(apl.pLayer, IFeatureLayer)
                hmsF.setApLayerRenderer(flayer, "MainProjectPoint", Nothing, "")
                apl = prjLayers.GetApLayerByName("ProjectArea")
                flayer = CType(apl.pLayer, IFeatureLayer)
                hmsF.setApLayerRenderer(flayer, "ProjectArea", Nothing, "")
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Any other failure puts the full exception text, including the stack trace, into
            ' exMessage; OnClick then shows it to the user.
            exMessage = ex.ToString
        Finally
            ApEnvNode = Nothing
        End Try

    End Function

#End Region

End Class
