' Adds canvas coordinates and elevations to the features of two map layers, one holding point
' nodes and one holding line links, as an ArcMap command. OnCreate sets the captions and help
' topic. OnClick checks the document and configuration and then calls AddCoordinatesWp. That
' method lists the required layers and fields, resolves them through the framework's dialog
' settings and passes them to AddCoordinatesWk, which edits both layers inside one edit operation.
' The ByRef exMessage string carries errors, cancellation and the success text back to OnClick,
' which shows it.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
''' <summary>
''' COM clients and the category registration find this command through these three GUIDs, so
''' changing any of them registers it as a different class.
''' </summary>
<ComClass(AddCoordinates.ClassId, AddCoordinates.InterfaceId, AddCoordinates.EventsId)> _
Public Class AddCoordinates
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "0409B9BB-1ACA-4377-B3F8-D6BB3DA868F0"
    Public Const InterfaceId As String = "4479B251-1F38-456E-B6C4-FB7D7838F0CC"
    Public Const EventsId As String = "6A819CC9-AFE2-4197-81A9-96E1C02D78F8"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap commands
    ''' category, which lets ArcMap list it as a command.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Mirrors RegisterFunction and removes the class from the same category, so both must use the
    ''' same key format.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes for literal braces, which yields a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{0409B9BB-1ACA-4377-B3F8-D6BB3DA868F0}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#Region "Class Definitions"
    ''' <summary>
    ''' The document, map and active view below are looked up again on every click, so they follow
    ''' whichever document is open at that time.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Created in OnClick and used again by AddCoordinatesWk, so the work methods depend on OnClick
    ''' running first.
    ''' </summary>
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Holds the configured help topic, or the caption when the configuration gives none. It is
    ''' used both as a dialog setting and as the anchor of the help page address.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    Private m_helpfile As String
#End Region

