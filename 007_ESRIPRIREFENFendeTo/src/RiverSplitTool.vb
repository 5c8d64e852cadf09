' The toolbar's River Split tool (ToolbarGeoHMS item "ESRI.PRIREFEN.FendeTo.RiverSplitTool"): a click on a river
' inside a subbasin splits the river and the subbasin at that point through HMSFunctions.doRiverSplitPoint (its
' settings are the "RiverSplitTool" function parameters Threshold and ExtCells of the configuration).
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' A COM-visible ArcMap tool, registered under the ProgId above. It keeps the application and
''' document from OnCreate and does all of its work on a left mouse release.
''' </summary>
<ComClass(RiverSplitTool.ClassId, RiverSplitTool.InterfaceId, RiverSplitTool.EventsId), ProgId("ESRI.PRIREFEN.FendeTo.RiverSplitTool")>
Public NotInheritable Class RiverSplitTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' The class, interface and events IDs that ComClass registers with COM; changing them makes
    ''' COM see a different class.
    ''' </summary>
    Public Const ClassId As String = "f9be4449-76aa-47e8-ab01-a827fa70910a"
    Public Const InterfaceId As String = "8364bac1-7e3e-4493-8cd4-7269587cea16"
    Public Const EventsId As String = "3e5d7564-8b67-4713-892f-b44457649297"

    <ComRegisterFunction()>
    Public Shared Sub Reg(ByVal regKey As String)
        ' COM registration passes the registry key on to MxCommands, and unregistration does the
        ' same.
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' m_app and m_doc are set once in OnCreate; m_map is read again from the document at each
    ''' click, so it follows the focus map.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Used both as the help topic and, with spaces turned into underscores, as the anchor of the
    ''' help path built in FindLayers.
    ''' </summary>
    Private m_helpTopic As String = "River Split"
    Private ReadOnly m_hmsFunctions As New HMSFunctions

    Public Sub New()
        m_category = HMSConfig.ToolsCategory
        m_caption = "River Split"
        m_message = "Click on a river to split it and its subbasin at that point."
        m_toolTip = m_caption
        m_name = "GeoHMS_RiverSplit"
        m_cursor = Cursors.Cross
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_doc = CType(m_app.Document, IMxDocument)
        ' The configuration is loaded when the tool is created, so the help file name read on the
        ' next line comes from it.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
    End Sub

    Public Overrides Sub OnClick()
        m_map = m_doc.FocusMap
        ' Only a message is shown here; the tool stays active, and the split runs on mouse up.
        If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
            MsgBox("Please add data with appropriate projection to the map, save and try again!", MsgBoxStyle.Information, m_caption)
        End If
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Only the left button (1) starts a split; other buttons do nothing.
        If Button <> 1 Then Return
        ' Declared outside the Try so Finally can see them; pWorkspace stays Nothing on every
        ' return before the editor starts, and then Finally stops no editor.
        Dim pWorkspace As IWorkspace = Nothing
        Dim bSaved As Boolean = False
        Try
            m_map = m_doc.FocusMap
            Dim apLayers As ApLayers = Nothing
            ' FindLayers result 1 leaves quietly, 2 becomes an error message through the Catch,
            ' and 0 goes on.
            Select Case FindLayers(apLayers)
                Case 1 : Return
                Case 2 : Throw New ApplicationException("Could not get input/output definition. Operation cancelled!")
            End Select

            Dim pPoint As IPoint = CType(m_app, IMxApplication).Display.FocusScreen.DisplayTransformation.ToMapPoint(X, Y)
            ' The tolerance is the larger of the document search tolerance and 1/450 of the view
            ' width; for example, an extent 9000 units wide gives 20 map units.
            Dim dTol As Double = Math.Max(m_doc.SearchTolerance, CType(m_map, IActiveView).Extent.Width / 450)

            ' the subbasin the click falls in and the river nearest the click
            Dim pSubbasinFC As IFeatureClass = CType(apLayers.GetApLayerByTagName("Subbasin").pLayer, IFeatureLayer).FeatureClass
            Dim pRiverFC As IFeatureClass = CType(apLayers.GetApLayerByTagName("River").pLayer, IFeatureLayer).FeatureClass
            Dim pFilter As ISpatialFilter = New SpatialFilter
            pFilter.Geometry = pPoint
            pFilter.GeometryField = pSubbasinFC.ShapeFieldName
            pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            Dim pWatershed As IFeature = pSubbasinFC.Search(pFilter, False).NextFeature
            If pWatershed Is Nothing Then
                MsgBox("No subbasin found for the split point. Please click within a subbasin!", MsgBoxStyle.Information, m_caption)
                Return
            End If
            ' The river is the first feature the search returns inside a buffer of dTol around the
            ' click.
            pFilter.Geometry = CType(pPoint, ITopologicalOperator).Buffer(dTol)
            pFilter.GeometryField = pRiverFC.ShapeFieldName
            Dim pRiver As IFeature = pRiverFC.Search(pFilter, False).NextFeature
            If pRiver Is Nothing Then
                MsgBox("No river found at the split point. Please click on a river!", MsgBoxStyle.Information, m_caption)
                Return
            End If

            If ApConfigWork.Editor Is Nothing Then
                MsgBox("Editor is not properly set.")
                Return
            End If
            ' When the edit state check fails, the tool returns before starting the editor, so
            ' Finally has nothing to stop.
            If Not ApConfigWork.apProgMgr.pUtils.ChkEditState(m_app) Then Return
            pWorkspace = CType(pRiverFC, IDataset).Workspace
            ' The edit session starts before the split, so doRiverSplitPoint runs inside it, and
            ' Finally decides whether its edits are kept.
            ApConfig.startEditor(pWorkspace, Nothing)

            Dim htParams As New Hashtable
            htParams.Add(HMSConfig.C_APPROGMGR, ApConfigWork.apProgMgr)
            htParams.Add(ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.PROG_LAYERS), apLayers)
            htParams.Add(HMSConfig.C_APPLICATION, m_app)
            htParams.Add(HMSConfig.C_MAP, m_map)
            ' The value under C_MSG is read back after the call and shown only when it is not
            ' empty.
            htParams.Add(HMSConfig.C_MSG, "")
            htParams.Add(HMSConfig.C_NAME, "")
            htParams.Add(HMSConfig.C_DESC, "")
            htParams.Add(HMSConfig.C_WATERSHED, pWatershed)
            htParams.Add(HMSConfig.C_RIVERLINE, pRiver)
            htParams.Add("ISBATCH", False)
            htParams.Add("USERPNT", pPoint)
            ' The split gets a search distance 5% larger than the click tolerance; for example, 20
            ' becomes 21.
            htParams.Add("SEARCHDIST", dTol * 1.05)
            ' The returned flag decides in Finally whether the edits are saved or aborted.
            bSaved = HMSFunctions.doRiverSplitPoint(htParams)

            Dim sMsg As String = CStr(htParams(HMSConfig.C_MSG))
            If sMsg <> "" Then ApConfigBasic.ShowMsg(sMsg, MsgBoxStyle.Information, m_caption, False, -1)
        Catch ex As Exception
            ' An exception whose message is the text 20000 is not shown, matching the cancel check
            ' in FindLayers.
            If ex.Message <> CStr(20000) Then ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, m_caption, False, -1)
        Finally
            ' the edits are saved when the split succeeded, else dropped
            If pWorkspace IsNot Nothing AndAlso ApConfigWork.Editor IsNot Nothing Then
                ApConfig.tryToStopEditor(pWorkspace, bSaved, IIf(bSaved, "Editing Saved.", "Editing Aborted."), 2, 500)
            End If
            ' Runs on every path, including early returns and errors.
            CType(m_map, IActiveView).Refresh()
        End Try
    End Sub

    ''' <summary>The Subbasin, River and ProjectPoint layers with the grids the split reads: 0 found, 1 cancelled, 2 failed.</summary>
    Private Function FindLayers(ByRef apLayers As ApLayers) As Integer
        Try
            apLayers = New ApLayers
            ' Each raster and feature layer is created and then added under its own TagName, which
            ' later lookups such as GetApLayerByTagName use.
            For Each sTag As String In New String() {"FlowDirGrid", "FlowAccGrid", "StreamLink"}
                Dim pGrid As ApLayer = apLayers.Create(sTag, True, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
                apLayers.Add(pGrid, pGrid.TagName)
            Next
            For Each sTag As String In New String() {"ProjectPoint", "River", "Subbasin"}
                Dim pLayer As ApLayer = apLayers.Create(sTag, True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate)
                apLayers.Add(pLayer, pLayer.TagName)
            Next
            Dim dParams As New dCollection
            dParams.Add(m_caption, ApConfigWork.K_Title)
            ' The help anchor replaces spaces in the topic; for example, "River Split" becomes
            ' "River_Split".
            dParams.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.K_HelpFileName)
            dParams.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            dParams.Add(m_map.Name, ApConfigWork.K_MapName)
            dParams.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.K_ConfigNodeName)
            ' The result collection holds the resolved layers under key "0" and, when they are
            ' Nothing, an ApError under key "1".
            Dim results As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, dParams)
            apLayers = CType(results.GetValue("0"), ApLayers)
            If apLayers Is Nothing Then
                Dim pError As ApError = CType(results.GetValue("1"), ApError)
                ' A missing error, or one whose message is not 20000, counts as a failure (2), not
                ' a cancel.
                Return If(pError IsNot Nothing AndAlso pError.Message = CStr(20000), 1, 2)
            End If
            Return 0
        Catch ex As Exception
            ' Any exception here returns 2, which OnMouseUp reports as a failed input/output
            ' definition.
            Return 2
        End Try
    End Function

End Class
