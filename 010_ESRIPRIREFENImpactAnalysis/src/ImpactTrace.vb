' Implements an ArcMap tool that traces downstream from a clicked map point and records the
' resulting path in output layers and tables. Selecting the tool (OnClick) caches the focus map
' and its display objects, runs ImpactTraceWp so the user can bind the input and output layers
' through the framework form, and reads the two data folders from the ArcHydroTools.xml
' configuration. Pressing the left mouse button stores and draws the point, and releasing it runs
' ImpactTraceWk. ImpactTraceWk asks for any missing folder, calls the framework raindrop trace and
' writes the results inside one edit session. The steps share state only through the class fields,
' so OnClick has to run before a map click can do anything.
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports System.Math
Imports System.IO
Imports System.Drawing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports Microsoft.Win32
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Registers the tool as a COM class under the three GUIDs below; changing any of them gives the
''' component a new COM identity.
''' </summary>
<ComClass(ImpactTrace.ClassId, ImpactTrace.InterfaceId, ImpactTrace.EventsId)>
Public Class ImpactTrace

    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
#Region "GUID"
    Public Const ClassId As String = "c8820b8b-0b02-4977-86f0-c175c26b2950"
    Public Const InterfaceId As String = "2b976b2c-5e2e-40e5-ae2a-749cb9fd624c"
    Public Const EventsId As String = "0a3fba76-075e-4cb7-bd86-32b98ef4ad2d"
