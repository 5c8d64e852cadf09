' Adds an ArcMap command that writes the current data sources of map layers and standalone tables
' back into a chosen configuration's XML. OnClick finds the ApProgWorkMgr extension and lists the
' child nodes under the configuration root in a dialog, with the last choice preselected. It
' passes the chosen name to SynLayerTags. That function walks every map in the document and finds
' the map view node whose tag attribute equals the map's name. For each layer or table whose name
' matches a child's alias attribute, it overwrites the target location and, for layers, the target
' dataset, posting progress through pUtils.SetMsg. CreateMap separately adds a named map and a
' matching map frame to the page layout.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports System
Imports System.Diagnostics
Imports ESRI.PRIREFEN.ApFramework

<ComClass(ApSyncLayerTags.ClassId, ApSyncLayerTags.InterfaceId, ApSyncLayerTags.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApSyncLayerTags")> _
Public Class ApSyncLayerTags
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces around the GUID, giving the CLSID key that the
        ' MxCommands category registrar expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Const ClassId As String = "0cb62bb5-ffed-4482-93fa-b23bf3af5b0e"
    Public Const InterfaceId As String = "b4c2e3d6-2cc8-4862-ac93-484fe7d0633e"
    Public Const EventsId As String = "46d9a1ed-e52f-4c0d-b903-2d5f1451809a"

    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Remembers the last configuration node chosen, so the next click can find its index and
    ''' preselect it in the dialog.
    ''' </summary>
    Private m_LastConfigName As String

    Public Sub New()
        MyBase.New()
        Try
            m_category = "ApUtilities" 'localizable text
            m_caption = "Synchronize Layer Tags" 'localizable text
            m_message = "Sync configuration layers' target locations." 'localizable text
            m_toolTip = "Sync configuration layers' target locations." 'localizable text
            m_name = "ESRI.PRIREFEN.ApUtilities.ApSetTargetLocations" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Catch ex As Exception
            ' Constructor errors are only traced, so the command object is still created with
            ' whatever fields were set.
            System.Diagnostics.Trace.WriteLine(ex.Message)

        End Try

    End Sub

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only when the hook is ArcMap.
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim pMouseCur As New UID

        ' The document is read again on each click, and SynLayerTags works through this field
        ' rather than its own parameter.
        m_pMxDoc = CType(m_pApp.Document, IMxDocument)

        Try
            ' The extension is looked up by ProgID string. If it is not loaded,
            ' FindExtensionByCLSID yields Nothing and the Else branch shows a message.
            pMouseCur.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim sProgmgr As ApProgworkMgr = _
                CType(m_pApp.FindExtensionByCLSID(pMouseCur), ApProgworkMgr)

            If sProgmgr IsNot Nothing Then
                Dim pXMLDoc As Xml.XmlDocument
                ' The root node name comes from a resource key, and XMLMgr then resolves that name
                ' to a node.
                Dim sConfigRPath As String = sProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)

                Dim pXmlNode As Xml.XmlNode = _
                    sProgmgr.XMLMgr.GetNodeByName(sConfigRPath, pXMLDoc)
                If pXmlNode IsNot Nothing Then
                    ' The array grows by one slot per child, in the same order as the dialog
                    ' entries, so a dialog index maps straight back to a node name. For example,
                    ' children A, B and C with last choice B give iDefault 1.
                    Dim sKeyArray() As String = {} 'to store keys
                    Dim ConfigNodes As Xml.XmlNodeList = pXmlNode.ChildNodes
                    If ConfigNodes IsNot Nothing Then
                        Dim pApSelector As IListDialog = New ListDialog
                        Dim i As Integer = 0, iDefault As Integer = 0
                        Dim pTmpNode As Xml.XmlNode

                        For Each pTmpNode In ConfigNodes
                            ReDim Preserve sKeyArray(i)
                            sKeyArray(i) = pTmpNode.Name
                            pApSelector.AddString(pTmpNode.Name)
                            ' If the remembered name is no longer among the children, iDefault
                            ' stays 0 and the first entry is preselected.
                            If m_LastConfigName = pTmpNode.Name Then iDefault = i
                            i = i + 1
                        Next

                        If pApSelector.DoModal _
                ("Select a Node to set target location.", iDefault, m_pApp.hWnd) Then
                            ' Choice is an index in the order the strings were added, which
                            ' matches sKeyArray.
                            m_LastConfigName = sKeyArray(pApSelector.Choice)
                            SynLayerTags(m_pMxDoc, m_LastConfigName, sProgmgr)
                        End If
                    End If
                End If
            Else
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
            End If

        Catch ex As Exception
            ' Any failure during the click is shown with the command's type name and the exception
            ' message.
            MsgBox(Me.GetType.ToString & "," & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every map was processed and False if an exception stopped the pass. The
    ''' summary or error text is always posted from Finally.
    ''' </summary>
    Public Function SynLayerTags(ByRef pMXDoc As IMxDocument, _
                            ByVal sConfigName As String, _
                            ByRef pApProgmgr As ApProgworkMgr _
                                    ) _
        As Boolean
        Dim bQuit As Boolean = True
        Dim pMaps As IMaps
        Dim pMap As IMap
        Dim i As Integer

        Dim sXMLPath As String = ""

        ' This suffix closes the quoted attribute predicate and descends into the map view's
        ' layers node.
        Dim sAttributeSuffix As String = "']/" & ApConfigWork.K_LayersNode

        Dim sMapPath As String
        Dim MapNode As Xml.XmlNode

        Dim pFLayer As ILayer
        Dim pTable As ITable
        Dim pDataset As IDataset

        Dim sPath As String
        Dim sDataset As String = ""
        Dim pTables As ITableCollection
        Dim pLayerNode As Xml.XmlNode
        Dim pLayerNodeArrary As List(Of Xml.XmlNode)
        Dim j As Integer
        Dim sSrcs As String = ""
        Dim iCount As String = CStr(0)
        Try
            ' Worked example: for configuration C and map M, the full path is
            ' K_RootNodeName/C/K_MapViews/K_MapView[@K_TagName='M']/K_LayersNode, using the
            ' constants' values.
            sMapPath = _
                ApConfigWork.K_RootNodeName & "/" & sConfigName & _
            "/" & ApConfigWork.K_MapViews & "/" & _
            ApConfigWork.K_MapView & "[@" & ApConfigWork.K_TagName & "='"

            m_pMxDoc.UpdateContents()
            pMaps = m_pMxDoc.Maps

            'iterate layers in map
            For i = 0 To pMaps.Count - 1
                pMap = pMaps.Item(i)
                sPath = sMapPath & pMap.Name & sAttributeSuffix
                ' SelectSingleNode returns Nothing when no map view is tagged with this map's
                ' name, and then none of that map's layers or tables are touched.
                MapNode = pApProgmgr.XMLInMXD.SelectSingleNode(sPath)

                ' Only the layers the map returns by index are visited here.
                For j = 0 To pMap.LayerCount - 1
                    pFLayer = CType(pMap.Layer(j), ILayer)
                    ' Layers whose data source is not valid are skipped, so a broken layer never
                    ' overwrites a stored location.
                    If pFLayer.Valid AndAlso MapNode IsNot Nothing Then
                        ' Every child whose alias equals the layer name is collected, so duplicate
                        ' entries are each updated with the same source.
                        pLayerNodeArrary = _
                        ApConfigBasic.GetChildNodesByAttributeValue(MapNode, _
                                                                    ApConfigWork.K_Alias, _
                                                                    pFLayer.Name, False)
                        If pLayerNodeArrary.Count > 0 Then
                            Dim k As Integer
                            For k = 0 To pLayerNodeArrary.Count - 1
                                pLayerNode = pLayerNodeArrary(k)
                                If pLayerNode IsNot Nothing Then
                                    ' The workspace path is computed again for each matching node.
                                    ' sDataset is passed in and its value afterwards is what gets
                                    ' written to the dataset attribute.
                                    sSrcs = ApConfig.GetLayerWorkspacePath(pFLayer, sDataset)
                                    ' If a node lacks this attribute, the indexer returns Nothing
                                    ' and setting Value throws. The outer Catch then ends the
                                    ' whole pass and reports the error.
                                    pLayerNode.Attributes(ApConfigWork.K_TargetLocation).Value = _
                                         sSrcs
                                    pLayerNode.Attributes(ApConfigWork.K_TargetDataset).Value = _
                                         sDataset
                                    sXMLPath = "Update location of " & pFLayer.Name & _
                                        " to " & sSrcs & "\" & sDataset
                                    pApProgmgr.pUtils.SetMsg(sXMLPath)
                                    ' DoEvents lets the host repaint so each progress message
                                    ' appears during a long loop.
                                    System.Windows.Forms.Application.DoEvents()
                                    ' The counter is kept as text and incremented through CDbl, so
                                    ' "3" becomes "4".
                                    iCount = CStr(CDbl(iCount) + 1)
                                End If
                            Next
                        End If
                    End If

                Next

                'tables
                pTables = CType(pMap, ITableCollection)
                ' Standalone tables are matched by dataset name against the same alias attribute,
                ' and only their target location is written.
                For j = 0 To pTables.TableCount - 1
                    pTable = pTables.Table(j)
                    pDataset = CType(pTable, IDataset)
                    If MapNode IsNot Nothing Then
                        pLayerNodeArrary = _
                        ApConfigBasic.GetChildNodesByAttributeValue(MapNode, _
                                                                    ApConfigWork.K_Alias, _
                                                                    pDataset.Name, False)
                        If pLayerNodeArrary.Count > 0 Then
                            Dim k As Integer
                            For k = 0 To pLayerNodeArrary.Count - 1
                                pLayerNode = pLayerNodeArrary(k)
                                If pLayerNode IsNot Nothing Then
                                    sSrcs = ApConfig.GetTableWorkspacePath(pTable)
                                    pLayerNode.Attributes(ApConfigWork.K_TargetLocation).Value = _
                                         sSrcs
                                    sXMLPath = "Update location of " & pDataset.Name & _
                                                           " to " & sSrcs
                                    pApProgmgr.pUtils.SetMsg(sXMLPath)
                                    System.Windows.Forms.Application.DoEvents()
                                    iCount = CStr(CDbl(iCount) + 1)
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            ' Produces a summary such as "5 xmlnodes are updated for configuration C", and Finally
            ' appends the closing period.
            sXMLPath = iCount & " xmlnodes are updated for configuration " & sConfigName
            bQuit = True
        Catch ex As Exception
            ' On failure, the exception text is appended to the last progress message, so the user
            ' sees which item was being updated.
            sXMLPath = sXMLPath & ex.ToString
            bQuit = False
        Finally
            ' Finally posts the message whether the pass succeeded or failed.
            pApProgmgr.pUtils.SetMsg(sXMLPath & ".")
            System.Windows.Forms.Application.DoEvents()
        End Try

        Return bQuit

    End Function

    ''' <summary>
    ''' Creates a map, adds it to the document, and inserts a frame for it at the front of the page
    ''' layout. It optionally makes the new map the active view.
    ''' </summary>
    Public Function CreateMap(ByRef pMxDoc As IMxDocument, _
                              ByVal sMapName As String, _
                              Optional ByVal bAsActiveView As Boolean = False, _
                              Optional ByVal MapViewName As String = "") _
                              As ESRI.ArcGIS.Carto.IMap

        ' With On Error Resume Next, any failing step is skipped and execution continues, so the
        ' returned map may be only partly set up.
        On Error Resume Next
        Dim pMxDoc_ As ESRI.ArcGIS.ArcMapUI.IMxDocument = pMxDoc
        Dim pMaps As ESRI.ArcGIS.Carto.IMaps = pMxDoc_.Maps
        Dim pNewMap As ESRI.ArcGIS.Carto.IMap = pMaps.Create()

        pMaps.Add(pNewMap)

        ' An empty view name falls back to sMapName. The map takes the view name, while the layout
        ' element below is named sMapName.
        If MapViewName = "" Then MapViewName = sMapName
        pNewMap.Name = MapViewName

        'update the contents of the document (TOC) 
        pMxDoc_.UpdateContents()
        Dim pMapFrame As ESRI.ArcGIS.Carto.IMapFrame = New ESRI.ArcGIS.Carto.MapFrame
        pMapFrame.Map = pNewMap

        'add the mapframe to the layout (inserted at index 0)
        Dim pMapElement As ESRI.ArcGIS.Carto.IElement = CType(pMapFrame, ESRI.ArcGIS.Carto.IElement)
        Dim env As ESRI.ArcGIS.Geometry.IEnvelope = New ESRI.ArcGIS.Geometry.Envelope
        ' The frame gets a unit envelope from 0,0 to 1,1 in page units as its initial geometry.
        env.PutCoords(0, 0, 1, 1)
        pMapElement.Geometry = env
        Dim pElementProp As ESRI.ArcGIS.Carto.IElementProperties
        pElementProp = CType(pMapElement, ESRI.ArcGIS.Carto.IElementProperties)

        'name the frame with the map name
        pElementProp.Name = sMapName
        Dim pGraphicsConta As ESRI.ArcGIS.Carto.IGraphicsContainer
        pGraphicsConta = CType(pMxDoc_.PageLayout, ESRI.ArcGIS.Carto.IGraphicsContainer)
        ' Index 0 places the new frame element first in the layout's graphics container.
        pGraphicsConta.AddElement(pMapElement, 0)

        ' The new map becomes the active view only when the caller asks for it, and otherwise the
        ' current view stays.
        If bAsActiveView = True Then
            pMxDoc_.ActiveView = CType(pNewMap, ESRI.ArcGIS.Carto.IActiveView)
        End If
        Return pNewMap
    End Function

#End Region

End Class
