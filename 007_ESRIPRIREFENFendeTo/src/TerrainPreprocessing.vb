' Provides an ArcMap command that runs a terrain preprocessing geoprocessing model on a DEM raster
' layer picked through the framework's layer selection. OnCreate keeps the application hook, loads
' the framework configuration and reads a help topic. OnClick then checks that the document is
' saved, stores the map, view and cursor in fields, asks for confirmation and calls
' TerrainPreprocessingWp. That method requests one layer tagged "DEM", lets the framework resolve
' it and passes it to TerrainPreprocessingWk. TerrainPreprocessingWk reads the method list and the
' cell threshold from configuration, shows a method dialog and runs the chosen model. The work
' method returns its outcome as text, and the caller shows it in a message box.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Data

''' <summary>
''' Implements ICommand directly, so ArcGIS reads caption, category, help and state only from the
''' properties below; there are no inherited command fields.
''' </summary>
<ComClass(TerrainPreprocessing.ClassId, TerrainPreprocessing.InterfaceId, TerrainPreprocessing.EventsId), ProgId("ESRI.PRIREFEN.FendeTo.TerrainPreprocessing")> Public Class TerrainPreprocessing
    Implements ICommand

#Region "COM GUIDs"
    Public Const ClassId As String = "2248b800-fc4e-43f6-a7f8-f63cf238de22"
    Public Const InterfaceId As String = "7dbf4a09-647a-4aff-9932-eee3600c16cc"
    Public Const EventsId As String = "a2a175f5-92a3-4322-8942-83a34af74ff2"
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Set from the hook in OnCreate. The document, command bars and status bar are all reached
    ''' through it.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map, m_activeview and m_mousecursor are filled only in OnClick, so
    ''' TerrainPreprocessingWk depends on OnClick having run first.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Holds the help file name exactly as configured. TerrainPreprocessingWp prefixes the
    ''' application path only for the value it passes to the selection form.
    ''' </summary>
    Private m_helpFile As String
    ''' <summary>
    ''' Help topic passed to the layer selection form; OnCreate falls back to the caption when none
    ''' is configured.
    ''' </summary>
    Private m_helpTopic As String
    Private m_editor As ESRI.ArcGIS.Editor.IEditor
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_utilsGen As New ApUtilsGen
#End Region

