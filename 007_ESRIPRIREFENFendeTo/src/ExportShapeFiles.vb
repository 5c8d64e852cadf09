' Provides an ArcMap command that copies the Subbasin and River feature classes into shapefiles in
' the configured raster working folder. OnCreate loads the configuration and works out the help
' topic. OnClick reads the focused map, checks that the document is saved and that the
' configuration loads, then calls ExportShapeFilesWp. That method gathers the layer definitions
' through the framework form and passes them to ExportShapeFilesWk, which runs the
' FeatureClassToFeatureClass conversion tool once per layer. Messages travel back through the
' ByRef exMessage argument, and OnClick displays them, so the methods depend on m_app from
' OnCreate and on m_map and m_activeview from OnClick.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports Utilities = ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

<ComClass(ExportShapeFiles.ClassId, ExportShapeFiles.InterfaceId, ExportShapeFiles.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.ExportShapeFiles")> _
Public Class ExportShapeFiles
	Implements ESRI.ArcGIS.SystemUI.ICommand
	''' <summary>
	''' Set only in OnCreate. Every later member reaches the document through it, so OnClick fails
	''' if that cast failed.
	''' </summary>
	Dim m_app As IApplication
	Dim m_doc As IMxDocument
	''' <summary>
	''' Re-read on each click. Its Name selects the raster location in the configuration and is
	''' passed to the framework form as the map name.
	''' </summary>
	Dim m_map As IMap
	Dim m_helpFile As String
	Dim m_helpTopic As String
	Dim m_editor As ESRI.ArcGIS.Editor.IEditor
	''' <summary>
	''' The same object as m_map, viewed as IActiveView. ExportShapeFilesWk refreshes it in its
	''' Finally block after each run.
	''' </summary>
	Dim m_activeview As IActiveView
	Dim m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
	Dim m_hmsFunctions As New HMSFunctions
    Dim m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' These GUIDs give the COM identity declared by the ComClass attribute. Changing ClassId means
    ''' existing registrations that point to the old id no longer find this command.
    ''' </summary>
    Public Const ClassId As String = "eb3ec6df-7c65-4712-bbde-430804e920f2"
    Public Const InterfaceId As String = "ee5aa81a-9828-40f4-8b20-0af4356050f9"
    Public Const EventsId As String = "5f9e3335-08e4-496e-af14-7acd40ff8f30"

	ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
		Get

		End Get
	End Property
	ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
		Get
            Caption = "Background Shape File"
		End Get
	End Property
    ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Category = "GeoHMS9"
        End Get
    End Property
	''' <summary>
	''' The getter is empty, so it returns False and the command never shows as checked.
	''' </summary>
	ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
		Get

		End Get
	End Property
	''' <summary>
	''' Always enabled. The saved-document and configuration checks therefore happen at click time
	''' instead of greying out the button.
	''' </summary>
	ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
		Get
            Enabled = True
		End Get
	End Property
	ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
		Get
		End Get
	End Property
	ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
		Get
			HelpFile = m_helpFile
		End Get
	End Property
	ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
		Get
            Message = "Background Shape File"
		End Get
	End Property
	ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
		Get
            Name = "Background Shape File"
		End Get
	End Property
	ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
		Get
            Tooltip = "Export Shape Files"
		End Get
	End Property

    ''' <summary>
    ''' The framework calls this once with the application as the hook. Any failure here only shows
    ''' a warning, so m_helpTopic can stay empty.
    ''' </summary>
    Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
		Try
			m_app = CType(hook, IApplication)
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "ExportShapeFiles", apProgMgr.GetResString(102), "", "")
            ' Falls back to the caption when no topic is configured. For example, an empty value
            ' gives "Background Shape File", which the help link later turns into
            ' "Background_Shape_File".
            m_helpTopic = IIf(m_helpTopic = "", Me.Caption, m_helpTopic)
		Catch exc As Exception
			Utilities.ShowMsg("ApCommand creation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
		End Try
	End Sub

	Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
		Try
			' The document and map are taken fresh on every click, so the export uses whichever
			' map has focus at that moment.
			m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
			m_map = m_doc.FocusMap
			m_activeview = m_map

			Dim exMessage As String
			exMessage = ""

            ' The document must be saved before exporting. Otherwise the click ends with an
            ' information message.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, Me.Caption)
                Exit Sub
            End If

            ' The configuration load is checked again here because a failure in OnCreate only
            ' produces a warning.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, Me.Caption)
                Exit Sub
            End If

			m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass
			m_mousecursor.SetCursor(2)

			' Results come back only through exMessage. An empty value means nothing is shown.
			ExportShapeFilesWp(exMessage)

			If exMessage <> "" Then
				' A message equal to the text "20000" is not displayed, but it still ends the
				' click.
				If exMessage <> CStr(20000) Then
					MsgBox(exMessage, MsgBoxStyle.Information, Me.Caption)
				End If

				Exit Sub
			End If

		Catch exc As Exception
			' Any unexpected exception from the steps above is reported in an information box
			' titled with the caption.
			MsgBox(exc.Message, MsgBoxStyle.Information, Me.Caption)
		Finally

		End Try
	End Sub
    Private Sub ExportShapeFilesWp(ByRef exMessage As String)
        Try
            Dim l_apLayers As New ApLayers
            Dim l_apLayer As ApLayer

            'Add subbasin layer
            l_apLayer = l_apLayers.Create("Subbasin", True, 0, 0)
            l_apLayers.Add(l_apLayer, l_apLayer.TagName)

            'Add river layer
            l_apLayer = l_apLayers.Create("River", True, 0, 0)
            l_apLayers.Add(l_apLayer, l_apLayer.TagName)

            'Add parameters to the parameters collection
            Dim l_Params As New dCollection
            l_Params.Add(Me.Caption, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(101)) 'ToolName
            ' Builds the help link as AppPath + help file + "::/…htm#" + topic, with every space
            ' replaced by an underscore (start 1, count -1). For example, "Background Shape File"
            ' becomes "#Background_Shape_File".
            l_Params.Add(System.String.Concat(ApConfig.AppPath, ApConfig.helpFileName, "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#", Replace(Trim(Me.m_helpTopic), " ", "_", 1, -1, CompareMethod.Binary)), ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(135)) 'HelpFile
            l_Params.Add(Me.m_helpTopic, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(102)) 'HelpTopic
            l_Params.Add(1, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(105)) 'ToolType
            l_Params.Add(m_map.Name, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(103)) 'MapName
            l_Params.Add(HMSConfig.HMSConfigNodeName, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(131)) '    ConfigName

            'This method opens form that will take input data and collect output definitions
            l_Params = apProgMgr.GetApLayersByCollection(l_apLayers, l_Params)
            If l_Params Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            Else
                l_apLayers = l_Params.GetValue(0)
                ' When there are no layers and no error, exMessage stays empty, so OnClick ends
                ' without any message.
                If l_apLayers Is Nothing Then
                    Dim l_err As ApError = l_Params.GetValue(1)
                    If Not l_err Is Nothing Then
                        exMessage = l_err.Message
                        Exit Sub
                    End If
                Else
                    ExportShapeFilesWk(l_apLayers, exMessage)
                End If
            End If
        Catch ex As Exception
            ' Exceptions here are shown directly with the method name as the title, and exMessage
            ' is left unchanged.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ExportShapeFilesWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the exception text only when an exception is caught; otherwise the return value is
    ''' never assigned. Per-export results are reported through exMessage.
    ''' </summary>
    Public Function ExportShapeFilesWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim progDialog2 As ESRI.ArcGIS.Framework.IProgressDialog2
        Dim stepPro As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim g_pGeoProc As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        Dim resultsOn As Boolean
        Dim resultsSaved As Boolean = False
        Try
            Dim subLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim riverLayer As ApLayer = apLayers.GetApLayerByTagName("River")

        
            Dim l_rastWD As String
            l_rastWD = apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            ' Adds a trailing backslash when one is missing, so "C:\work" becomes "C:\work\" and
            ' "C:\work\" is left as it is. Both exports write into this folder.
            l_rastWD = IIf(Right(l_rastWD, 1) = "\", l_rastWD, l_rastWD & "\")

            'Specify GeoProcessor parameters
            Dim in_val As ESRI.ArcGIS.esriSystem.IVariantArray
            in_val = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            ' The tool arguments are, in order: the input path (location\dataset\name), the output
            ' folder, and the output name, which reuses the layer name.
            in_val.Add(subLayer.TargetLocation & "\" & subLayer.TargetDataset & "\" & subLayer.Name)
            in_val.Add(l_rastWD)
            in_val.Add(subLayer.Name)

            g_pGeoProc = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
            Dim g_pProgDialogFact As ESRI.ArcGIS.Framework.IProgressDialogFactory
            g_pProgDialogFact = New ESRI.ArcGIS.Framework.ProgressDialogFactory()

            progDialog2 = g_pProgDialogFact.Create(Nothing, 0)
            progDialog2.Title = "Exporting Subbasin and River to shape files"
            stepPro = progDialog2

            stepPro.MinRange = 0
            ' With a range of 0 to 2 and a step of 1, the bar steps once before each export, so it
            ' shows 1 and then 2.
            stepPro.MaxRange = 2
            stepPro.StepValue = 1
            stepPro.Step()
            stepPro.Message = "Exporting Subbasin to shape file"
            progDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral

            resultsOn = g_pGeoProc.AddOutputsToMap
            ' This flag is set only after the original value has been read, so the Finally block
            ' never restores a value that was never saved.
            resultsSaved = True
            ' Turning this off keeps the new shapefiles out of the map; the saved setting is put
            ' back when the exports end, also on failure.
            g_pGeoProc.AddOutputsToMap = False
            Dim gpResult As IGeoProcessorResult = g_pGeoProc.Execute("FeatureClassToFeatureClass_conversion", in_val, Nothing)

            ' Any severity below error counts as success, so warnings pass. A failed first export
            ' records its messages, and the second export still runs.
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ""
            Else
                exMessage = HMSConfig.ReturnGPMessages(gpResult)
            End If

            stepPro.Step()
            stepPro.Message = "Exporting River to shape file"
            progDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral

            in_val = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            in_val.Add(riverLayer.TargetLocation & "\" & riverLayer.TargetDataset & "\" & riverLayer.Name)
            in_val.Add(l_rastWD)
            in_val.Add(riverLayer.Name)


            gpResult = g_pGeoProc.Execute("FeatureClassToFeatureClass_conversion", in_val, Nothing)
            ' Puts the geoprocessor's original add-to-map setting back after the second export.
            g_pGeoProc.AddOutputsToMap = resultsOn
            progDialog2.HideDialog()
            progDialog2 = Nothing
            stepPro.Hide()
            stepPro = Nothing
            If gpResult.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = exMessage
            Else
                ' Messages from a failed second export are appended after a line break to any
                ' messages from the first.
                exMessage = exMessage & vbCrLf & HMSConfig.ReturnGPMessages(gpResult)
            End If
            ' This text is set only when both exports succeeded. Because it is non-empty, OnClick
            ' displays it as the success notice.
            If exMessage = "" Then exMessage = "Subbasin and River shape files successfully created!"
        Catch ex As Exception
            ' On an exception, the full exception text is both returned and placed in exMessage
            ' for OnClick to show.
            exMessage = ex.ToString
            ExportShapeFilesWk = ex.ToString
        Finally
            ' The progress objects are already set to Nothing on the normal path, so these checks
            ' hide them only when an exception interrupted the work. The view refresh and
            ' temporary-file cleanup run in every case.
            If resultsSaved Then g_pGeoProc.AddOutputsToMap = resultsOn
            If Not progDialog2 Is Nothing Then
                progDialog2.HideDialog()
                progDialog2 = Nothing
            End If
            If Not stepPro Is Nothing Then
                stepPro.Hide()
                stepPro = Nothing
            End If
            m_activeview.Refresh()
            apProgMgr.pUtils.Try2RemoveTempFiles("", "")
        End Try
    End Function

End Class
