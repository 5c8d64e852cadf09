' Adds an ArcMap command that runs a terrain preprocessing geoprocessing tool, picked from the
' configuration, on a DEM raster layer. OnCreate stores the application hook, loads the program
' configuration and resolves the help topic. OnClick checks that the document is saved, caches the
' document, focus map and active view, shows a busy cursor and asks for confirmation. It then
' hands off to TerrainPreprocessingWp, which has the ApFramework pick the DEM layer and passes it
' to TerrainPreprocessingWk to choose and run the tool. The worker methods read m_app, m_map,
' m_activeview and m_mousecursor, so they rely on OnCreate and OnClick having set them first.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SystemUI
Imports System.Xml
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
''' <summary>
''' ComClass supplies the class, interface and event GUIDs for COM, and the ProgId is the string the
''' toolbar uses to place this command.
''' </summary>
<ComClass("2248b800-fc4e-43f6-a7f8-f63cf238de22", "7dbf4a09-647a-4aff-9932-eee3600c16cc", "a2a175f5-92a3-4322-8942-83a34af74ff2"), _
 ProgId("ESRI.PRIREFEN.FendeTo.TerrainPreprocessing")> _
Public Class TerrainPreprocessing
    Implements ESRI.ArcGIS.SystemUI.ICommand

#Region "Class Data"
    Private bLayerOK As Boolean
    ' The mxDoc is the current workspace environment
    Private m_doc As IMxDocument
    ' The current function's hook
    Private m_app As IApplication
    ' The hook help file
    Private m_helpFile As String
    ' The current function's help topic
    Private m_helpTopic As String
    ' The current function's name
    Private m_functionName As String
    ' The current map
    Private m_map As IMap
    ' The current active view
    Private m_activeview As IActiveView
    ' The mouse cursor to communicate busy state
    Private m_mousecursor As MouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_utilsGen As New ApFramework.ApUtilsGen
#End Region