#Region "IApplicationAccessors Implementation"
    ''' <summary>
    ''' ArcMap passes its IApplication as the hook. Everything later reaches the document, status
    ''' bar and map through m_app.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Add Coordinates"
        m_message = "Add Coordinates"
        ' The command name joins the category and the caption with an underscore.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        ' The result is ignored here, because OnClick loads the configuration again and stops if
        ' that load fails.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpfile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "AddCoordinates", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblHelpTopic), "", "")
        ' IIf evaluates both branches and returns an Object, which Option Strict Off converts back
        ' to String. An empty configured topic falls back to the caption.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

#End Region

    Public Overrides Sub OnClick()
        Try
            ' Cast to IActiveView so that the work method's Finally block can refresh the map
            ' display.
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            Dim exMessage As String = ""

            ' Stops with a message unless the document has been saved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' A failed configuration load stops the command here, before the cursor changes or any
            ' layer is resolved.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' After this call an empty exMessage means nothing needs to be shown. Any other text,
            ' including the success message, goes to the message box, except text equal to
            ' "20000", which ends the command without a message.
            AddCoordinatesWp(exMessage)

            If exMessage <> "" Then
                If exMessage <> CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds the input definition that the framework needs: the layer tag names, their kinds and
    ''' the double fields that each layer must have. It runs AddCoordinatesWk only when the
    ''' framework returns resolved layers.
    ''' </summary>
    Private Sub AddCoordinatesWp(ByRef exMessage As String)
        Try
            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer
            Dim suggestinputF As ApField
            Dim suggestinputFs As ApFields

            ' The DEM is declared as an other-layer entry with no field requirements.
            ' AddCoordinatesWk later treats it as a raster layer.
            apLayer = apLayers.Create("RawDEM", True, ApLayer.ApLayerType.apOtherLayer)
            apLayers.Add(apLayer, apLayer.TagName)

            ' Nodes must provide three double fields. The tag names given here are the keys that
            ' AddCoordinatesWk uses later to look up the field indices.
            apLayer = apLayers.Create("HMSNode", True, ApLayer.ApLayerType.apFeatureLayer)
            suggestinputFs = apLayer.Fields
            suggestinputF = suggestinputFs.Create("CANVASX", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            suggestinputF = suggestinputFs.Create("CANVASY", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            suggestinputF = suggestinputFs.Create("ELEVATION", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            apLayer.Fields = suggestinputFs
            apLayers.Add(apLayer, apLayer.TagName)

            ' Links need the to-point coordinates in CANVASX and CANVASY and the from-point
            ' coordinates in FROMCANVASX and FROMCANVASY.
            apLayer = apLayers.Create("HMSLink", True, ApLayer.ApLayerType.apFeatureLayer)
            suggestinputFs = apLayer.Fields
            suggestinputF = suggestinputFs.Create("CANVASX", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            suggestinputF = suggestinputFs.Create("CANVASY", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            suggestinputF = suggestinputFs.Create("FROMCANVASX", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            suggestinputF = suggestinputFs.Create("FROMCANVASY", ApField.ApFieldMustExist.apReadOnly, esriFieldType.esriFieldTypeDouble)
            suggestinputFs.Add(suggestinputF, suggestinputF.TagName)
            apLayer.Fields = suggestinputFs
            apLayers.Add(apLayer, apLayer.TagName)

            Dim obj As dCollection
            Dim objects As New dCollection

            ' Each dialog setting is stored under a key read from the resource strings, so the
            ' keys must match the ones GetApLayersByCollection reads.
            objects.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblDialogCaption))
            ' The help address joins the application path, the help file name, a page inside that
            ' file and an anchor in which spaces become underscores. For example, the topic "Add
            ' Coordinates" gives the anchor "#Add_Coordinates".
            objects.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblHtmlHelpPage))
            objects.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblHelpTopic))
            objects.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblMinInputLayers))
            objects.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblCurrentDataset))
            objects.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.lblSuggestedDatasetName))

            ' The returned collection holds the resolved layers under key "0" and an ApError under
            ' key "1".
            obj = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, objects)

            If obj Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            Else
                apLayers = obj.GetValue(CStr(0))
                ' When there are no layers and no error, exMessage stays empty, so OnClick ends
                ' without a message.
                If apLayers Is Nothing Then
                    Dim err As ApError
                    err = obj.GetValue(CStr(1))
                    If Not err Is Nothing Then
                        exMessage = err.Message
                        Exit Sub
                    End If
                Else
                    AddCoordinatesWk(apLayers, exMessage)
                End If
            End If

        Catch ex As Exception
            ' ToString includes the stack trace as well as the message, so the user sees the full
            ' exception text.
            exMessage = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Runs two passes inside one edit operation. The first pass writes the node point coordinates
    ''' and the sampled DEM elevation. The second pass writes the link end-point coordinates. The
    ''' outcome is reported only through exMessage.
    ''' </summary>
    Function AddCoordinatesWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        ' The cursor and the progressor are declared outside the Try block so that the Finally
        ' block can release the cursor and hide the progress bar on every exit path.
        Dim HMS_FTCURSOR As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim Progressor As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing
        Try
            Dim rawDEM As ESRI.ArcGIS.Geodatabase.IGeoDataset

            Dim HMSLinkLayer As ApLayer
            Dim HMSLink_FC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim HMSLink_FL As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim HMSLink_Collection As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim HMSLink_WasSelected As Boolean
            Dim HMSNodeLayer As ApLayer
            Dim HMSNode_FC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim HMSNode_FL As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim HMSNode_Collection As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim HMSNode_WasSelected As Boolean

            Dim Link_FT As ESRI.ArcGIS.Geodatabase.IFeature

            Dim whole_link_polyline As ESRI.ArcGIS.Geometry.ICurve
            Dim link_from_point As ESRI.ArcGIS.Geometry.IPoint
            Dim link_to_point As ESRI.ArcGIS.Geometry.IPoint

            Dim elevationIdx As Long
            Dim NodeCanvasXIdx As Long
            Dim NodeCanvasYIdx As Long

            Dim DEMRasterWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace

            Dim LinkCanvasXIdx As Long
            Dim LinkCanvasYIdx As Long
            Dim Link_From_CanvasXIdx As Long
            Dim Link_From_CanvasYIdx As Long
            Dim identifyPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim elev_value As Double

            Dim apDEMLayer As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim gRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer = apDEMLayer.pLayer
            ' The raster is used as an IGeoDataset only to work out the unit conversion for
            ' elevations.
            rawDEM = gRasterLayer.Raster

            HMSLinkLayer = apLayers.GetApLayerByTagName("HMSLink")
            HMSLink_FL = HMSLinkLayer.pLayer
            HMSLink_FC = HMSLink_FL.FeatureClass
            ' The field indices must be refreshed against the actual feature classes before any
            ' .Index value is read below.
            HMSLinkLayer.Fields.UpdateFieldsIndex(HMSLink_FC)
            HMSNodeLayer = apLayers.GetApLayerByTagName("HMSNode")
            HMSNode_FL = HMSNodeLayer.pLayer
            HMSNode_FC = HMSNode_FL.FeatureClass
            HMSNodeLayer.Fields.UpdateFieldsIndex(HMSNode_FC)

            NodeCanvasXIdx = HMSNodeLayer.Fields.GetApFieldByTagName("CANVASX").Index
            NodeCanvasYIdx = HMSNodeLayer.Fields.GetApFieldByTagName("CANVASY").Index
            elevationIdx = HMSNodeLayer.Fields.GetApFieldByTagName("ELEVATION").Index

            ' Startup code

            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            ' The tracker's Continue is polled once per feature. A false result makes the loop
            ' roll back the whole edit session.
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

            m_mousecursor.SetCursor(2)

            ' Keep track of first Identify results
            Dim identArray As IArray
            Dim identify As IIdentify
            Dim ras As IRasterIdentifyObj

            ' Initialize the Identify search objects and Progress/Status bar
            identify = gRasterLayer
            pStatusBar = m_app.StatusBar()
            Progressor = pStatusBar.ProgressBar()
            Progressor.Show()
            Dim SelectCount As Long
            Dim SelectError As Long

            ' LOOP THROUGH SELECTED FEATURES AND UPDATE
            ' FIRST - Create cursor of SELECTED nodes

            SelectError = m_hmsFunctions.GetSelectionFeatureLayer(HMSNode_FL, HMS_FTCURSOR, SelectCount, HMSNode_Collection, HMSNode_WasSelected)
            If SelectError <> 0 Then
                exMessage = "Could not get the selection set for " & HMSNodeLayer.Name & ",Operation cancelled!"
                GoTo CLEANUP
            End If

            Dim BufferDistance As Double
            Dim fromMeters2DegaMultiplier As Double
            ' ReturnMetersPerUnit reports failure as a nonempty message. On success it fills the
            ' two conversion values used below.
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(rawDEM, m_map, BufferDistance, fromMeters2DegaMultiplier, True)
            If exMessage <> "" Then
                GoTo CLEANUP
            End If

            ' Each raw DEM value is scaled by this ratio. For example, values of 2 and 4 give 0.5,
            ' so a cell value of 100 is stored as 50. A BufferDistance of zero gives an infinite
            ' or NaN Double rather than an exception.
            Dim DEMMultiplier As Double = fromMeters2DegaMultiplier / BufferDistance

            ' The progress range is set only when there is more than one feature, and the steps in
            ' the loops use the same condition.
            If SelectCount > 1 Then
                Progressor.MaxRange = SelectCount  ' Number of Nodes
                Progressor.MinRange = 0
                Progressor.Message = "Adding coordinates for nodes.."
                Progressor.StepValue = 1
                Progressor.Position = 0

            End If

            Dim hmsNodes As Long
            m_mousecursor.SetCursor(2)
            ' Reset mouse to let user know it has been called
            m_app.StatusBar.Message(0) = "Adding coordinates for nodes.."

            Dim ds As ESRI.ArcGIS.Geodatabase.IDataset
            ' The edit workspace is taken from the node feature class, whatever the variable name
            ' suggests, so the link edits below must live in the same workspace.
            ds = HMSNode_FC


            DEMRasterWorkspace = ds.Workspace

            'enable versioning
            m_utilsGen.Try2RegisterAsVersioned(ds, True)

            ' A single session and operation cover both the node pass and the link pass. A cancel
            ' or error therefore discards the edits of both passes, and only the final
            ' StopEditing(True) saves them.
            ApConfigWork.Editor.StartEditing(DEMRasterWorkspace)
            ApConfigWork.Editor.StartOperation()


            ' The node pass reuses Link_FT as its feature variable.
            Link_FT = HMS_FTCURSOR.NextFeature()
            hmsNodes = 0
            While Not Link_FT Is Nothing
                hmsNodes = hmsNodes + 1
                If Not (pTrackCancel.Continue) Then
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    exMessage = "Operation cancelled!"
                    GoTo CLEANUP
                End If

                ' ShapeCopy leaves the stored geometry untouched. Node shapes must be points, or
                ' this assignment throws and the catch rolls back the session.
                identifyPoint = Link_FT.ShapeCopy
                identArray = identify.Identify(identifyPoint)
                ' Clearing the elevation first means that a missed lookup or a NoData cell leaves
                ' null rather than an older value.
                Link_FT.Value(elevationIdx) = DBNull.Value

                If Not identArray Is Nothing Then
                    ' Only the first identify result is read.
                    ras = identArray.Element(0)
                    ' The cell value arrives as map-tip text. Any text other than "NoData" is
                    ' parsed as a Double, and text that cannot be parsed throws, which rolls back
                    ' the edits.
                    If ras.MapTip <> "NoData" Then
                        elev_value = CType(ras.MapTip, Double)
                        elev_value = elev_value * DEMMultiplier
                        Link_FT.Value(elevationIdx) = elev_value
                    End If
                End If

                ' The node's own X and Y become its canvas coordinates.
                Link_FT.Value(NodeCanvasXIdx) = identifyPoint.X
                Link_FT.Value(NodeCanvasYIdx) = identifyPoint.Y
                Link_FT.Store()
                Link_FT = HMS_FTCURSOR.NextFeature()

                If SelectCount > 1 Then
                    Progressor.Step()
                    Progressor.Message = "Adding coordinates for Nodes.." & hmsNodes & ".. Hit Esc to Cancel"
                End If
            End While

            ' The node cursor is released before the variable is reused for the links. Otherwise
            ' the reassignment would leave that COM object unreleased.
            If Not (HMS_FTCURSOR Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(HMS_FTCURSOR)
                HMS_FTCURSOR = Nothing
            End If
            Progressor.Hide()

            ' THIRD - Add coordinates to HMSLink feature class

            '  Here is the setup to add link FROM Coordinates
            '      LinkCanvasXIdx,LinkCanvasYIdx,Link_From_CanvasXIdx,Link_From_CanvasYIdx
            LinkCanvasXIdx = HMSLinkLayer.Fields.GetApFieldByTagName("CANVASX").Index
            LinkCanvasYIdx = HMSLinkLayer.Fields.GetApFieldByTagName("CANVASY").Index
            Link_From_CanvasXIdx = HMSLinkLayer.Fields.GetApFieldByTagName("FROMCANVASX").Index
            Link_From_CanvasYIdx = HMSLinkLayer.Fields.GetApFieldByTagName("FROMCANVASY").Index
            '      End of LINK FROM setup

            SelectError = m_hmsFunctions.GetSelectionFeatureLayer(HMSLink_FL, HMS_FTCURSOR, SelectCount, HMSLink_Collection, HMSLink_WasSelected)
            If SelectError <> 0 Then
                exMessage = "Could not get the selection set for " & HMSLinkLayer.Name & ",Operation cancelled!"
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
                GoTo CLEANUP
            End If

            Progressor.Show()

            If SelectCount > 1 Then
                Progressor.MaxRange = SelectCount  ' Number of links
                Progressor.MinRange = 0
                Progressor.Message = "Adding coordinates for links.."
                Progressor.StepValue = 1
                Progressor.Position = 0

            End If

            m_mousecursor.SetCursor(2)
            ' Reset mouse to let user know it has been called
            m_app.StatusBar.Message(0) = "Adding coordinates for links.."

            Link_FT = HMS_FTCURSOR.NextFeature()
            Dim totalLinks As Long = 0

            While Not Link_FT Is Nothing

                totalLinks = totalLinks + 1
                If Not (pTrackCancel.Continue) Then
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    exMessage = "Operation cancelled!"
                    GoTo CLEANUP
                End If

                ' Link shapes must be curves that have a from point and a to point.
                whole_link_polyline = Link_FT.ShapeCopy
                link_from_point = whole_link_polyline.FromPoint
                identArray = identify.Identify(link_from_point)

                If Not identArray Is Nothing Then
                    ras = identArray.Element(0)
                    If ras.MapTip <> "NoData" Then
                        elev_value = CType(ras.MapTip, Double)
                        elev_value = elev_value * DEMMultiplier
                    End If
                End If
                link_to_point = whole_link_polyline.ToPoint

                ' A link from (10,20) to (30,40) gets FROMCANVASX=10, FROMCANVASY=20, CANVASX=30
                ' and CANVASY=40.
                Link_FT.Value(Link_From_CanvasXIdx) = link_from_point.X
                Link_FT.Value(Link_From_CanvasYIdx) = link_from_point.Y
                Link_FT.Value(LinkCanvasXIdx) = link_to_point.X
                Link_FT.Value(LinkCanvasYIdx) = link_to_point.Y

                Link_FT.Store()
                Link_FT = HMS_FTCURSOR.NextFeature()

                If SelectCount > 1 Then
                    Progressor.Step()
                    Progressor.Message = "Adding coordinates for Links.." & totalLinks & ".. Hit Esc to Cancel"
                End If
            End While

            ' Closing the operation and saving here commits the node and link edits together.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)
            If Not (HMS_FTCURSOR Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(HMS_FTCURSOR)
                HMS_FTCURSOR = Nothing
            End If
            ' When a WasSelected flag is false, the selection set saved by
            ' GetSelectionFeatureLayer is applied to that layer again.
            If Not (HMSLink_WasSelected) Then m_hmsFunctions.ReAssignSelectionSet(m_map, HMSLink_FL, HMSLink_Collection)
            If Not (HMSNode_WasSelected) Then m_hmsFunctions.ReAssignSelectionSet(m_map, HMSNode_FL, HMSNode_Collection)


            ' The success text travels through exMessage, and OnClick displays it.
            exMessage = m_caption & " successfully completed."
            GoTo CLEANUP
        Catch ex As Exception
            ' The session is stopped only if it is still open, because the earlier exit paths may
            ' have closed it already. Unsaved edits are discarded.
            If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString
            GoTo CLEANUP
        Finally
            ' Releases a cursor that an early exit left open, hides the progress bar and redraws
            ' the map on every path.
            If Not (HMS_FTCURSOR Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(HMS_FTCURSOR)
                HMS_FTCURSOR = Nothing
            End If
            If Not (Progressor Is Nothing) Then Progressor.Hide()
            m_activeview.Refresh()
        End Try
' Every GoTo CLEANUP leaves the Try block, so the Finally block runs before control reaches this
' label.
CLEANUP:

    End Function

End Class
