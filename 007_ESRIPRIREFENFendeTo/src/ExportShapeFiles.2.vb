' Adds an ArcMap command that copies the Subbasin and River feature classes of the focus map into
' shapefiles in the map's configured raster output folder. OnCreate keeps the application hook and
' resolves the help topic. OnClick checks that the document is saved and that the configuration
' loads, then hands off to ExportShapeFilesWp. That method asks the framework to resolve both
' layers, passing help details in a dictionary, and gives the resolved ApLayers to
' ExportShapeFilesWk. ExportShapeFilesWk runs the conversion tool once per layer behind a two-step
' progress dialog. The outcome travels back up through a ByRef message string, which OnClick
' shows.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' COM-visible ArcMap command; ComClass takes the class, interface and event GUIDs in that order,
''' and the ProgId is the name the host uses to create it.
''' </summary>
<ComClass("eb3ec6df-7c65-4712-bbde-430804e920f2", "ee5aa81a-9828-40f4-8b20-0af4356050f9", "5f9e3335-08e4-496e-af14-7acd40ff8f30"), ProgId("ESRI.PRIREFEN.FendeTo.ExportShapeFiles")> Public Class ExportShapeFiles
    Implements ESRI.ArcGIS.SystemUI.ICommand

#Region "Class Data and Instance"
    ''' <summary>
    ''' Application hook stored by OnCreate; OnClick reads the current document from it, so OnCreate
    ''' must have succeeded before a click.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' The document, focus map and active view are re-read on every click, so they reflect the map
    ''' in focus at that moment; the view is refreshed when the export ends.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_activeview As IActiveView
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_statusbar As IStatusBar
    Private m_hmsFunctions As New HMSFunctions
    Private m_utilsGen As New ApUtilsGen
    Private m_helpFile As String
    ''' <summary>
    ''' Help topic resolved in OnCreate and reused in the help URL, where its spaces become
    ''' underscores.
    ''' </summary>
    Private m_helpTopic As String
#End Region

    Public Sub New() 'instance constructor
        MyBase.New()
    End Sub

    '  *** Command objects override the properties below to supply information to the host customization environment.