#End Region

    'application
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    'class
    Private m_globaldatapath As String
    ''' <summary>
    ''' Together with m_globaldatapath above, holds a folder read from the configuration in OnClick.
    ''' When either is empty or names a folder that does not exist, ImpactTraceWk prompts for it.
    ''' </summary>
    Private m_networkdatapath As String
    ''' <summary>
    ''' TagName of the active ApFunctionDataset, read from the ActiveNode attribute. Every
    ''' configuration XPath in this class filters on it, so it has to be read before the data paths
    ''' are looked up.
    ''' </summary>
    Private m_activenode As String
    Private m_helpTopic As String    'help
    Private m_utilsGen As New ApUtilsGen
    Private m_pointCol As IPointCollection   'location coordinates
    ''' <summary>
    ''' Map-coordinate location of the last left click. It stays Nothing until the first click, and
    ''' while it is Nothing OnMouseUp does nothing.
    ''' </summary>
    Private m_point As IPoint       'location coordinates
    Private m_graphCon As IGraphicsContainer    'to graphic object for location point
    Private m_disp As IScreenDisplay
    ''' <summary>
    ''' Screen-to-map transformation cached in OnClick; OnMouseDown uses it to convert pixel
    ''' positions.
    ''' </summary>
    Private m_dispTrans As IDisplayTransformation
    Private m_title As String
    ''' <summary>
    ''' Layers bound through the framework form in ImpactTraceWp. OnMouseUp refuses to trace while
    ''' this is Nothing, for example after the form was cancelled.
    ''' </summary>
    Private m_apLayers As ApLayers

#Region "Class Construction"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    ''' <summary>
    ''' Runs once when the tool is created. It initializes the ArcHydroTools.xml configuration for
    ''' the application, then sets the caption, category, tooltip, cross cursor, embedded bitmap and
    ''' help settings. A failure at any step is shown in a message box and leaves the later
    ''' properties unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'App
            m_app = CType(hook, IApplication)

            'Class members
            ApConfig.init(m_app, "ArcHydroTools.xml")
            With Me
                .m_bitmap = Nothing
                .m_category = "ImpactAnalysis" 'localizable
                .m_caption = "Impact Trace" 'localizable
                .m_message = "Interactively define downstream impact trace"
                ' The name joins category and caption, so here it becomes ImpactAnalysis_Impact
                ' Trace.
                .m_name = .m_category & "_" & .m_caption
                .m_toolTip = .m_caption 'localizable
                .m_helpFile = ApConfig.helpFileName
            End With
            m_cursor = Cursors.Cross

            'class bitmap
            m_bitmap = New Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ImpactAnalysis.flag_green.bmp")) 'localizable

            m_helpFile = ApConfig.helpFileName
            m_helpTopic = "Impact Trace"
            'build helptopic
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic) 'localizable
            m_helpID = 246

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the tool is selected. It caches the focus map, its active view, the graphics
    ''' container and the display transformation, shows the layer form, and then reads the data
    ''' folders.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            'App
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            'Set mousecursor
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation
            ' ImpactTraceWp catches and reports all of its own errors and returns normally, so
            ' execution reaches the framework check below even after a cancel.
            ImpactTraceWp()
            ' Without the framework the XML manager below is unavailable, so the lookups stop
            ' here; ImpactTraceWp has already shown the warning.
            If ApConfigWork.apProgMgr Is Nothing Then Exit Sub

            'globaldatapath -- Use cataloging unit subdivisions geodata path if it exists
            Dim cfgNode As Xml.XmlNode
            Dim pXMLNodeName As String, sNetworkName As String
            pXMLNodeName = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                        "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(pXMLNodeName)
            ' The attribute value selects the dataset in the next two XPath queries. With
            ' ActiveNode = X, the global path is read from
            ' ApFunctionDataset[@TagName='X']/ApFunction[@TagName='GlobalPointDelineation']/DataPath.
            m_activenode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(cfgNode, "ActiveNode")
            sNetworkName = "HYDRO_NET"
            'locate datapath for globaldatapath
            pXMLNodeName = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                        "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']" & _
                        "/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                        "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(pXMLNodeName)
            ' A missing node leaves the previous value in place, which may be unset. In that case
            ' ImpactTraceWk prompts for the folder.
            If Not cfgNode Is Nothing Then
                m_globaldatapath = cfgNode.InnerText
            End If

            'locate datapath for hydronet network layer 
            pXMLNodeName = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                        "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']" & _
                        "/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                        "/ApFunction[@TagName='NHDTrace']/" & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath"
            cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(pXMLNodeName)
            If Not cfgNode Is Nothing Then
                m_networkdatapath = cfgNode.InnerText
            End If
        Catch ex As Exception
            ' An exception whose message is 20000 passes without a box; any other failure is shown
            ' under the tool caption.
            If Not StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs a trace each time the mouse is released, using the point stored by the preceding
    ''' mouse-down, but only when both the bound layers and a point exist. A return code of 0 or
    ''' 20000 is silent; any other code gives a generic message.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, _
                                      ByVal Shift As Integer, _
                                      ByVal X As Integer, _
                                      ByVal Y As Integer)

        Dim rCode As Long

        If m_apLayers Is Nothing Or m_point Is Nothing Then Exit Sub
        Try
            rCode = Me.ImpactTraceWk(m_apLayers, m_title)
        Catch ex As Exception
            ' ImpactTraceWk has already shown the error.
            Exit Sub
        End Try
        If rCode <> 20000 And rCode <> 0 Then
            MsgBox("Error occurred while tracing!", MsgBoxStyle.Information, m_title)
        End If
    End Sub
    ''' <summary>
    ''' Only the left button (1) records a point. ToMapPoint converts the pixel position with the
    ''' transformation cached in OnClick, and the new point replaces any earlier one in m_point.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, _
                       ByVal Shift As Integer, _
                       ByVal X As Integer, _
                       ByVal Y As Integer)

        'returns location and shape for the selected
        If Button = 1 Then
            m_point = m_dispTrans.ToMapPoint(X, Y)

            m_pointCol = New Multipoint
            m_pointCol.AddPoint(m_point)
            ' Draws the clicked point as a graphic named ImpactPoint; the refresh below makes it
            ' visible.
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(m_point, m_map, 6, Nothing, 0, "ImpactPoint", False, 0, False)

            m_activeview.Refresh()

        End If
    End Sub
    ''' <summary>
    ''' Describes every layer and table the trace needs, hands that description to the framework
    ''' form and stores the user's bindings in m_apLayers. Input layers use existing layers whose
    ''' fields must exist. The outputs ImpactTrace, TracePath and TracePathDetails use eCreateTable
    ''' with fields to add. Every error, including a missing framework, ends in a message box here
    ''' and never reaches the caller.
    ''' </summary>
    Private Sub ImpactTraceWp(Optional ByVal silent As Integer = 0)
        Try
            'Framework check
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim boolProgDlg As Integer
            boolProgDlg = IIf(ApConfigBasic.ProgDebugLevel = eProgDebugLevel.K_NoDebug, 0, 1)

            'localize input layers from framework
            Dim pLayers As New ApFramework.ApLayers
            Dim pLayer As ApFramework.ApLayer
            Dim pFields As ApFramework.ApFields
            Dim pField As ApFramework.ApField

            'NetworkPoly
            pLayer = pLayers.Create("NetworkPoly", True, ApFramework.ApLayer.ApLayerType.eFeatureLayer, _
                    ApFramework.ApLayer.ApLayerCreation.eUseExistingLayer, Nothing, esriGeometryType.esriGeometryPolygon, _
                    esriFeatureType.esriFTSimple, False)
            pLayers.Add(pLayer, pLayer.TagName)
            With pLayer
                pFields = .Fields
                pField = pFields.Create("NAME", ApFramework.ApField.ApFieldMustExist.eMustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)
            End With

            'CUPolygon
            pLayer = pLayers.Create("CUPolygon", True, ApFramework.ApLayer.ApLayerType.eFeatureLayer, _
                    ApFramework.ApLayer.ApLayerCreation.eUseExistingLayer, Nothing, esriGeometryType.esriGeometryPolygon, _
                    esriFeatureType.esriFTSimple, False)
            pLayers.Add(pLayer, pLayer.TagName)
            With pLayer
                pFields = .Fields
                pField = pFields.Create("NAME", ApFramework.ApField.ApFieldMustExist.eMustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)
            End With

            '-------add output cataloging unit layers
            'CU ImpactTrace
            pLayer = pLayers.Create("CUImpactTrace", True, _
                ApFramework.ApLayer.ApLayerType.eFeatureLayer, _
                ApFramework.ApLayer.ApLayerCreation.eUseExistingLayer, Nothing, _
                esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True)
            pLayers.Add(pLayer, pLayer.TagName)
            With pLayer
                pFields = .Fields
                pField = pFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                    esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("COMID", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                              esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
            End With

            'CU Trace Path : has to be set up before tracepaththemes are added.
            'this theme is not recreated, inherits from input.
            pLayer = pLayers.Create("CUTracePath", True, ApFramework.ApLayer.ApLayerType.eTableView, _
                ApFramework.ApLayer.ApLayerCreation.eUseExistingLayer, Nothing, esriGeometryType.esriGeometryAny, _
                esriFeatureType.esriFTSimple, True)
            pLayers.Add(pLayer, pLayer.TagName)
            'add fields
            With pLayer
                pFields = .Fields
                pField = pFields.Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                    esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SEQUENCEID", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                                esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("GNIS_NAME", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                                esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("DISTANCE", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                                esriFieldType.esriFieldTypeDouble)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("CUMDIST", ApFramework.ApField.ApFieldMustExist.eMustExist, _
                                esriFieldType.esriFieldTypeDouble)
                pFields.Add(pField, pField.TagName)
            End With

            '-------add output layer : recreate same layer name will write over the already created layer
            'ImpactTrace
            pLayer = pLayers.Create("ImpactTrace", False, _
                ApFramework.ApLayer.ApLayerType.eFeatureLayer, _
                ApFramework.ApLayer.ApLayerCreation.eCreateTable, Nothing, _
                esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            pLayers.Add(pLayer, pLayer.TagName)
            With pLayer
                pFields = .Fields
                pField = pFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                    esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("IMPACTID", ApFramework.ApField.ApFieldMustExist.eAdd, _
              esriFieldType.esriFieldTypeInteger)
                pFields.Add(pField, pField.TagName)
            End With

            'Trace Path
            pLayer = pLayers.Create("TracePath", False, ApFramework.ApLayer.ApLayerType.eTableView, _
                ApFramework.ApLayer.ApLayerCreation.eCreateTable, Nothing, esriGeometryType.esriGeometryAny, _
                esriFeatureType.esriFTSimple, False)
            pLayers.Add(pLayer, pLayer.TagName)
            'need to create trace path table for in memory.
            'add fields
            With pLayer
                pFields = .Fields
                pField = pFields.Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                    esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SEQUENCEID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("GNIS_NAME", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("DISTANCE", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeDouble)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("CUMDIST", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeDouble)
                pFields.Add(pField, pField.TagName)
            End With

            'Trace Path Details: recreate same layer name will write over the already created layer
            pLayer = pLayers.Create("TracePathDetails", False, ApFramework.ApLayer.ApLayerType.eTableView, _
                ApFramework.ApLayer.ApLayerCreation.eCreateTable, Nothing, esriGeometryType.esriGeometryAny, _
                esriFeatureType.esriFTSimple, False)
            pLayers.Add(pLayer, pLayer.TagName)
            'need to create trace path details table for in memory.
            'add fields
            With pLayer
                pFields = .Fields
                pField = pFields.Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                    esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SEQUENCEID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeInteger)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("COMID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                         esriFieldType.esriFieldTypeInteger)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("GNIS_ID", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeString)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("GNIS_NAME", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeString)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("REACHCODE", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeString)

                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("LENGTHKM", ApFramework.ApField.ApFieldMustExist.eAdd, _
                                esriFieldType.esriFieldTypeDouble)
                pFields.Add(pField, pField.TagName)
            End With


            'show form and get input
            Dim apResults As New dCollection
            ' The form's title, help file, help topic, help command, target map name and
            ' configuration node name are each passed under a key taken from a framework resource
            ' string.
            With apResults
                .Add(Me.m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormTitle))
                .Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormhelpFile))
                .Add(Me.m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormhelpTopic))
                .Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormhelpCommand))
                .Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormMapName))
                .Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eKeyFormConfigFileName))

            End With

            'Show form and get input
            apResults = ApConfigWork.apProgMgr.GetApLayersByCollection(pLayers, apResults)
            'Check if apresults has a valid collection
            If apResults Is Nothing Then
                Dim ErrorMess As String
                ErrorMess = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(ErrorMess)
            End If

            'check value of item 0, if nothing check value of item 1
            'if item 1 has value check if it is a user cancel
            m_apLayers = CType(apResults.GetValue(0), ApFramework.ApLayers)
            ' If item 0 is Nothing and item 1 is also Nothing, or is an ApError whose message is
            ' 20000, the code falls through without a message and m_apLayers stays Nothing. The
            ' tool then stays inert until the next OnClick.
            If m_apLayers Is Nothing Then
                Dim pError As ApError
                pError = CType(apResults.GetValue(1), ApError)
                If Not pError Is Nothing Then
                    Dim ErrorMess As String
                    ErrorMess = "Problem with input themes.  Operation cancelled!"
                    If pError.Message <> CStr(20000) Then
                        ErrorMess = pError.ToString & " " & ErrorMess
                        Throw New System.ApplicationException(ErrorMess)
                    End If
                End If
            Else
                If m_apLayers.Count() = 0 Then
                    Dim ErrorMess As String
                    ErrorMess = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(ErrorMess)
                End If
            End If

        Catch ex As Exception
            'return from error
            MsgBox(ex.Message, MsgBoxStyle.Information, "ImpactTraceWp")

        End Try
    End Sub

    ''' <summary>
    ''' Runs one trace from m_point and writes its results. It first makes sure both data folders
    ''' exist, then calls doRaindropTrace. Inside one edit operation it creates the ImpactTrace
    ''' feature, the TracePathDetails and TracePath rows, and finally the appended rows of the
    ''' traced cataloging-unit path. It returns 0 on success and also when no folder is chosen. On
    ''' an exception it discards the edits, shows the exception and rethrows it. The Finally block
    ''' refreshes the view and releases the COM objects on every exit.
    ''' </summary>
    Public Function ImpactTraceWk(ByVal apLayers As ApFramework.ApLayers, ByVal title As String) As Long
        Dim pWorkspace As IWorkspace = Nothing
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Try

            Dim pFWLayer As ApFramework.ApLayer
            Dim sNetworkName As String = "HYDRO_NET"
            Dim cfgNode As Xml.XmlNode
            Dim pXMLNodeName As String

            '----build missing user input -------if search path is not given
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then
                Dim searchpath As New FolderBrowserDialog
                searchpath.Description = "Select the data path to the preprocessed cataloging units"
                searchpath.ShowNewFolderButton = False
                searchpath.ShowDialog()
                m_globaldatapath = searchpath.SelectedPath
                searchpath.Dispose()
                searchpath = Nothing

                pXMLNodeName = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                      "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']" & _
                      "/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                      "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"

                cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(pXMLNodeName)
                If Not cfgNode Is Nothing Then
                    cfgNode.InnerText = m_globaldatapath
                End If
            End If

            ' Cancelling the dialog leaves SelectedPath empty. The function then leaves through LR
            ' with its default return value of 0 and no message.
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then
                GoTo LR

            End If
            '-----for network search path--------------------------
            If m_networkdatapath = "" Or Not Directory.Exists(m_networkdatapath) Then
                Dim searchpath2 As New FolderBrowserDialog
                searchpath2.Description = "Select the data path to the network cataloging units"
                searchpath2.ShowNewFolderButton = False
                searchpath2.ShowDialog()
                m_networkdatapath = searchpath2.SelectedPath
                searchpath2.Dispose()
                searchpath2 = Nothing

                pXMLNodeName = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
                      "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']" & _
                      "/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']" & _
                      "/ApFunction[@TagName='NHDTrace']/" & ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkName & "']/DataPath"

                cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(pXMLNodeName)
                If Not cfgNode Is Nothing Then
                    cfgNode.InnerText = m_networkdatapath

                End If

            End If
            ' Same silent exit with a return value of 0 when no network folder is chosen.
            If m_networkdatapath = "" Or Not Directory.Exists(m_networkdatapath) Then
                GoTo LR
            End If


            '-----------------------------------------------------------------------
            Dim SearchTolScale As Double
            Dim SearchTolScaleGeo As Double
            Dim Storepath As String

            SearchTolScale = 15             'number from config indicates search tolerance for finding the dataset that the custom point is in
            SearchTolScaleGeo = 0.05         'this is for geographic coordinates, the other is projected
            Storepath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & _
               "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']" & _
               "/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']"
            '-----------------
            Dim traceHash As Hashtable

            ' All trace inputs travel to doRaindropTrace in this hashtable. Its results come back
            ' in the returned one under the keys RETURNMSG, TRACEPATH, FIELDLIST, DISTTONETWORK,
            ' CUTRACEPATHCURSOR and INTERSECTPOINT.
            traceHash = New Hashtable

            Call ApConfigBasic.HashtableAddValue(traceHash, "XMLPATH", "", False)              'path to impact function
            Call ApConfigBasic.HashtableAddValue(traceHash, "XMLCONFIG", "ArcHydroTools.xml", False)
            Call ApConfigBasic.HashtableAddValue(traceHash, "SearchTolScale", SearchTolScale, False)           'number from config indicates search tolerance for finding the dataset that the custom point is in
            Call ApConfigBasic.HashtableAddValue(traceHash, "SearchTolScaleGeo", SearchTolScaleGeo, False)     'this is for geographic coordinates, the other is projected
            Call ApConfigBasic.HashtableAddValue(traceHash, "NetworkName", sNetworkName, True)          'network name
            Call ApConfigBasic.HashtableAddValue(traceHash, "CustomFunctionNode", Storepath, True)      'storage node containing reference to xmlfunction (K_PrgParams Node of ArcHydroTools.xml)
            Call ApConfigBasic.HashtableAddValue(traceHash, "GLOBALLAYERS", apLayers, True)
            ' The returned hashtable replaces traceHash, so every later read comes from the trace
            ' output rather than from the inputs set above.
            traceHash = ApConfigImpact.doRaindropTrace(m_point, m_map, True, traceHash)

            'check if multiple dataset command returned error
            Dim rMsg As String
            rMsg = ApConfigBasic.HashtableGetString(traceHash, "RETURNMSG", "")
            ' A non-empty RETURNMSG is shown but does not stop processing; the steps below still
            ' run on whatever the trace returned.
            If Not rMsg = "" Then
                MsgBox(rMsg, MsgBoxStyle.OkOnly, m_caption)
            End If
            '----------------------------------------------

            Dim pFeatClass As IFeatureClass

            'adding the tpath line to the table
            '________________________________________________________________________________________________________'

            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow

            Dim pF2pLayer As ApFramework.ApLayer
            Dim F2pTable As ITable
            Dim F2pField As ApFramework.ApField
            Dim pGNIS_NameField As ApFramework.ApField
            Dim pF2pDistanceField As ApFramework.ApField
            Dim pF2pCumDistField As ApFramework.ApField

            pFWLayer = apLayers.GetApLayerByTagName("ImpactTrace")   'Get the impact trace layer
            pFeatClass = CType(pFWLayer.pLayer, IFeatureLayer).FeatureClass()    'Get the featureclass from the impact trace layer
            ' UpdateFieldsIndex is called on each layer before any of its ApField.index values are
            ' used below.
            pFWLayer.Fields.UpdateFieldsIndex(pFeatClass)
            Dim pFieldHydroID As ApFramework.ApField
            Dim pFieldImpactID As ApFramework.ApField
            pFieldHydroID = pFWLayer.Fields.GetApFieldByTagName("HYDROID")
            pFieldImpactID = pFWLayer.Fields.GetApFieldByTagName("IMPACTID")

            pWorkspace = CType(pFeatClass, IDataset).Workspace
            ' Editing starts on the workspace of the ImpactTrace feature class. Every create
            ' below, including the TracePath and TracePathDetails rows, happens inside this one
            ' operation and is saved together by StopEditing(True).
            ApConfigWork.Editor.StartEditing(pWorkspace)          'editing was started by the workspace of ImpactTrace layer as shown above
            ApConfigWork.Editor.StartOperation()

            'begin to create new trace path features, add to ImpactTrace table and TracePath table
            Dim PointLine As ESRI.ArcGIS.Geometry.IPolyline
            ' TRACEPATH is the polyline returned by the trace; it becomes the shape of a single
            ' new ImpactTrace feature.
            PointLine = ApConfigBasic.HashtableGetValue(traceHash, "TRACEPATH", Nothing, True)
            Dim pImpFeature As IFeature
            pImpFeature = pFeatClass.CreateFeature()
            pImpFeature.Shape = PointLine
            pImpFeature.Store()

            '****Write TracePath to the impact trace layer

            Dim impactID As Object
            ' The HYDROID of the feature just stored links every TracePath and TracePathDetails
            ' row of this trace through FEATUREID.
            impactID = pImpFeature.Value(pFieldHydroID.index)  'get impactID

            'writing to the trace path details table
            Dim pFw2Layer As ApFramework.ApLayer
            Dim pTable2 As ITable

            Dim pFw4Layer As ApFramework.ApLayer


            pFw2Layer = apLayers.GetApLayerByTagName("TracePathDetails")
            pTable2 = pFw2Layer.pTable
            pFw2Layer.Fields.UpdateFieldsIndex(pTable2)

            'get a set of pathfields
            Dim pPath2Field As ApFramework.ApField
            Dim pPath2SeqField As ApFramework.ApField
            Dim pPath2GNISNameField As ApFramework.ApField

            pPath2Field = pFw2Layer.Fields.GetApFieldByTagName("FEATUREID")
            pPath2SeqField = pFw2Layer.Fields.GetApFieldByTagName("SEQUENCEID")
            pPath2GNISNameField = pFw2Layer.Fields.GetApFieldByTagName("GNIS_NAME")

            '******************Now write to the trace path
            'trace path layer ----------for impacted cus
            pFw4Layer = apLayers.GetApLayerByTagName("TracePath")
            Dim pTable4 As ITable
            pTable4 = pFw4Layer.pTable
            pFw4Layer.Fields.UpdateFieldsIndex(pTable4)

            'get a set of pathfields

            Dim pFieldFeature4 As ApFramework.ApField
            Dim pFieldSequence5 As ApFramework.ApField
            Dim pFieldGNIS_Name As ApFramework.ApField
            Dim pFieldDistance3 As ApFramework.ApField
            Dim pFieldCumDist2 As ApFramework.ApField

            pFieldFeature4 = pFw4Layer.Fields.GetApFieldByTagName("FEATUREID")
            pFieldSequence5 = pFw4Layer.Fields.GetApFieldByTagName("SEQUENCEID")
            pFieldGNIS_Name = pFw4Layer.Fields.GetApFieldByTagName("GNIS_NAME")
            pFieldDistance3 = pFw4Layer.Fields.GetApFieldByTagName("DISTANCE")
            pFieldCumDist2 = pFw4Layer.Fields.GetApFieldByTagName("CUMDIST")


            'get the value of the networklayer linear unit as a conversion factor
            '***distance is in map units, multiply this conversion factor to get to the configured unit
            Dim sDistUnits As String
            sDistUnits = ""

            ' Storepath is extended here to the NHDTrace DistanceUnit node. Its earlier value was
            ' already handed to the trace as CustomFunctionNode.
            Storepath = Storepath & "/ApFunction[@TagName='NHDTrace']/DistanceUnit"


            cfgNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(Storepath)
            If Not cfgNode Is Nothing Then
                ' The unit text is trimmed and upper-cased, so " km " matches KM.
                sDistUnits = Trim(UCase(cfgNode.InnerXml))
            End If

            Dim DistMapUnits As Double
            Dim otherUnits As ApFramework.ApConfigBasic.OtherUnit
            Dim pGeoDataSet As IGeoDataset

            DistMapUnits = 1                'initialize to 1
            pGeoDataSet = CType(pFeatClass, IGeoDataset)

            ' With no DistanceUnit node, DistMapUnits stays 1 and distances are written in the
            ' dataset's own units.
            If sDistUnits = "" Then
            Else

                ' The codes M, KM, MI and FT each select a unit; any other code falls back to
                ' Meter.
                Select Case sDistUnits
                    Case "M" : otherUnits = ApConfigBasic.OtherUnit.Meter
                    Case "KM" : otherUnits = ApConfigBasic.OtherUnit.Kilometer
                    Case "MI" : otherUnits = ApConfigBasic.OtherUnit.Mile
                    Case "FT" : otherUnits = ApConfigBasic.OtherUnit.Foot
                    Case Else : otherUnits = ApConfigBasic.OtherUnit.Meter
                End Select

                Dim DistMeters As Double, unitconv As String, unitname As String
                DistMeters = 1
                unitconv = ""
                unitname = ""
                ' After this call, the value held in DistMapUnits multiplies every DISTTONETWORK
                ' and FIELDLIST distance below. For example, a factor of 0.001 turns 2500 into
                ' 2.5.
                ApHydro.ApConfig.getDatasetLinearUnitConv(pGeoDataSet, otherUnits, DistMapUnits, DistMeters, unitconv, unitname)
            End If

            '*****------write impacted flowlines with path information

            '______________________________________________________________
            Dim nField As Integer, sFields() As String, pRow2 As IRow, pRow4 As IRow
            Dim ss() As String  'For string parsing
            Dim n As Integer  'Loop counter
            Dim nNameField As Integer
            Dim nDistField As Integer
            Dim nFieldSequencePath2 As Integer
            Dim dDatasetDist As Double
            Dim nStream As Double

            Dim sFieldName As String
            Dim sValue As String
            Dim pField As ApFramework.ApField

            Dim nCumDist As Double
            Dim bIsNewLink As Boolean

            'hashtable to store field sequence and field index value pairs
            Dim hashFieldsToCUFields As Hashtable
            Dim hashFieldsToImpactFields As Hashtable

            ' nCumDist accumulates converted distances across all TracePath rows.
            ' nFieldSequencePath2 starts at 1 because sequence 0 is taken by the DISTTONETWORK
            ' row.
            nCumDist = 0
            nFieldSequencePath2 = 1
            bIsNewLink = False
            sValue = ""
            hashFieldsToCUFields = New Hashtable
            hashFieldsToImpactFields = New Hashtable

            'Get data from hashtable
            sFields = CType(ApConfigBasic.HashtableGetValue(traceHash, "FIELDLIST", Nothing, True), String())
            ' DISTTONETWORK, which defaults to 0, becomes both the DISTANCE and the CUMDIST of the
            ' sequence-0 TracePath row.
            dDatasetDist = CDbl(ApConfigBasic.HashtableGetValue(traceHash, "DISTTONETWORK", 0, True))

            'get the cursor for the original tracepath to read data from and iterate into new dataset
            pCursor = CType(ApConfigBasic.HashtableGetValue(traceHash, "CUTRACEPATHCURSOR", Nothing, True), ICursor)

            '----make sure the path layer fields --------------
            ' fields used for populating records for TracePath and TracePath Detail
            If Not sFields Is Nothing Then
                '-----note that columns and value strings are mixed together
                ss = Split(sFields(0), "|")
                ' FIELDLIST row 0 holds the column names and rows 1 onward hold the values, all
                ' '|'-delimited. For the header COMID|GNIS_NAME|DISTANCE this loop sets nNameField
                ' to 1 and nDistField to 2. The name column counts only if TracePathDetails also
                ' has that field. If a column is absent, its index stays 0 and the first column is
                ' used in its place.
                For nField = 0 To ss.Length - 1
                    sFieldName = ss(nField)
                    pField = pFw2Layer.Fields.GetApFieldByTagName(sFieldName)
                    If Not pField Is Nothing Then
                        Call ApConfigBasic.HashtableAddValue(hashFieldsToCUFields, nField, pField.index, True)
                        If Trim(UCase(sFieldName)) = "GNIS_NAME" Then nNameField = nField
                    End If

                    If Trim(UCase(sFieldName)) = "DISTANCE" Then nDistField = nField
                    pField = pFw4Layer.Fields.GetApFieldByTagName(sFieldName)
                    If Not pField Is Nothing Then
                        Call ApConfigBasic.HashtableAddValue(hashFieldsToImpactFields, nField, pField.index, True)
                    End If
                Next

                'set up console for results
                pRow2 = pTable2.CreateRow
                ss = Split(sFields(1), "|")
                sValue = ss(nNameField)                             'ss(nNameField) is the name for the new found water body
                If sValue = "" Then sValue = "Unnamed stream"
                pRow2.Value(pPath2Field.index) = impactID
                pRow2.Value(pPath2SeqField.index) = 0
                pRow2.Value(pPath2GNISNameField.index) = sValue
                pRow2.Store()

                pRow4 = pTable4.CreateRow
                pRow4.Value(pFieldFeature4.index) = impactID
                pRow4.Value(pFieldSequence5.index) = 0              'sequence is the path number
                pRow4.Value(pFieldGNIS_Name.index) = sValue
                pRow4.Value(pFieldDistance3.index) = dDatasetDist * DistMapUnits
                pRow4.Value(pFieldCumDist2.index) = dDatasetDist * DistMapUnits
                pRow4.Store()
                ' Seeding nCumDist here makes every later CUMDIST include DISTTONETWORK.
                nCumDist = nCumDist + dDatasetDist * DistMapUnits

                'now traverse the path to get the results
                For nField = 1 To sFields.Length - 1
                    ss = Split(sFields(nField), "|")

                    pRow2 = pTable2.CreateRow
                    ' A new TracePath row starts on the first value row and whenever the name
                    ' differs from the previous row's name, which sValue still holds at this
                    ' point. After an unnamed row, only a named row starts a new record. Example
                    ' with names Red River, Red River and an empty name: rows 1 and 2 share one
                    ' record, and row 3 starts a second record named Unnamed stream.
                    If nField = 1 Then
                        pRow4 = pTable4.CreateRow
                        bIsNewLink = True
                    ElseIf sValue = "Unnamed stream" Then
                        'check for a gnis name of the new field
                        If Trim(ss(nNameField)) <> "" Then
                            pRow4 = pTable4.CreateRow
                            bIsNewLink = True
                        End If
                    Else
                        If sValue <> ss(nNameField) Then
                            pRow4 = pTable4.CreateRow
                            bIsNewLink = True
                        End If
                    End If

                    pRow2.Value(pPath2Field.index) = impactID
                    pRow2.Value(pPath2SeqField.index) = nField
                    ' sValue is replaced only after the new-link test above, so that test always
                    ' compares against the preceding row's name.
                    sValue = Trim(ss(nNameField))
                    If sValue = "" Then sValue = "Unnamed stream"
                    pRow2.Value(pPath2GNISNameField.index) = sValue

                    '-------loop through tracepathDetail fields
                    'begin to write to the record fields of the table for the impact feature
                    For n = 0 To ss.Length - 1
                        ' Every column except the name is copied as text into its mapped
                        ' TracePathDetails field. The IsNumeric test skips columns with no
                        ' mapping, and any write error is ignored so that one bad value does not
                        ' stop the row.
                        If Not n = nNameField Then
                            Try
                                If (IsNumeric(ApConfigBasic.HashtableGetValue(hashFieldsToCUFields, n, Nothing, True))) Then
                                    pRow2.Value(ApConfigBasic.HashtableGetValue(hashFieldsToCUFields, n, Nothing, True)) = ss(n)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    pRow2.Store()
                    'continue on the Path Details
                    'now go to tracepath layer-----------------
                    If bIsNewLink = True Then 'create a new row in the tracepath table for the new link
                        pRow4.Value(pFieldFeature4.index) = impactID
                        pRow4.Value(pFieldSequence5.index) = nFieldSequencePath2
                        pRow4.Value(pFieldGNIS_Name.index) = sValue
                        ' A non-numeric distance throws here and ends the whole trace through the
                        ' outer Catch; only the cumulative addition below ignores such a value.
                        nStream = CDbl(ss(nDistField)) * DistMapUnits
                        pRow4.Value(pFieldDistance3.index) = nStream
                        nFieldSequencePath2 = nFieldSequencePath2 + 1
                        bIsNewLink = False
                    Else
                        nStream = nStream + CDbl(ss(nDistField)) * DistMapUnits
                        pRow4.Value(pFieldDistance3.index) = nStream
                    End If

                    Try
                        nCumDist = nCumDist + CDbl(ss(nDistField)) * DistMapUnits
                    Catch ex As Exception
                    End Try

                    ' CUMDIST is the running total since sequence 0. With DISTTONETWORK 0.5 and
                    ' rows of 2.0, 3.0 and 1.5, nCumDist goes 0.5, 2.5, 5.5 and 7.0, so the Red
                    ' River record ends at 5.5 and the Unnamed stream record at 7.0.
                    pRow4.Value(pFieldCumDist2.index) = nCumDist
                    pRow4.Store()
                Next
            End If

            'make a cutracepath
            pF2pLayer = apLayers.GetApLayerByTagName("CUTracePath")

            'Add localized input layers from framework
            F2pTable = pF2pLayer.pTable

            ' When the CUTracePath table is not bound, its field lookups are skipped and the copy
            ' loop below does not run.
            If F2pTable Is Nothing Then
            Else
                ' Field indexes are taken from this table but applied to rows from the trace's
                ' CUTRACEPATHCURSOR, so those rows need the same field layout.
                pF2pLayer.Fields.UpdateFieldsIndex(F2pTable)

                F2pField = pF2pLayer.Fields.GetApFieldByTagName("FEATUREID")
                F2pField = pF2pLayer.Fields.GetApFieldByTagName("SEQUENCEID")
                pGNIS_NameField = pF2pLayer.Fields.GetApFieldByTagName("GNIS_NAME")
                pF2pDistanceField = pF2pLayer.Fields.GetApFieldByTagName("DISTANCE")
                pF2pCumDistField = pF2pLayer.Fields.GetApFieldByTagName("CUMDIST")

            End If

            'Set up console for results

            If Not pCursor Is Nothing AndAlso Not F2pTable Is Nothing Then
                ' Each cursor row is appended after the new path records. Sequence numbers
                ' continue from nFieldSequencePath2, DISTANCE is copied unchanged, and CUMDIST is
                ' the row's own CUMDIST plus the total so far, for example 7.0 + 12.0 = 19.0.
                ' These copied values are not multiplied by DistMapUnits.
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing
                    pRow4 = pTable4.CreateRow
                    pRow4.Value(pFieldFeature4.index) = impactID
                    pRow4.Value(pFieldSequence5.index) = nFieldSequencePath2
                    ''----------name and others
                    pRow4.Value(pFieldGNIS_Name.index) = pRow.Value(pGNIS_NameField.index)
                    pRow4.Value(pFieldDistance3.index) = pRow.Value(pF2pDistanceField.index)
                    pRow4.Value(pFieldCumDist2.index) = nCumDist + pRow.Value(pF2pCumDistField.index)
                    nFieldSequencePath2 = nFieldSequencePath2 + 1
                    pRow4.Store()
                    pRow = pCursor.NextRow
                Loop
                '----release cursor
                If Not pCursor Is Nothing Then
                    ' Setting pCursor to Nothing after the release keeps the Finally block from
                    ' releasing it a second time.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End If
            ' The operation is closed and the edits saved only after every row has been written.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            Dim impactPoint As IPoint
            ' When the trace returns an INTERSECTPOINT, it is drawn as a second graphic point.
            impactPoint = ApConfigBasic.HashtableGetValue(traceHash, "INTERSECTPOINT", Nothing, True)
            If Not impactPoint Is Nothing Then
                ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(impactPoint, m_map, 12, Nothing, 0, "pnt", False, 0, False)
            End If

            ImpactTraceWk = 0
            MsgBox("Impact Trace successfully completed", MsgBoxStyle.OkOnly, m_caption)

            GoTo LR
        Catch ex As Exception
            ' Edits are discarded only if the session is still open. The full exception text is
            ' then shown and the exception rethrown to OnMouseUp, which ignores it, so that caller
            ' never receives the 20003 return value.
            If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
            ImpactTraceWk = 20003
            Throw ex

        Finally
            ' Runs on every exit, including the jumps to LR, so the view is refreshed even when no
            ' trace ran.
            m_activeview.Refresh()
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Releases the workspace reference obtained from the ImpactTrace feature class.
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try
LR:
    End Function

 End Class
