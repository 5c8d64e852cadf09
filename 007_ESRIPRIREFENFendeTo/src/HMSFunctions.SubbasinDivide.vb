' Shared geoprocessing and configuration helpers for the HMS tools. SubbasinDivideByMaxCells walks
' the river lines inside subbasins and samples the flow accumulation raster along each line. It
' collects points where the accumulated cell count since the last split passes a limit. Only after
' all subbasins are scanned does it hand each point to doRiverSplit with its own configuration
' table. ExtractByPolygonConOp clips a raster to a polygon by rasterizing the polygon and applying
' a conditional, CreateShapefile builds a feature class with one geometry field, and
' try2CopyApLayersNode copies layer definitions between XML configuration nodes.
Imports System.Collections
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Math
Imports System.Windows.Forms
Imports System.Xml
Imports TOC = ESRI.PRIREFEN.ApFramework.ApConfigWork.ApKeyConstants
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Partial Public Class HMSFunctions
    Inherits ApFunctions

#Region "Tools"
    ''' <summary>
    ''' Opens the folder at path as a shapefile workspace and creates a feature class named
    ''' shapeName whose only declared field is SHAPE. Its geometry type and spatial reference are
    ''' copied from the sample geometry, which is not itself stored. Any exception is swallowed, so
    ''' the function then returns Nothing and callers must check for it.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal path As String, ByVal shapeName As String, ByVal geometry As IGeometry) As IFeatureClass
        Try
            Dim wsFact As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim fwSpace As IFeatureWorkspace = wsFact.OpenFromFile(path, 0)
            Dim fields As IFields = New ESRI.ArcGIS.Geodatabase.Fields()
            Dim fieldsEdit As IFieldsEdit = fields
            Dim field As IField = New ESRI.ArcGIS.Geodatabase.Field()
            Dim fieldEdit As IFieldEdit = field

            fieldEdit.Name = "SHAPE"
            fieldEdit.Type_2 = esriFieldType.esriFieldTypeGeometry

            Dim geometryDef As IGeometryDef = New GeometryDef()
            Dim geometryDefEdit As IGeometryDefEdit = CType(geometryDef, IGeometryDefEdit)

            With geometryDefEdit
                ' The class's geometry type follows the sample, so a polygon sample gives a
                ' polygon class.
                .GeometryType_2 = geometry.GeometryType
                .SpatialReference_2 = geometry.SpatialReference
            End With

            fieldEdit.GeometryDef_2 = geometryDef
            fieldsEdit.AddField(field)

            ' The shape field name passed here must match the field name set on fieldEdit above.
            Return fwSpace.CreateFeatureClass(shapeName, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns inGeo limited to inGeometry, or Nothing with exMessage set. The environment comes
    ''' from inGeo with its extent narrowed to the geometry's envelope. The geometry is then
    ''' rasterized at that environment's cell size so both rasters line up. Con keeps inGeo values
    ''' where the mask grid is true and gives NoData elsewhere. The checks treat any non-empty
    ''' exMessage as failure, so it should arrive empty.
    ''' </summary>
    Public Shared Function ExtractByPolygonConOp(ByVal inGeo As IGeoDataset, ByVal inGeometry As IGeometry, ByVal shapePath As String, ByRef exMessage As String) As IGeoDataset
        Dim reAnalysis As IRasterAnalysisEnvironment
        Try
            reAnalysis = RasterHelper.SetNewDefaultEnvironment(inGeo, exMessage, Nothing)
            If exMessage <> "" Then
                Return Nothing
            End If

            'set extent
            reAnalysis.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, inGeometry.Envelope, inGeo)
            ' Making this the default environment lets raster operators created afterwards,
            ' including the conditional below, use the narrowed extent.
            reAnalysis.SetAsNewDefaultEnvironment()

            'get condition raster.
            Dim conOp As IConditionalOp = New RasterConditionalOp

            'get cell size of inGeo
            Dim dCellSize As Double
            ' The cell size is read after the extent is set, and it is the resolution used for the
            ' mask grid.
            reAnalysis.GetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, dCellSize)

            'convert the geometry to a grid
            Dim cRaster As IRaster = ConvertGeometryToGrid(shapePath, inGeometry, dCellSize, exMessage)
            If exMessage <> "" Then
                Return Nothing
            End If

            Return conOp.Con(cRaster, inGeo)
        Catch ex As Exception
            exMessage = ex.Message
            Return Nothing
        Finally
            ' Reset and release run on every path, including the early returns taken when a helper
            ' reports a message.
            If Not reAnalysis Is Nothing Then
                reAnalysis.Reset()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(reAnalysis)
                reAnalysis = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Splits subbasins so the river reach between split points collects no more than
    ''' maxFlowAccCells cells. It works on the current selection, or on every subbasin when nothing
    ''' is selected. Split points are gathered for all subbasins first and applied afterwards, so no
    ''' split runs while the subbasin and river cursors are open. Returns the text of failed splits,
    ''' each on a new line, or the exception text if anything throws.
    ''' </summary>
    Public Shared Function SubbasinDivideByMaxCells(ByVal apLayers As ApLayers, ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal maxFlowAccCells As Long, ByVal title As String) As String
        Dim pCFeatureCursor As IFeatureCursor
        Dim pRiverCursor As IFeatureCursor
        Try
            Dim exMsg As String = ""

            'get subbasin and river feature layer
            Dim pAPLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim pFlayer As IFeatureLayer = pAPLayer.pLayer
            Dim pFC As IFeatureClass = pFlayer.FeatureClass
            ' Field indexes are refreshed against the live feature classes before the index-based
            ' Value lookups below.
            pAPLayer.Fields.UpdateFieldsIndex(pFC)
            Dim pApField As ApField = pAPLayer.Fields.GetApFieldByTagName("HYDROID")

            Dim pAPLayerRiver As ApLayer = apLayers.GetApLayerByTagName("River")
            Dim pRiverFlayer As IFeatureLayer = pAPLayerRiver.pLayer
            Dim pRiverFC As IFeatureClass = pRiverFlayer.FeatureClass
            pAPLayerRiver.Fields.UpdateFieldsIndex(pRiverFC)
            Dim pRiverApField As ApField = pAPLayerRiver.Fields.GetApFieldByTagName("DRAINID")

            'get the flow accumulation grid
            Dim pAPLayerFac As ApLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
            Dim pFacRasterLayer As IRasterLayer = pAPLayerFac.pLayer
            Dim pFacGeo As IGeoDataset = pFacRasterLayer.Raster
            Dim IIden As IIdentify = pFacRasterLayer

            Dim pFSel As IFeatureSelection = pFlayer
            Dim pSelectionSet As ISelectionSet = pFSel.SelectionSet
            Dim pFeature As IFeature

            Dim iSelCount As Long = pSelectionSet.Count
            Dim bSetSelection As Boolean
            ' With an empty selection, an ID-set selection of the whole class is built so the loop
            ' covers every subbasin.
            If iSelCount = 0 Then
                pSelectionSet = pFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                bSetSelection = True
            End If

            ' The mean cell size serves both as the minimum river length worth sampling and as the
            ' step between samples along a line.
            Dim dMeanCell As Double = PRIREFEN.ApHydro.RasterHelper.GetMeanCellSize(pFacGeo, exMsg)

            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = app.StatusBar
            Dim pcursor As IMouseCursor = New MouseCursor

            pSelectionSet.Search(Nothing, False, pCFeatureCursor)
            pFeature = pCFeatureCursor.NextFeature

            Dim pDoc As IMxDocument = app.Document
            Dim pMap As IMap = pDoc.FocusMap
            Dim pActiView As IActiveView = pMap

            Dim pHMSFunctions As New HMSFunctions
            Dim pHT As New Hashtable
            Dim iSplitPointID As Integer
            Dim pClosePipPoint As IPoint

            ' Each subbasin's HYDROID is matched to river features whose DRAINID equals it; a null
            ' HYDROID skips that subbasin.
            While Not pFeature Is Nothing
                Dim obValue As Object = pFeature.Value(pApField.index)
                If Not IsDBNull(obValue) Then
                    'get feature in riverFC
                    Dim pRiverQFilter As IQueryFilter = New QueryFilter
                    ' The value is joined without quotes, so this filter expects a numeric ID
                    ' field.
                    pRiverQFilter.WhereClause = pRiverApField.Name & " = " & obValue

                    pRiverCursor = pRiverFC.Search(pRiverQFilter, False)
                    Dim pRiverFeature As IFeature = pRiverCursor.NextFeature

                    Dim pRiverCurve As ICurve
                    Dim pArray As IArray
                    While Not pRiverFeature Is Nothing
                        pRiverCurve = pRiverFeature.ShapeCopy
                        ' Lines no longer than one cell give no interior sample points and are
                        ' skipped.
                        If pRiverCurve.Length > dMeanCell Then
                            Dim ifDoSplitSubbasin As Boolean = False
                            Dim pFPoint As IPoint
                            ' Identify returns the cell under the point, and its MapTip text is
                            ' parsed as the accumulation count. A "NoData" cell leaves the
                            ' variable at whatever value it already held.
                            pArray = IIden.Identify(pRiverCurve.FromPoint)
                            Dim pFacIdObj As IRasterIdentifyObj
                            Dim dFrFacValue As Double
                            Dim dToFacValue As Double
                            Dim dCurFacValue As Double
                            Dim pToPoint As ICurve
                            If Not pArray Is Nothing Then
                                pFacIdObj = pArray.Element(0)
                                If pFacIdObj.MapTip <> "NoData" Then
                                    dFrFacValue = CDbl(pFacIdObj.MapTip)
                                End If
                            End If

                            ' The end value is sampled one cell before the line's end. For
                            ' example, a 1000 m line with 30 m cells is read at 970 m, and samples
                            ' below run at 30, 60, … up to 960.
                            Dim dToDistance As Double = pRiverCurve.Length - dMeanCell
                            pRiverCurve.GetSubcurve(0, dToDistance, False, pToPoint)

                            pArray = IIden.Identify(pToPoint.ToPoint)
                            If Not pArray Is Nothing Then
                                pFacIdObj = pArray.Element(0)
                                If pFacIdObj.MapTip <> "NoData" Then
                                    dToFacValue = CDbl(pFacIdObj.MapTip)
                                End If
                            End If
                            pToPoint = Nothing

                            Dim iSubbasinOutlet As Long

                            ' When SpatialQuery sets iSubbasinOutlet to 1, splitting is forced and
                            ' counting restarts from zero. Otherwise the line is split only if the
                            ' rise in accumulation from its start to the near-end sample exceeds
                            ' maxFlowAccCells.
                            HMSFunctions.SpatialQuery(pRiverFC, pRiverCurve.FromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, iSubbasinOutlet)

                            If iSubbasinOutlet = 1 Then
                                ifDoSplitSubbasin = True
                                dFrFacValue = 0
                            Else
                                If dToFacValue - dFrFacValue > maxFlowAccCells Then
                                    ifDoSplitSubbasin = True
                                End If
                            End If

                            If ifDoSplitSubbasin Then
                                Dim i2 As Double = dMeanCell
                                ' Steps one cell at a time from one cell past the start and reads
                                ' the accumulation at each subcurve's start point. If a cell is
                                ' NoData, the previous sample's value is reused.
                                While i2 < dToDistance
                                    pRiverCurve.GetSubcurve(i2, i2 + dMeanCell, False, pToPoint)
                                    pArray = IIden.Identify(pToPoint.FromPoint)
                                    If Not pArray Is Nothing Then
                                        pFacIdObj = pArray.Element(0)
                                        If pFacIdObj.MapTip <> "NoData" Then
                                            dCurFacValue = CDbl(pFacIdObj.MapTip)

                                        End If
                                    End If
                                    pFPoint = pToPoint.FromPoint
                                    ' Only samples below the near-end value count, and a split is
                                    ' recorded once the rise since the last split exceeds the
                                    ' limit. For example, with a limit of 5000, a base of 1000 and
                                    ' a sample of 6100, the rise is 5100, so the point is added.
                                    ' Since 5100/5000 = 1.02 exceeds 1.01, the previous sample
                                    ' point is added too, and 6100 becomes the new base.
                                    If dCurFacValue < dToFacValue Then
                                        If dCurFacValue - dFrFacValue > maxFlowAccCells Then
                                            iSplitPointID += 1
                                            pHT.Add("SplitPointByArea" & iSplitPointID, pFPoint)
                                            If (dCurFacValue - dFrFacValue) / maxFlowAccCells > 1.01 Then
                                                If Not pClosePipPoint Is Nothing Then
                                                    iSplitPointID += 1
                                                    pHT.Add("SplitPointByArea" & iSplitPointID, pClosePipPoint)
                                                End If
                                            End If

                                            dFrFacValue = dCurFacValue
                                        End If
                                    End If
                                    ' The current sample becomes the previous point for the next
                                    ' step. It is cleared after each river line, so a split never
                                    ' pairs points from different lines.
                                    pClosePipPoint = Nothing
                                    pClosePipPoint = pFPoint
                                    pFPoint = Nothing
                                    i2 += dMeanCell
                                    pToPoint = Nothing
                                End While
                            End If
                        End If

                        pRiverCurve = Nothing
                        pClosePipPoint = Nothing

                        ' Each matching river feature is processed on its own, but the split base
                        ' and near-end value are recomputed per line.
                        pRiverFeature = pRiverCursor.NextFeature
                    End While
                    If Not pRiverCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pRiverCursor)
                        pRiverCursor = Nothing
                    End If
                End If
                pFeature = pCFeatureCursor.NextFeature
            End While

            'for pHT split
            Dim pKeyCollection As ICollection = pHT.Keys

            Dim config As Hashtable
            Dim sKey As String
            Dim pPoint As IPoint
            Dim i As Long = 0
            ' Hashtable keys enumerate in hash order rather than by their numeric suffix, so
            ' splits run in no fixed sequence. Each point gets a fresh configuration table with
            ' ISBATCH true, the point under USERPNT and a zero SEARCHDIST.
            For Each sKey In pKeyCollection
                i = i + 1
                pPoint = pHT(sKey)

                config = New Hashtable
                config.Add(HMSConfig.C_APPROGMGR, ApConfigWork.apProgMgr)
                config.Add(HMSConfig.C_APPLICATION, app)
                config.Add(HMSConfig.C_MAP, pMap)
                ' C_MSG starts as the title, and after doRiverSplit returns False it is read back
                ' as that split's error text.
                config.Add(HMSConfig.C_MSG, title)
                config.Add(HMSConfig.C_NAME, sKey)
                config.Add(HMSConfig.C_DESC, sKey)
                config.Add(ApConfigWork.apProgMgr.GetResString(TOC.TagName_ApLayers), apLayers)
                config.Add("ISBATCH", True)
                config.Add("USERPNT", pPoint)
                config.Add("SEARCHDIST", 0)

                pStatusBar.Message(0) = "Splitting subbasin to limit maximum area - " & i
                pcursor.SetCursor(2)
                If pHMSFunctions.doRiverSplit(config) = False Then
                    exMsg &= ControlChars.NewLine & config.Item(HMSConfig.C_MSG)
                End If
                config = Nothing
            Next

            Return exMsg
        Catch ex As Exception
            Return ex.ToString

        Finally
            ' Releasing here covers exceptions thrown mid-loop. On normal exit pRiverCursor has
            ' already been released and cleared inside the loop, so only the subbasin cursor is
            ' still open.
            If Not pCFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCFeatureCursor)
                pCFeatureCursor = Nothing
            End If

            If Not pRiverCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Copies the ApLayer XML node for each layer in cApLayers from a source configuration into the
    ''' matching destination node. The source is the named map view, or the template view when
    ''' MapNameFrom is empty. Layers already present at the destination are left alone unless
    ''' bOverwrite is set; then the old node is removed and a deep clone appended. Returns the
    ''' number of nodes added or replaced, or -1 after logging an exception.
    ''' </summary>
    Public Shared Function try2CopyApLayersNode(ByVal FromConfig As String, ByVal ToConfig As String, ByVal cApLayers As ApLayers,
                                            Optional ByVal MapNameFrom As String = "", Optional ByVal MapNameTo As String = "",
                                            Optional ByVal AttributeName As String = "TagName", Optional ByVal bOverwrite As Boolean = False) As Integer

        Dim lStartTick As Long
        lStartTick = Date.Now.Ticks

        Dim progMgr As ApProgworkMgr = ApConfigWork.apProgMgr
        Dim iChildsAdded As Integer = 0
        Try
            Dim FromLNode As Xml.XmlNode
            Dim ToLNode As Xml.XmlNode
            Dim oFromCopyNode As Xml.XmlNode
            Dim oToExistNode As Xml.XmlNode
            ' With a source map name, the MapView whose TagName matches is found first and its
            ' ApLayers child read from it.
            If Not MapNameFrom = "" Then
                FromLNode = progMgr.GetMapViewsNode(FromConfig)
                FromLNode = progMgr.XMLMgr.GetChildNodeByName(FromLNode, "MapView[@TagName='" & MapNameFrom & "']", False)
                oFromCopyNode = progMgr.XMLMgr.GetChildNodeByName(FromLNode, progMgr.GetResString(TOC.TagName_ApLayers), True)
            Else
                FromLNode = progMgr.GetTemplateViewNode(FromConfig)
                oFromCopyNode = progMgr.XMLMgr.GetChildNodeByName(FromLNode, progMgr.GetResString(TOC.TagName_ApLayers), True)
            End If

            ' For a named destination map view, each level that lookup returns as Nothing is
            ' requested again through GetSectionNode with its full path. These levels are the map
            ' views section, the MapView and its ApLayers child.
            If Not MapNameTo = "" Then
                ToLNode = progMgr.GetMapViewsNode(ToConfig)
                If ToLNode Is Nothing Then
                    ToLNode = progMgr.XMLMgr.GetSectionNode(ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_Geo_Conf) & "/" & ToConfig & "/" & ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_MAPVIEW_Conf), Nothing)
                End If
                ToLNode = progMgr.XMLMgr.GetChildNodeByName(ToLNode, "MapView[@TagName='" & MapNameTo & "']", False)
                If ToLNode Is Nothing Then
                    ToLNode = progMgr.XMLMgr.GetSectionNode(ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_Geo_Conf) & "/" & ToConfig & "/" & ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_MAPVIEW_Conf) & "/MapView[@TagName='" & MapNameTo & "']", Nothing)
                End If
                oToExistNode = progMgr.XMLMgr.GetChildNodeByName(ToLNode, progMgr.GetResString(TOC.TagName_ApLayers), True)
                If oToExistNode Is Nothing Then
                    oToExistNode = progMgr.XMLMgr.GetSectionNode(ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_Geo_Conf) & "/" & ToConfig & "/" & ApConfigWork.apProgMgr.GetResString(TOC.OBJECT_MAPVIEW_Conf) & "/MapView[@TagName='" & MapNameTo & "']" & "/" & progMgr.GetResString(TOC.TagName_ApLayers), Nothing)
                End If
            Else
                ' Without a destination map name, the template view's ApLayers child is used
                ' directly, with no GetSectionNode fallback.
                ToLNode = progMgr.GetTemplateViewNode(ToConfig)
                oToExistNode = progMgr.XMLMgr.GetChildNodeByName(ToLNode, progMgr.GetResString(TOC.TagName_ApLayers), True)
            End If

            Dim opLayerExistNode As Xml.XmlNode
            Dim opLayerCopyNode As Xml.XmlNode

            For Each opLayer In cApLayers.Values
                ' Nodes are matched by their TagName attribute against each layer's TagName; a
                ' layer absent from the source adds nothing.
                opLayerExistNode = progMgr.XMLMgr.GetChildNodeByName(oToExistNode, progMgr.GetResString(TOC.Tags_ApLayer) & "[@TagName='" & opLayer.TagName & "']", False) ' check whether the destination node contains the same layer
                If opLayerExistNode Is Nothing Then
                    opLayerCopyNode = progMgr.XMLMgr.GetChildNodeByName(oFromCopyNode, progMgr.GetResString(TOC.Tags_ApLayer) & "[@TagName='" & opLayer.TagName & "']", False) ' Get the layer node from source
                    If Not (opLayerCopyNode Is Nothing) Then
                        oToExistNode.AppendChild(opLayerCopyNode.CloneNode(True))
                        iChildsAdded += 1
                    End If
                ElseIf bOverwrite Then
                    opLayerCopyNode = progMgr.XMLMgr.GetChildNodeByName(oFromCopyNode, progMgr.GetResString(TOC.Tags_ApLayer) & "[@TagName='" & opLayer.TagName & "']", False) ' Get the layer node from source
                    If Not (opLayerCopyNode Is Nothing) Then
                        ' Removing and then appending moves a replaced layer to the end of the
                        ' list, so overwriting changes node order.
                        oToExistNode.RemoveChild(opLayerExistNode)
                        oToExistNode.AppendChild(opLayerCopyNode.CloneNode(True))
                        iChildsAdded += 1
                    End If
                End If
            Next
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' -1 separates failure from zero nodes copied; nodes appended before the exception
            ' stay in the destination.
            iChildsAdded = -1
        End Try
        Return iChildsAdded
    End Function
#End Region

End Class