#Region "Properties (Significant)"

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Background Shape File"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property
    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ' Always enabled; the saved-document and configuration checks run in OnClick instead,
            ' which reports problems in a message box.
            Return True
        End Get
    End Property
    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property
    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Background Shape File"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Background Shape File"
        End Get
    End Property

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Export Shape Files"
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Stores the hook as the application and resolves the help topic from the ExportShapeFiles
    ''' configuration entry. An empty topic falls back to the caption, so a missing entry yields
    ''' "Background Shape File". Exceptions are reported, not rethrown.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = CType(hook, IApplication)
            ' The return value is ignored here because OnClick calls initConfig again and stops if
            ' it fails.
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "ExportShapeFiles", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_Topic), "", "")
            m_helpTopic = CStr(IIf(m_helpTopic = "", Caption, m_helpTopic))
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Exports only when the document is saved and the configuration loads; either failure shows a
    ''' message and returns before any export starts.
    ''' </summary>
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            Dim errMessage As String = ""
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) = False Then
                errMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(errMessage, MsgBoxStyle.Information, Me.Caption)
                Exit Sub
            End If
            If ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") = False Then
                errMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(errMessage, MsgBoxStyle.Information, Me.Caption)
                Exit Sub
            End If
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ExportShapeFilesWp(errMessage)
            ' An empty message, or one equal to the text "20000", is not shown; every other
            ' outcome is displayed, including the success text from ExportShapeFilesWk.
            If errMessage <> "" AndAlso errMessage <> CStr(20000) Then
                MsgBox(errMessage, MsgBoxStyle.Information, Me.Caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.Caption)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the two layers through the framework and forwards them to the export. Failures are
    ''' reported through exMessage, except exceptions, which are shown here in their own message box
    ''' and leave exMessage unchanged.
    ''' </summary>
    Private Sub ExportShapeFilesWp(ByRef exMessage As String)
        Try
            Dim argApLayers As New ApLayers
            Dim layer As ApLayer
            ' Both layers are requested as existing feature layers and added under their tag
            ' names, so ExportShapeFilesWk can look them up by "Subbasin" and "River".
            layer = argApLayers.Create("Subbasin", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApExisting)
            argApLayers.Add(layer, layer.TagName)
            layer = argApLayers.Create("River", True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApExisting)
            argApLayers.Add(layer, layer.TagName)

            Dim argDictionary As New dCollection
            argDictionary.Add(Me.Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_File_Label))
            ' The help URL is built from the application path, the help file name, the manual page
            ' after "::/" and an anchor made from the topic; for example, topic "Background Shape
            ' File" gives the anchor "#Background_Shape_File".
            argDictionary.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_URL))
            argDictionary.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_Topic))
            argDictionary.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Select_Label_Base))
            argDictionary.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Map_Name_Label))
            argDictionary.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Config_Node_Name_Label))
            ' The returned dictionary replaces the request. Key "0" holds the resolved ApLayers;
            ' when that is Nothing, key "1" may hold an ApError. A Nothing dictionary means no
            ' definition was obtained.
            argDictionary = ApConfigWork.apProgMgr.GetApLayersByCollection(argApLayers, argDictionary)
            If argDictionary Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If
            argApLayers = CType(argDictionary.GetValue(CStr(0)), ApLayers)
            If argApLayers Is Nothing Then
                Dim argErrMessage As ApError = CType(argDictionary.GetValue(CStr(1)), ApError)
                ' If neither layers nor an error come back, exMessage keeps its incoming value and
                ' no export runs.
                If Not argErrMessage Is Nothing Then
                    exMessage = argErrMessage.Message
                End If
            Else
                ExportShapeFilesWk(argApLayers, exMessage)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ExportShapeFilesWp")
        End Try
    End Sub

    ''' <summary>
    ''' Exports Subbasin and then River with FeatureClassToFeatureClass_conversion. exMessage ends
    ''' as the success text when both runs stay below error severity; otherwise it holds the tool
    ''' messages of each failing run. On an exception, both exMessage and the return value hold the
    ''' exception text. Finally restores the geoprocessor setting, closes the progress UI, refreshes
    ''' the view and removes temporary files.
    ''' </summary>
    Public Function ExportShapeFilesWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim progressDialog2 As IProgressDialog2 = Nothing
        Dim stepProgressor As IStepProgressor = Nothing
        Dim GP As IGeoProcessor = Nothing
        Dim addOutputToMap As Boolean
        ' Set only once the geoprocessor exists and its original AddOutputsToMap value has been
        ' captured, so Finally never writes back a value that was not read.
        Dim addOutputSaved As Boolean = False

        Try
            Dim apLayerSb As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim apLayerRv As ApLayer = apLayers.GetApLayerByTagName("River")
            Dim outputLoc As String = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            ' Guarantees a trailing backslash: "C:\out" becomes "C:\out\", while "C:\out\" stays
            ' unchanged.
            outputLoc = CStr(IIf(Right$(outputLoc, 1) = "\", outputLoc, outputLoc & "\"))

            Dim vArray As IVariantArray = New VarArray
            ' The input path joins target location, dataset and layer name with backslashes; for
            ' example, location "C:\w.gdb", dataset "Layers" and name "Subbasin" give
            ' "C:\w.gdb\Layers\Subbasin". The output shapefile reuses the layer name.
            vArray.Add(apLayerSb.TargetLocation + "\" + apLayerSb.TargetDataset + "\" + apLayerSb.Name) 'input fc
            vArray.Add(outputLoc)
            vArray.Add(apLayerSb.Name) ' output shapefile
            GP = New GeoProcessor()

            progressDialog2 = CType((New ESRI.ArcGIS.Framework.ProgressDialogFactory).Create(Nothing, 0), IProgressDialog2)
            progressDialog2.Title = "Exporting Subbasin and River to shape files"
            stepProgressor = CType(progressDialog2, IStepProgressor)
            stepProgressor.MinRange = 0
            ' With range 0 to 2 and step 1, the first Step moves to 1 for Subbasin and the second
            ' moves to 2 for River.
            stepProgressor.MaxRange = 2
            stepProgressor.StepValue = 1
            stepProgressor.Step()
            stepProgressor.Message = "Exporting Subbasin to shape file"
            progressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral

            addOutputToMap = GP.AddOutputsToMap
            addOutputSaved = True
            ' The exported shapefiles are not added to the map. The caller's setting is restored
            ' after the second run, also when a run throws.
            GP.AddOutputsToMap = False
            Dim gpResult As IGeoProcessorResult = GP.Execute("FeatureClassToFeatureClass_conversion", vArray, Nothing)
            ' A result below error severity, warnings included, counts as success and clears
            ' exMessage; otherwise the tool messages become the message.
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ""
            Else
                exMessage = HMSConfig.ReturnGPMessages(gpResult)
            End If

            stepProgressor.Step()
            stepProgressor.Message = "Exporting River to shape file"
            progressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral

            vArray = New VarArray
            vArray.Add(apLayerRv.TargetLocation + "\" + apLayerRv.TargetDataset + "\" + apLayerRv.Name) 'input fc
            vArray.Add(outputLoc)
            vArray.Add(apLayerRv.Name) ' output shapefile

            ' Uses the same geoprocessor, so AddOutputsToMap is still False for the River export.
            gpResult = GP.Execute("FeatureClassToFeatureClass_conversion", vArray, Nothing)
            ' On the normal path the setting is restored and the dialog closed here; the variables
            ' are set to Nothing so Finally does not hide them a second time.
            GP.AddOutputsToMap = addOutputToMap
            progressDialog2.HideDialog()
            progressDialog2 = Nothing
            stepProgressor.Hide()
            stepProgressor = Nothing
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = exMessage
            Else
                ' A River failure is appended after a CR LF pair, so a Subbasin error and a River
                ' error both reach the user on separate lines.
                exMessage = exMessage & Chr(13) & Chr(10) & HMSConfig.ReturnGPMessages(gpResult)
            End If
            If exMessage = "" Then
                exMessage = "Subbasin and River shape files successfully created!"
            End If
        Catch ex As Exception
            exMessage = ex.ToString
            ExportShapeFilesWk = ex.ToString
        Finally
            If addOutputSaved Then GP.AddOutputsToMap = addOutputToMap
            If Not (progressDialog2 Is Nothing) Then
                progressDialog2.HideDialog()
                progressDialog2 = Nothing

            End If
            If Not (stepProgressor Is Nothing) Then
                stepProgressor.Hide()
                stepProgressor = Nothing
            End If
            ' Runs on every path, success or exception, after the progress UI is closed.
            m_activeview.Refresh()
            ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles("", "")
        End Try
    End Function
End Class