#Region "Command Implementation"

    ''' <summary>
    ''' The getter is empty, so it returns the default 0 and the command has no bitmap; Checked and
    ''' HelpContextID below likewise return False and 0.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Caption = "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Category = "GeoHMS9"
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
        End Get
    End Property

    ''' <summary>
    ''' The command is never greyed out; all precondition checks happen inside OnClick instead.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Enabled = True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            HelpFile = m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name = "Terrain Preprocessing"
        End Get
    End Property

    ''' <summary>
    ''' The inner Catch reports run errors to the user, and the outer Catch only reports failures of
    ''' the message handling itself.
    ''' </summary>
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try
                ' If the document is not saved the method stops here, before any map or view is
                ' cached.
                If (ApFramework.ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) = False) Then
                    Exit Sub
                End If

                m_doc = m_app.Document


                m_map = m_doc.FocusMap
                ' The same map object serves as the active view; TerrainPreprocessingWk refreshes
                ' it in its Finally block.
                m_activeview = m_map


                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                If MsgBox("You are about a run a model that may take long time to complete." & _
                          vbCrLf & "Please wait for the notification message after the model run is completed." & _
                          vbCrLf & "Do you want to continue?", MsgBoxStyle.YesNo, Caption) = MsgBoxResult.No Then
                    Exit Sub
                End If

                ' 0 means not silent, so the result or error text from the worker is shown in a
                ' message box.
                TerrainPreprocessingWp(0)

            Catch ex As Exception
                ' An exception whose message is exactly "20000" (case-insensitive text compare) is
                ' a quiet cancellation and shows nothing.
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
            End Try
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = hook

            ' Make sure to initialize the program configuration once, at the startup
            Call ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

            ' HelpFile later returns this value, and TerrainPreprocessingWp prefixes it with the
            ' application path.
            m_helpFile = ApConfig.HelpFileName

            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                                                                 "ComputeSubbasinParameters", _
                                                                 ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyHelpTopic), _
                                                                 "", "")
            ' An empty configured topic falls back to the command caption, "Terrain
            ' Preprocessing".
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = "Terrain Preprocessing"
        End Get
    End Property

    ''' <summary>
    ''' Any nonzero silent value suppresses the final result message; OnClick always passes 0.
    ''' </summary>
    Private Sub TerrainPreprocessingWp(ByVal silent As Integer)
        Try
            ' Without the program manager none of the configuration or layer lookups below can
            ' run.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim ErrorMsg As String

            ' Get data layers to work with
            Dim apLayers As ApFramework.ApLayers
            apLayers = New ApFramework.ApLayers
            ' A single raster layer tagged "DEM" is requested, and E_CanNotCreate means it must
            ' already exist in the map.
            Dim demLayer As ApFramework.ApLayer = apLayers.Create("DEM", True, ApFramework.ApLayer.ApLayerType.ApTypeRaster, ApFramework.ApLayer.ApLayerCreation.E_CanNotCreate)
            apLayers.Add(demLayer, demLayer.TagName)

            ' The collection passes the dialog title, help file, help topic, a limit of 1 theme,
            ' the active data frame name and the menu name, each keyed by a framework resource
            ' string.
            Dim dcLayers As dCollection
            dcLayers = New dCollection
            dcLayers.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyTitle))
            dcLayers.Add(ApConfig.AppPath & ApConfig.HelpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyHelpFile))
            dcLayers.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyHelpTopic))
            dcLayers.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyMaxThemes))
            dcLayers.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyActiveDataFrame))
            dcLayers.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKeyMnuName))

            ' The returned collection holds the chosen ApLayers under key "0" and, when no layers
            ' come back, an ApError under key "1"; Nothing means the lookup failed outright.
            dcLayers = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, dcLayers)

            If dcLayers Is Nothing Then
                ErrorMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(ErrorMsg)
            Else
                apLayers = dcLayers.GetValue(CStr(0))
                If apLayers Is Nothing Then
                    Dim apError As ApError = dcLayers.GetValue(CStr(1))
                    If Not apError Is Nothing Then
                        ErrorMsg = "Problem with input themes.  Operation cancelled!"
                        ' An error message of "20000" marks a user cancel and leads to a silent
                        ' exit; any other error is rethrown with the error text prepended.
                        If apError.Message <> CStr(20000) Then
                            ErrorMsg = apError.ToString() & " " & ErrorMsg
                            Throw New ApplicationException(ErrorMsg)
                        End If
                    End If
                    Exit Sub
                Else
                    If apLayers.Count = 0 Then
                        ErrorMsg = "Problem with input layers,Operation cancelled!"
                        Throw New ApplicationException(ErrorMsg)
                    End If
                End If
            End If

            Dim ReturnMessage As String

            ReturnMessage = TerrainPreprocessingWk(apLayers, Caption)

            ' When the dialog is cancelled the worker returns Nothing, which VB compares equal to
            ' "", so no message appears.
            If ReturnMessage <> "" Then
                If silent = 0 Then
                    MsgBox(ReturnMessage, MsgBoxStyle.Information, Caption)
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TerrainPreprocessingWp")
        End Try
    End Sub




    ''' <summary>
    ''' Returns a message for the caller to show and never throws: errors come back as exception
    ''' text, and a cancelled dialog returns Nothing.
    ''' </summary>
    Public Function TerrainPreprocessingWk(ByVal apLayers As ApFramework.ApLayers, ByVal title As String) As String

        Try
            'Get the layers of interest.
            Dim rasLayer1 As IRasterLayer
            rasLayer1 = apLayers.GetApLayerByTagName("DEM").pLayer

            ' get the default minimum number of cells which define a stream
            Dim defMinSize As String

            ' The stream threshold comes from the StreamDefinition ThresholdNumCells setting.
            defMinSize = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "StreamDefinition", "ThresholdNumCells", "", "")

            ' An empty value becomes 5000 and a non-numeric one such as "abc" also becomes 5000,
            ' while "2500" is kept.
            defMinSize = IIf(defMinSize = "", 5000, defMinSize)
            defMinSize = IIf(IsNumeric(defMinSize), defMinSize, 5000)


            ' get the pre-processing sequence of tools as defined in the config file
            Dim xmlPreProMethods As XmlNode
            xmlPreProMethods = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "TerrainPrepro", _
                                                     "PreproMethods", "", "")

            Dim xmlPreProSeq As XmlNode
            Dim i As Integer
            Dim dicPreProMethods As New Hashtable

            ' Each child node maps its first attribute (the display name) to its second (the
            ' geoprocessing tool name). Attributes are read by position, and a duplicate display
            ' name makes Hashtable.Add throw.
            For i = 0 To xmlPreProMethods.ChildNodes.Count - 1
                xmlPreProSeq = xmlPreProMethods.ChildNodes.Item(i)
                dicPreProMethods.Add(xmlPreProSeq.Attributes(0).InnerXml, xmlPreProSeq.Attributes(1).InnerXml)
            Next

            ' Any earlier dialog still held in the shared holder is closed, so only one selection
            ' form is live at a time.
            If Not HMSTerrainPreproSelectionForms.TerrainMethodForm Is Nothing Then
                HMSTerrainPreproSelectionForms.TerrainMethodForm.Close()
            End If
            Dim frmTerrainPreProMthd As New frmTerrainPreProSelection
            frmTerrainPreProMthd.m_hash = dicPreProMethods
            frmTerrainPreProMthd.txtCells.Text = defMinSize
            HMSTerrainPreproSelectionForms.TerrainMethodForm = frmTerrainPreProMthd
            HMSTerrainPreproSelectionForms.TerrainMethodForm.ShowDialog()

            ' The function leaves without running anything if the dialog was dismissed or not
            ' confirmed with OK.
            If HMSTerrainPreproSelectionForms.TerrainMethodForm Is Nothing Then Exit Function
            If HMSTerrainPreproSelectionForms.TerrainMethodForm.bOK = False Then Exit Function

            Dim GpTerrainPreProTool As String
            ' The display name chosen in the combo box is turned back into the tool name through
            ' the table built above.
            GpTerrainPreProTool = dicPreProMethods.Item(HMSTerrainPreproSelectionForms.TerrainMethodForm.cboMethods.Text)


            Dim inDataset As IDataset = rasLayer1
            Dim inWorkspace As IWorkspace = inDataset.Workspace

            ' The geoprocessing command line command is looked up by its UID and executed before
            ' the run and again after it.
            Dim uN1DTool As New UID
            uN1DTool.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            Dim runTool1 As ICommandItem
            runTool1 = m_app.Document.CommandBars.Find(uN1DTool, False, False)
            runTool1.Execute()


            'Create the Geoprocessing.
            Dim gp1 As New GeoProcessor

            Dim paramsArr As IVariantArray
            paramsArr = New VarArray

            ' The first parameter is the workspace path joined to the dataset name. The second is
            ' defMinSize, the configured threshold, as a string.
            paramsArr.Add(inWorkspace.PathName & inDataset.Name)
            paramsArr.Add(defMinSize)

            ' Wait mouse
            Me.m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Running the model " + GpTerrainPreProTool + "..."
            Dim gpResult As IGeoProcessorResult
            gpResult = gp1.Execute(GpTerrainPreProTool, paramsArr, Nothing)
            runTool1.Execute()

            Dim returnMessages As String
            returnMessages = ""
            ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for errors, so
            ' warnings alone still count as success.
            If gpResult.MaxSeverity < 2 Then
                returnMessages = ""
            Else
                returnMessages = HMSConfig.ReturnGPMessages(gpResult)
            End If

            If returnMessages = "" Then
                TerrainPreprocessingWk = "Terrain preprocessing successfully completed!"
            Else
                TerrainPreprocessingWk = returnMessages
            End If


        Catch exError As Exception
            ' The full exception text, including the stack trace, becomes the return value that
            ' the caller shows.
            TerrainPreprocessingWk = exError.ToString
        Finally

            'Ensure the map display is restored regardless of the results.
            m_activeview.Refresh()

        End Try

    End Function


#End Region

End Class
