' Provides an ArcMap map tool that splits a subbasin at a clicked point, or with Shift held
' removes project points near the click. OnCreate sets the caption, bitmap, cursor and
' configuration. OnClick captures the focus map, active view, graphics container and progress
' manager, which OnMouseUp then relies on, so the tool must be clicked before the map is.
' OnMouseUp resolves the required layers, marks the click with a red "UserPnt" graphic and checks
' that exactly one subbasin contains it. It then either deletes project points or opens an edit
' session and hands a hashtable of context to HMSFunctions.doRiverSplit. The text "20000" acts as
' a cancel marker that both exception handlers recognize and suppress.
Imports System.Collections
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports System.Data
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.HyphaFactory
Imports ESRI.PRIREFEN.ApHydro.HectorFactory
Imports ESRI.PRIREFEN.ApHydro.HspfLinkFactory
Imports ESRI.PRIREFEN.ApHydro.HspfDBFactory
Imports ESRI.PRIREFEN.ApHydro.HspfBinFactory
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

<ComClass(SubbasinDivideTool.ClassId, SubbasinDivideTool.InterfaceId, SubbasinDivideTool.EventsId)> _
Partial Public Class SubbasinDivideTool
#Region "Registration"
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' These GUIDs give the COM identity named in the ComClass attribute; a changed ClassId
    ''' registers as a different component.
    ''' </summary>
    Public Const ClassId As String = "B44C724D-7830-49B0-8059-A6767D4C748F"
    Public Const InterfaceId As String = "BE5A630D-DABE-48C2-AA3B-2096A01DF5DA"
    Public Const EventsId As String = "40B890D4-90F0-4047-A05F-AD212216BF48"

    ' The logic contained in the Register function is necessary for the current version 
    ' of the COM Category utility to complete successfully (even though these methods 
    ' are not explicitly called by any code in this project).

    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Adds the registry key to the ArcMap commands category so the tool can be found in
        ' ArcMap's customize dialog.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Removes the category entry added by Reg when the assembly is unregistered.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region
    Friend WithEvents fileDlg As FolderBrowserDialog

    ''' <summary>
    ''' Set from the hook in OnCreate; OnClick, OnMouseUp and the edit checks all use it.
    ''' </summary>
    Private m_app As IApplication
    Private m_editor As IEditor
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Assigned only in OnClick, so a change of focus map is not seen until the tool is clicked
    ''' again.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions

    Private m_graphCon As IGraphicsContainer
    ''' <summary>
    ''' Last click in map coordinates; it is both drawn as the user graphic and passed to the split
    ''' as "USERPNT".
    ''' </summary>
    Private m_point As IPoint

    ''' <summary>
    ''' Feeds the help URL that FindLayers builds.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework.ApUtilsGen
    ''' <summary>
    ''' Filled lazily from ApConfigWork.apProgMgr in OnClick; FindLayers and the edit path
    ''' dereference it.
    ''' </summary>
    Private m_progMgr As ApProgworkMgr
    Private m_MapName As String
    Private mxDoc_ActiveViewChangedEvt As IDocumentEvents_ActiveViewChangedEventHandler
    Private mxDoc_MapsChangeEvt As IDocumentEvents_MapsChangedEventHandler
    ''' <summary>
    ''' Holds the subbasin HydroID as text before parsing.
    ''' </summary>
    Private s As String

    ''' <summary>
    ''' Handles the Active View changes
    ''' </summary>
    Private Sub MxDoc_ActiveViewChanged()
    End Sub

    ''' <summary>
    ''' Handles the  MapsChanged event
    ''' </summary>
    Private Sub MxDoc_MapsChanged()
    End Sub

    ''' <summary>
    ''' Contructor
    ''' </summary>
    Public Sub New()


    End Sub

    ''' <summary>
    ''' Creates the Subbasin Divide as Tool when it is instantiated
    ''' </summary>
    ''' <param name="hook">the hook Object</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Any failure during setup is caught here, so creation still completes with whatever
        ' members were already set.
        Try
            ' ArcMap passes its application object as the hook; the document comes from it.
            m_app = CType(hook, IApplication)
            m_doc = CType(m_app.Document, IMxDocument)

            ' to check and reload layers
            RerouteEvents()

            'have to be look up with the tool name from the config file
            m_category = HMSConfig.ToolsCategory
            ' Second parameter should be the external tooltip name from the configuration file.
            m_caption = "Subbasin Divide"
            ' The status text describes both modes; Shift+Click corresponds to Shift = 1 in
            ' OnMouseUp.
            m_message = "Click=Subdivide a Basin,Shift+Click=Remove Point."
            m_name = m_category & "_" & m_caption   ' unique ID
            m_toolTip = m_caption

            ' Configuration must be loaded before helpFileName is read on the next line.
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName

            ' The name must match the embedded bitmap's full resource name; if it does not, the
            ' stream is Nothing and the Bitmap constructor throws into the catch.
            Dim myStream As Stream = Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.FendeTo.SubbasinDivide.bmp")
            m_bitmap = New System.Drawing.Bitmap(myStream)

            ' A cross cursor is used for picking points on the map.
            m_cursor = Cursors.Cross
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass()
        Catch ex As System.Exception
        End Try
    End Sub


    ''' <summary>
    ''' Occurs when this Subbasin Divide  Command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' The map, view and graphics container captured here are the ones OnMouseUp works
            ' against.
            m_map = m_doc.FocusMap
            m_MapName = m_map.Name
            m_activeview = CType(m_map, IActiveView)

            ' An unsaved document aborts the click by throwing the "20000" marker, which the catch
            ' below swallows without a message.
            Dim saved As Boolean = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)

            If Not saved Then
                Dim errMsg As String
                errMsg = CStr(20000)
                Throw New ApplicationException(errMsg)
            End If

            m_graphCon = m_activeview.GraphicsContainer

            ' Fetched once and reused on later clicks.
            If m_progMgr Is Nothing Then
                m_progMgr = ApConfigWork.apProgMgr
            End If
            If m_helpTopic = "" Then
                ' Looks up the help topic for "Subbasin Divide" under the HMS configuration node
                ' and falls back to the caption when none is configured.
                m_helpTopic = m_progMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                "Subbasin Divide", _
                ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncHelpKey), "", "")

                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

            ' FindLayers turns spaces into underscores, so "Basin Subdivision" becomes the anchor
            ' "Basin_Subdivision".
            m_helpTopic = "Basin Subdivision"

            ' The Finally block resets the cursor to Cross, so the wait cursor lasts only while
            ' this setup runs.
            m_cursor = Cursors.WaitCursor

        Catch ex As System.Exception
            ' The comparison ignores case; a cancel marker produces no message, and any other
            ' error is shown.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) = 0 Then
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            m_cursor = Cursors.Cross
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when a mouse button is released over the map
    ''' </summary>
    ''' <param name="Button"></param>
    ''' <param name="Shift"></param>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Set from doRiverSplit's result; the Finally block uses it to choose between saving and
        ' aborting the edits.
        Dim doStartEdit As Boolean
        ' Assigned only on the split path, just before the editor starts; the Finally block stops
        ' the editor only when it is set.
        Dim pInWorkspace As IWorkspace
        Dim editOK As Boolean
        Dim myApLayers As ApLayers
        Dim pMessage As String
        Dim myHashTable As Hashtable
        Dim layerUP As ApLayer
        Dim layerSV As ApLayer
        Dim layerGP As ApLayer
        Dim pUPFC As IFeatureClass
        Dim pDataset As IDataset
        Dim pUPFeatureCursor As IFeatureCursor
        Dim pSVFeatureCursor As IFeatureCursor
        Try

            ' clear existing user-input graphics
            m_utilsGen.RemoveElementsByName(m_map, "UserPnt")

            Dim myDisplay As IScreenDisplay
            Dim myMxApp As IMxApplication
            Dim myDispTransform As IDisplayTransformation

            ' too ckecng if user clicked on map and then clicked on any tool,  
            ' then  error message was coming
            ' because mApp is nothing
            Dim ok4Execute As Boolean = False
            ' Only the left button (1) resolves layers; any other button leaves ok4Execute False,
            ' so the method just clears the graphic in Finally.
            If Button = 1 Then
           
                ' AllLayersOk fills myApLayers when the layers are already resolved; otherwise
                ' FindLayers builds them and may prompt the user.
                If m_hmsFunctions.AllLayersOk(myApLayers) Then
                    ok4Execute = True
                Else
                    ' FindLayers returns 1 on cancel (silent marker), 0 on success and 2 on error,
                    ' which is reported below.
                    Select Case FindLayers(myApLayers)
                        Case 1
                            Dim errMsg As String
                            errMsg = CStr(20000)
                            Throw New ApplicationException(errMsg)

                        Case 0
                            ok4Execute = True

                        Case Else
                            Throw New ApplicationException("Layers are not properly set.")
                    End Select
                End If
            End If

            ' only left-button will do stagePoint
            If (ok4Execute = True) Then

                myMxApp = CType(m_app, IMxApplication)
                myDisplay = myMxApp.Display.FocusScreen
                myDispTransform = myDisplay.DisplayTransformation
                ' Turns the pixel position on the focus screen into map coordinates.
                m_point = myDispTransform.ToMapPoint(X, Y)

                Dim myColor As IColor = m_utilsGen.GetRGBColor(255, 0, 0)
                ' A red circle of size 6 named "UserPnt", so it can be removed by name at the
                ' start of the next click and in Finally.
                m_utilsGen.AddGraphicPoint(m_point, m_map, 6, myColor, esriSimpleMarkerStyle.esriSMSCircle, "UserPnt", True, 0, False)

                m_activeview.Refresh()
                ' These tag names must match the ones registered in FindLayers.
                layerSV = myApLayers.GetApLayerByTagName("Subbasin")
                layerUP = myApLayers.GetApLayerByTagName("River")
                layerGP = myApLayers.GetApLayerByTagName("ProjectPoint")

                Dim sTol As Double
                Dim pEnv As IEnvelope
                Dim xTol As Double

                ' The pick radius is the larger of the document search tolerance and 1/450 of the
                ' view width, so zooming out widens it.
                sTol = m_doc.SearchTolerance
                pEnv = m_activeview.Extent
                ' if m_map extent height is 1800 feet. xTol = 4 feet
                xTol = pEnv.Width / 450
                If (sTol) < xTol Then sTol = xTol


                '' code to find subbasin under the user clicked point
                Dim pUPFeatureLayer As IFeatureLayer

                Dim pSVFeatureLayer As IFeatureLayer
                Dim pSVFC As IFeatureClass

                Dim pSpatialFilter As ISpatialFilter
                pSpatialFilter = New SpatialFilter

                pSVFeatureLayer = CType(layerSV.pLayer, IFeatureLayer)
                pSVFC = pSVFeatureLayer.FeatureClass

                pUPFeatureLayer = CType(layerUP.pLayer, IFeatureLayer)
                pUPFC = pUPFeatureLayer.FeatureClass

                ' Within selects polygons that contain the point; a click exactly on a shared
                ' boundary is not within either subbasin and finds none.
                pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelWithin
                pSpatialFilter.GeometryField = pSVFC.ShapeFieldName
                pSpatialFilter.Geometry = m_point

                Dim pUPFeature As IFeature
                ' A non-recycling cursor keeps pUPFeature valid after the cursor is released
                ' below.
                pUPFeatureCursor = pSVFC.Search(pSpatialFilter, False)
                pUPFeature = pUPFeatureCursor.NextFeature
                If pUPFeature Is Nothing Then
                    Dim sMsg = "No subbasin found for the split point. Please click within a subbasin!"
                    MsgBox(sMsg)
                    ' Exit Sub inside Try still runs Finally, so the user graphic is removed.
                    Exit Sub
                Else
                    ' A second count with the same filter catches overlapping subbasins; more than
                    ' one aborts the split.
                    Dim foundFeatures = pSVFC.FeatureCount(pSpatialFilter)
                    If foundFeatures > 1 Then
                        Dim sMsg = "Multiple subbasins found for the split point." & vbCrLf & _
                            "Zoom in further and click within a subbasin!"
                        MsgBox(sMsg)
                        Exit Sub
                    End If
                End If

                ' releases the feature cursor
                If Not pUPFeatureCursor Is Nothing Then
                    ' The cursor is released early and set to Nothing so Finally does not release
                    ' it again.
                    Runtime.InteropServices.Marshal.ReleaseComObject(pUPFeatureCursor)
                    pUPFeatureCursor = Nothing
                End If

                Dim hydroIDField As ApField = layerSV.Fields.GetApFieldByTagName("HYDROID")
                Dim drainIDField As ApField = layerUP.Fields.GetApFieldByTagName("DRAINID")

                ' Concatenating with "" turns a null field into text that TryParse rejects, which
                ' gives the Null HydroID message; a value of 1234 parses to 1234.
                s = "" & pUPFeature.Value(pSVFC.FindField(hydroIDField.Name))
                Dim subHydroid As Long
                If Long.TryParse(s, subHydroid) = False Then
                    Dim sMsg = "Null HydroID found for the subbasin!"
                    MsgBox(sMsg)
                    Exit Sub
                End If


                'code for point remove
                If Shift = 1 Then
                    Dim pRPFeatureLayer As IFeatureLayer
                    Dim pRPFC As IFeatureClass


                    pRPFeatureLayer = CType(layerGP.pLayer, IFeatureLayer)
                    pRPFC = pRPFeatureLayer.FeatureClass

                    Dim sConfirm = "Confirm to remove the selected point."

                    Dim returnVal As Integer = m_hmsFunctions.RemoveFeaturesOnShape(m_point, pRPFC, _
                            ApConfigWork.Editor, sTol, True, _
                            sConfirm, "Remove project point.", _
                            ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects, "", "NAME")

                    '''' remove the graphics point
                    m_progMgr.pUtils.RemoveElementsByName(m_map, "UserPnt")
                    m_activeview.Refresh()

                    ' Leaving here keeps pInWorkspace Nothing, so Finally does not try to stop an
                    ' editor that this path never started.
                    Exit Sub
                End If

                editOK = False
               
                ' The split needs the shared editor; without it the click ends with a message.
                If ApConfigWork.Editor Is Nothing Then
                    MsgBox("Editor is not properly set.")
                    Exit Sub
                End If

                ' When the edit state check fails, the click ends quietly.
                editOK = m_progMgr.pUtils.ChkEditState(m_app)
                If Not editOK Then Exit Sub

                pDataset = CType(pUPFC, IDataset)
                pInWorkspace = pDataset.Workspace
                ' Opens editing on the workspace that holds the River class; Finally stops it,
                ' saving only when doStartEdit is True.
                ApConfig.startEditor(pInWorkspace, Nothing)
               
                doStartEdit = False
                ' The hashtable is the parameter bag for doRiverSplit. C_MSG goes in empty and is
                ' read back after the call, which is how the split reports back.
                myHashTable = New Hashtable
                myHashTable.Add(HMSConfig.C_APPROGMGR, m_progMgr)
                myHashTable.Add(HMSConfig.C_APPLICATION, m_app)
                myHashTable.Add(HMSConfig.C_MAP, m_map)
                myHashTable.Add(HMSConfig.C_MSG, pMessage)
                myHashTable.Add(HMSConfig.C_NAME, "")
                myHashTable.Add(m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncTableKey), myApLayers)
                myHashTable.Add("ISBATCH", False)
                myHashTable.Add("USERPNT", m_point)
                ' Adds a 5% margin to the pick radius: a tolerance of 4 becomes 4.2.
                myHashTable.Add("SEARCHDIST", sTol * 1.05)

                m_mousecursor.SetCursor(2)
                ' True means the split succeeded and its edits should be kept.
                doStartEdit = HMSFunctions.doRiverSplit(myHashTable)


                pMessage = CType(myHashTable(HMSConfig.C_MSG), String)

                ' A message is shown only when the split left one.
                If pMessage <> "" Then
                    ApConfigBasic.ShowMsg(pMessage, MsgBoxStyle.Information, m_caption, False, -1)
                End If

            End If

            

        Catch ex As System.Exception
            ' As in OnClick, the cancel marker is swallowed and any other error is shown.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) = 0 Then
            Else
                ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, m_caption, False, -1)
            End If
        Finally
            If Not pInWorkspace Is Nothing Then
                If Not ApConfigWork.Editor Is Nothing Then
                    Dim msg As String
                    ' Stops the editor with a save or abort flag; if stopping fails, the user is
                    ' asked to save from ArcMap.
                    If Not ApConfig.tryToStopEditor(pInWorkspace, doStartEdit, IIf(doStartEdit, "Editing Saved.", "Editing Aborted."), 2, 500) Then
                        msg = "Editor could not be stopped. Please save the edits from ArcMap before proceeding!"
                        ApConfigBasic.ShowMsg(msg, MsgBoxStyle.Information, m_caption, False, -1)
                    End If
                End If
                ' The workspace is released only after the editor that uses it has been stopped.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInWorkspace)
            End If


            If Not pUPFC Is Nothing Then
                If Not pDataset Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pDataset)
                End If


                Runtime.InteropServices.Marshal.ReleaseComObject(pUPFC)
                pUPFC = Nothing
            End If

            ' releasing feature cursors
            If Not pUPFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pUPFeatureCursor)
                pUPFeatureCursor = Nothing
            End If

            If Not pSVFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pSVFeatureCursor)
                pSVFeatureCursor = Nothing
            End If

            myHashTable = Nothing

            ' Temporary feature classes are removed only at debug level 0; with debugging on they
            ' are kept, matching the save-files meaning of level 1 in FindLayers.
            If ApConfigBasic.ProgDebugLevel = 0 Then
                m_utilsGen.Try2RemoveTempFeatureClasses(Nothing, "", "")
            End If

            '''' remove the graphics point
            m_utilsGen.RemoveElementsByName(m_map, "UserPnt")
            ' The refresh makes the removed graphic disappear from the view.
            m_activeview.Refresh()
        End Try

    End Sub

    ''' <summary>
    ''' Checks whether the required Layer is present or not
    ''' </summary>
    ''' <param name="m_apLayers">ApLayers to be checked</param>
    ''' <returns>0 if the layers are found, 1 if cancelled, 2 on error</returns>
    Private Function FindLayers(ByRef m_apLayers As ApLayers) As Integer
        Dim fldLayer As ApLayer
        Dim fldFields As ApFields
        Dim fldField As ApField

        Dim AkeyParams As dCollection
        Dim returns As dCollection

        Dim debugLevel As Integer


        ' Any nonzero program debug level collapses to 1.
        debugLevel = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1) ' 1= yes debug/save files
        Dim resultCode As Integer = 0

        Try
            '' put all files to add
            m_apLayers = New ApLayers

            ' add required layers in order
            ' Add Spatial Analysis layers first
            fldLayer = m_apLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.apGridLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            ' Each layer is keyed by its tag name, which OnMouseUp uses to look layers up; all are
            ' required and prompt when they have to be created.
            m_apLayers.Add(fldLayer, fldLayer.TagName)
            fldLayer = m_apLayers.Create("FlowAccGrid", True, ApLayer.ApLayerType.apGridLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            m_apLayers.Add(fldLayer, fldLayer.TagName)
            fldLayer = m_apLayers.Create("StreamLink", True, ApLayer.ApLayerType.apGridLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            m_apLayers.Add(fldLayer, fldLayer.TagName)


            fldLayer = m_apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            m_apLayers.Add(fldLayer, fldLayer.TagName)
            fldLayer = m_apLayers.Create("River", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            ' River must carry an integer DRAINID field.
            fldField = fldLayer.Fields.Create("DRAINID", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeInteger)
            fldLayer.Fields.Add(fldField, fldField.TagName)
            m_apLayers.Add(fldLayer, fldLayer.TagName)
            fldLayer = m_apLayers.Create("Subbasin", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerPromptWhenCreate)
            ' Subbasin must carry an integer HYDROID, which OnMouseUp reads as the subbasin's id.
            fldField = fldLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeInteger)
            fldLayer.Fields.Add(fldField, fldField.TagName)
            m_apLayers.Add(fldLayer, fldLayer.TagName)


            '' add the fields of interest on layers

            fldFields = New ApFields
            fldField = fldFields.Create("HIDORG", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
            fldFields.Add(fldField, fldField.TagName)

            fldField = fldFields.Create("HIDNEW", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
            fldFields.Add(fldField, fldField.TagName)

            fldField = fldFields.Create("STATUS", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
            fldFields.Add(fldField, fldField.TagName)

            fldField = fldFields.Create("DATETIME", ApField.ApFieldMustExist.apFldRequired, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
            fldFields.Add(fldField, fldField.TagName)


            '' set some debugging stuff

            ' put all parameters to the collection
            ' so that layers not checked here can be checked later in apProgMgr
            AkeyParams = New dCollection
            ' Each setting is stored under a resource-string key so that GetApLayersByCollection
            ' can check layers not verified here.
            AkeyParams.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncNameKey))
            ' Builds the help address as application path, help file, "::/", page name, "#" and
            ' the topic with spaces replaced by underscores.
            AkeyParams.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & _
                         Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncHelpFileKey))
            AkeyParams.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncHelpKey))
            AkeyParams.Add(debugLevel, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncDebugKey))
            AkeyParams.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApFuncMapKey))
            AkeyParams.Add(HMSConfig.HMSConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApCatalogNameKey))

            ' The result holds the resolved layers under key "0", or Nothing plus an ApError under
            ' key "1".
            returns = m_progMgr.GetApLayersByCollection(m_apLayers, AkeyParams)

            ' m_apLayers is ByRef, so on success the caller's myApLayers receives the resolved
            ' set.
            m_apLayers = CType(returns.GetValue("" & 0), ApLayers)
            If m_apLayers Is Nothing Then
                Dim errTmp As ApError = CType(returns.GetValue("" & 1), ApError)
                If Not errTmp Is Nothing Then
                    ' An error carrying the "20000" marker means the user cancelled and yields 1;
                    ' any other error is rethrown and ends up as 2.
                    If errTmp.Message = CStr(20000) Then
                        resultCode = 1
                    Else
                        Throw New ApplicationException(errTmp.GetErrMsg)
                    End If
                Else
                    ' A missing layer set with no error object also ends as code 2.
                    Throw New ApplicationException("")
                End If
            End If

        Catch ex As System.Exception
            ' Every exception maps to 2, which OnMouseUp reports as "Layers are not properly set."
            resultCode = 2
        End Try

        Return resultCode
    End Function

    ''' <summary>
    ''' Occurs when this tool is Deactivated
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Overrides Function Deactivate() As Boolean
        ' Done with the tool so send the Boolean to disable it.
        Return True
    End Function

    ''' <summary>
    ''' Occurs when this tool's Category is Referenced
    ''' </summary>
    ''' <returns> Returns the Category</returns>
    Public Overrides ReadOnly Property Category() As String
        Get
        End Get
    End Property

End Class