#Region "Constructor"
#End Region

    ''' <summary>
    ''' The empty getter returns 0, so the command supplies no bitmap.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
        Get

        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ICommand.Caption
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property

    ''' <summary>
    ''' Returns the default False, so the command never shows as checked.
    ''' </summary>
    Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
        Get

        End Get
    End Property

    ''' <summary>
    ''' Always enabled, whatever the hook. The saved-document and framework checks happen at click
    ''' time instead.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns 0, so no help context is given.
    ''' </summary>
    Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ICommand.Message
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ICommand.Name
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property

    Public Sub OnClick() Implements ICommand.OnClick
        ' The outer Try catches only what escapes the inner handler, and reports it as an
        ' activation failure.
        Try
            Try
                '................................................................
                'check if the document is saved, otherwise, stop the processing
                '................................................................
                Dim bDocIsSaved As Boolean = ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False)
                ' Returns without running anything when the document is not saved; the prompt text
                ' and the tooltip are passed to the check.
                If Not bDocIsSaved Then
                    Exit Sub
                End If

                'Setup globlas
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' The focus map also serves as the active view that is refreshed after the model
                ' run; Option Strict Off allows this implicit interface cast.
                m_activeview = m_map
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                Dim msgContinue As String = "You are about a run a model that may take long time to complete."
                msgContinue = msgContinue & vbCrLf & "Please wait for the notification message after the model run is completed."
                msgContinue = msgContinue & vbCrLf & "Do you want to continue?"
                ' Answering No returns before any layer selection takes place.
                If MsgBox(msgContinue, MsgBoxStyle.YesNo, Caption) = MsgBoxResult.No Then Exit Sub

                ' A silent value of 0 makes the model's result text appear in a message box.
                TerrainPreprocessingWp(0)
                Exit Sub

            Catch ex As Exception
                ' An exception whose message is the text 20000 (compared without case) ends the
                ' click with no message; any other message is shown with the caption as title.
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
                Exit Sub
            Finally

            End Try

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1) 'show mesaage, skip unhandled exceptions
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        Try
            ' The hook must be an IApplication, or the cast fails and the creation-failure warning
            ' is shown.
            m_app = CType(hook, IApplication)
            ' Configuration must be initialised before the help file name and the GetFunctionParam
            ' lookups below, which read from it.
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName


            ' Reads the help-topic parameter under "ComputeSubbasinParameters" in the HMS
            ' configuration node, with empty defaults.
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                                                                  "ComputeSubbasinParameters", _
                                                                  ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpTopic), _
                                                                  "", _
                                                                  "")
            ' An empty topic becomes the caption, so it reads "Terrain Preprocessing".
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)


        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1) 'show mesaage, skip unhandled exceptions
        End Try

    End Sub

    Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property
#Region "HMS Project Setup"
    ''' <summary>
    ''' Checks that the framework is loaded, resolves one raster layer through the framework and
    ''' runs the work method. Every exception ends as a message box titled with this method's name,
    ''' so nothing propagates to OnClick.
    ''' </summary>
    Private Sub TerrainPreprocessingWp(Optional ByVal silent As Integer = 0)
        Try

            ' apProgMgr is the shared framework manager; without it, none of the configuration or
            ' layer lookups below can run.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apCurrentLayers As New ApLayers()

            '....................................................
            'create the selection layers includes all or a part
            'of the following layer groups
            '....................................................
            Dim apL As ApLayer = apCurrentLayers.Create("DEM", True, ApLayer.ApLayerType._RasterLayer, ApLayer.ApLayerCreation._Existing)
            ' The collection is keyed by tag name, and "DEM" is the key TerrainPreprocessingWk
            ' uses to fetch the layer, so the two must stay identical.
            apCurrentLayers.Add(apL, apL.TagName)

            'set parameters
            'set additional input parameters required by frmLayerSelection
            '............................................................
            Dim apParams As New dCollection
            ' Each parameter is keyed by a framework resource string. The value 1 for the minimum
            ' selection means at least one layer has to be chosen.
            apParams.Add(Caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyFormCaption))
            apParams.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpFile))
            apParams.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyHelpTopic))
            apParams.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyMinLayerSelection))
            apParams.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyMapName))
            apParams.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConfigNode))
            ' The returned collection replaces apParams. Index 0 is read as the resolved layers
            ' and index 1 as an error.
            apParams = ApConfigWork.apProgMgr.GetApLayersByCollection(apCurrentLayers, apParams)

            '....................................................
            'check error state
            'Assume the first call on collection returns apLayers
            'Assume the second call on collection returns error status
            '....................................................
            If apParams Is Nothing Then
                Dim errMessage As String = "Problem with input themes.  Operation cancelled!"
                Dim ex As New ApplicationException(errMessage)
                Throw ex
            End If

            '....................................................
            'run the analysis if the selection is not null and 
            '....................................................
            apCurrentLayers = CType(apParams.GetValue(0), ApLayers)
            ' With no layers returned, an error whose message is 20000 ends quietly. Any other
            ' error is thrown with its text prefixed, and with no error object the method also
            ' returns without a message.
            If apCurrentLayers Is Nothing Then
                Dim apErr As ApError = CType(apParams.GetValue(1), ApError)
                If Not apErr Is Nothing Then
                    Dim errMessage As String = "Problem with input themes.  Operation cancelled!"
                    If apErr.Message <> CStr(20000) Then
                        errMessage = apErr.ToString & " " & errMessage
                        Dim ex As New ApplicationException(errMessage)
                        Throw ex
                    End If
                    Exit Sub
                End If
            Else
                ' A collection that exists but is empty is treated as bad input.
                If apCurrentLayers.Count = 0 Then
                    Dim errMessage As String = "Problem with input layers,Operation cancelled!"
                    Dim ex As New ApplicationException(errMessage)
                    Throw ex
                End If
                '...............................................................
                'execute command
                '...............................................................
                Dim msg As String = TerrainPreprocessingWk(apCurrentLayers, Caption)
                ' The work method returns Nothing when its dialog is cancelled. VB compares
                ' Nothing as equal to "", so no message appears in that case.
                If msg <> "" Then
                    If silent = 0 Then
                        MsgBox(msg, MsgBoxStyle.Information, Caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TerrainPreprocessingWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a success text, the geoprocessing messages, or the exception text; it returns
    ''' Nothing when the dialog is cancelled. apLayers must contain a layer tagged "DEM".
    ''' </summary>
    Function TerrainPreprocessingWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Try
            '....................................................
            'Get required layers from the apLayers collections.
            '....................................................
            Dim apl As ApLayer = apLayers.GetApLayerByTagName("DEM")
            ' A collection without a "DEM" tag leaves apl as Nothing, and the resulting exception
            ' is returned as text by the Catch.
            Dim gxDEM As IRasterLayer = apl.pLayer
            Dim strNumCells As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                                                                                "StreamDefinition", _
                                                                                "ThresholdNumCells", _
                                                                                "", _
                                                                                "")
            ' Worked cases: a missing setting "" becomes 5000, "abc" fails IsNumeric and becomes
            ' 5000, and "2500" is kept. Each result is stored back as a string.
            strNumCells = IIf(strNumCells = "", 5000, strNumCells)
            strNumCells = IIf(IsNumeric(strNumCells), strNumCells, 5000)

            Dim hash_methods As New Hashtable
            Dim ofield As XmlNode
            Dim nodes_terrainpre_lst As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
                                                                                              "TerrainPrepro", _
                                                                                              "PreproMethods", _
                                                                                              "", _
                                                                                              "")
            Dim i As Integer
            ' Each child of the PreproMethods node adds one entry, keyed by its first attribute
            ' with its second attribute as the model name. A duplicate key makes Hashtable.Add
            ' throw, and a missing node raises an exception; the Catch returns either as text.
            For i = 0 To nodes_terrainpre_lst.ChildNodes.Count - 1
                ofield = nodes_terrainpre_lst.ChildNodes.Item(i)
                hash_methods.Add(ofield.Attributes(0).InnerXml, ofield.Attributes(1).InnerXml)
            Next

            ' The shared holder keeps a single selection form, so any earlier form is closed
            ' before the new one replaces it.
            If HMSTerrainPreproSelectionForms.TerrainMethodForm IsNot Nothing Then
                HMSTerrainPreproSelectionForms.TerrainMethodForm.Close()
            End If
            Dim objfrmTerrainPreProSelection As New frmTerrainPreProSelection
            objfrmTerrainPreProSelection.m_hash = hash_methods
            ' The form gets the method table for its choices and the configured threshold as its
            ' initial cell count.
            objfrmTerrainPreProSelection.txtCells.Text = strNumCells
            HMSTerrainPreproSelectionForms.TerrainMethodForm = objfrmTerrainPreProSelection
            ' The dialog is modal, so execution continues only after the form closes.
            HMSTerrainPreproSelectionForms.TerrainMethodForm.ShowDialog()
            ' If the holder was cleared or the form was not confirmed, the function exits with its
            ' default Nothing result.
            If HMSTerrainPreproSelectionForms.TerrainMethodForm Is Nothing Then Exit Function
            If HMSTerrainPreproSelectionForms.TerrainMethodForm.bOK = False Then Exit Function

            ' The combo box text is the key into the method table; Hashtable returns Nothing for a
            ' text that is not present.
            Dim strModelName As String = hash_methods.Item(HMSTerrainPreproSelectionForms.TerrainMethodForm.cboMethods.Text)

            Dim gxDs As IDataset = gxDEM
            Dim ws As IWorkspace = gxDs.Workspace

            Dim cmdguid As New UID
            cmdguid.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            ' The geoprocessing command-line command is found in the document's command bars and
            ' executed once before and once after the model run.
            Dim tool As ESRI.ArcGIS.Framework.ICommandItem = m_app.Document.CommandBars.Find(cmdguid, False, False)
            tool.Execute()
            Dim gp As New Geoprocessor
            Dim p As New VarArray
            ' The dataset path is a plain concatenation, so a workspace path "C:\data\" with name
            ' "dem" gives "C:\data\dem". The threshold follows as the second model argument.
            p.Add(ws.PathName & gxDs.Name)
            p.Add(strNumCells)
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Running the model " & strModelName & "..."
            ' The model runs synchronously, and the call returns only after it finishes.
            Dim gpresult As IGeoProcessorResult = gp.Execute(strModelName, p, Nothing)
            tool.Execute()
            '5.	Return error messages if gp fails
            Dim s_msgs As String = ""
            ' Geoprocessing severity 0 is informative, 1 is a warning and 2 is an error, so a run
            ' with only warnings counts as success.
            If gpresult.MaxSeverity < 2 Then
                s_msgs = ""
            Else
                s_msgs = HMSConfig.ReturnGPMessages(gpresult)
            End If
            If s_msgs = "" Then
                Return "Terrain preprocessing successfully completed!"
            Else
                Return s_msgs
            End If
        Catch ex As Exception
            ' The exception text, stack trace included, is returned instead of thrown, so the
            ' caller shows it like any other result.
            Return ex.ToString
        Finally
            ' Runs on every exit, cancellation included, so the map redraws. It needs
            ' m_activeview, which is set in OnClick.
            m_activeview.Refresh()
        End Try
    End Function

#End Region

End Class
