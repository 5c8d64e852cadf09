' Lays a lattice of circle centers over every functional patch, writes the centers as point
' features tagged with the patch's HYDROID, buffers them into circles of radius dR, and scores
' each circle with the sum of a raster. Control runs in a fixed order: bounding envelopes of the
' patches are built first, then each envelope is turned into lattice points and filtered against
' its source patch, and the stored points feed the buffer, zonal statistics, join and field
' calculations. The geoprocessor's output settings and an edit session on the center point class
' are held for the whole run and given back in the Finally block.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
#If isRaster = True Then
Imports ESRI.ArcGIS.DataSourcesRaster
#End If
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "DoPatchWork60"

    ''' <summary>
    ''' Builds the circle patches for the layers in cApLayers. dR is the circle radius, dShiftDelta
    ''' and dShiftDir (degrees) move the whole lattice, dLevel is the IsValid threshold and bit 4 of
    ''' debugLevel draws helper graphics on the map. The return value is always 0, because iReturn
    ''' is never changed; failures only reach the log.
    ''' </summary>
    Public Overloads Shared Function DoGeoEFMWork60A(ByVal cApLayers As ApLayers, ByVal dR As Double, ByVal dShiftDelta As Double, ByVal dShiftDir As Double, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15) As Integer
        Dim lStartTicks As Long = DateTime.Now.Ticks
        Dim lPartialTicks As Long = DateTime.Now.Ticks
        Dim i As Integer
        Dim j As Integer = 0
        Dim iNumPoints As Integer
        Dim dLength As Double
        Dim dLineLength As Double
        Dim dx As Double = 0
        Dim dy As Double = 0
        Dim pLine As IPolyline
        Dim pPts As IPointCollection
        Dim pEnvPts As IPointCollection
        Dim dR2 As Double
        Dim dR3 As Double
        Dim ptCtr As IPoint
        Dim iCtr As Integer
        Dim iNumPolys As Integer
        Dim iReturn As Integer = 0
        Dim numSegments As Integer
        Dim iNumEfmPts As Integer
        Dim pInPointFeatures As IFeatureClass
        Dim pApLayer As ApLayer
        Dim pEfmPatchFC As IFeatureClass
        Dim pEFMCenterPtFC As IFeatureClass

        Dim pFeatureLayer As IFeatureLayer
        Dim pFeat As IFeature
        Dim pFCursor As IFeatureCursor
        Dim pUnitFeat As IFeature

        Dim pVarAry As IVariantArray
        Dim pPtEnv As IPoint
        Dim pPolyEnv As IPolygon
        Dim pInPoint As IPoint
        Dim pOutPoint As IPoint
        Dim outPoints As IPointCollection
        Dim inPoints As Generic.List(Of IPoint)
        Dim centerPts As Generic.List(Of IPoint)
        Dim sLayer As String
        Dim sMsg As String
        Dim bUseCentroid As Boolean
        Dim pWsApLayer As ApLayer
        Dim pInPointApLayer As ApLayer
        Dim pWsFC As IFeatureClass
        Dim pUnitPatchFC As IFeatureClass
        Dim pFeatureLayer2 As IFeatureLayer

        Dim pTable As ITable
        Dim lProcessTicks As Long

        Dim sWsFile As String
        Dim ptnCols As Integer
        Dim sCenterPt As String
        Dim sGridCode As String
        Dim sZType As String
        Dim sJoinTblName As String

        Dim dVal As Double

        Dim bAns As Boolean
        Dim sTmpFormat As String
        Dim sCode As String
        Dim pSpRef As ISpatialReference
        Dim pLayer As ILayer
        Dim iGridCodeField As Integer

        Dim pGPUtilities2 As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim bOld_AddOutputsToMap As Boolean
        Dim bOld_OverwriteOutput As Boolean
        Try
            If dShiftDelta > 0 Then
                ' Direction is counterclockwise from the +X axis, so a delta of 10 at 90 degrees
                ' gives dx near 0 and dy = 10.
                dx = dShiftDelta * Math.Cos(dShiftDir / 180 * Math.PI)
                dy = dShiftDelta * Math.Sin(dShiftDir / 180 * Math.PI)
            End If
            ' dR2 works out to dR and dR3 to 2*dR, the spacing of tangent circles along a side.
            dR2 = 2 * dR * Math.Cos(60 / 180 * Math.PI)
            dR3 = 2 * dR
            ' dLength is dR*sqrt(3), about 1.732 for dR = 1. Rows of centers spaced dR apart along
            ' one side, with alternate points dLength apart across, put every neighbour 2*dR away,
            ' so the circles touch in a hexagonal packing.
            dLength = 2 * dR * Math.Sin(60 / 180 * Math.PI)

            pGPUtilities2 = New GPUtilitiesClass
            pGP = New GeoProcessor
            ' The caller's settings are saved here so that the Finally block can restore them
            ' after they are changed below.
            bOld_OverwriteOutput = pGP.OverwriteOutput
            bOld_AddOutputsToMap = pGP.AddOutputsToMap

            'Open the required layers
            pApLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH)
            pFeatureLayer = pApLayer.pLayer
            pEfmPatchFC = pFeatureLayer.FeatureClass
            Dim iEFMHydroIDField As Integer
            ' A result of -1 or 0 leaves FEATUREID at 0, because the lookup further down needs an
            ' index above 0.
            iEFMHydroIDField = pEfmPatchFC.Fields.FindField("HYDROID")

            'Open the required layers
            pApLayer = cApLayers.GetApLayerByTagName(LN_EFMCENTROID)
            pFeatureLayer2 = pApLayer.pLayer
            pEFMCenterPtFC = pFeatureLayer2.FeatureClass

            Dim iEFMIDField As Integer
            iEFMIDField = pEFMCenterPtFC.Fields.FindField("FEATUREID")
            ' When FEATUREID is missing it is added as a nullable LONG and looked up again, so
            ' later writes have a valid index.
            If iEFMIDField < 0 Then
                'Add one field
                pVarAry = New VarArrayClass
                pVarAry.Add(pEFMCenterPtFC)
                pVarAry.Add("FEATUREID")
                pVarAry.Add("LONG")
                pVarAry.Add("")
                pVarAry.Add("")
                pVarAry.Add("")
                pVarAry.Add("")
                pVarAry.Add("NULLABLE")
                pVarAry.Add("")
                pGP.Execute("AddField_management", pVarAry, Nothing)
                iEFMIDField = pEFMCenterPtFC.Fields.FindField("FEATUREID")
            End If

            ' The edit session stays open across the whole run and is closed in Finally; the
            ' centers are created inside it.
            pGPUtilities2.SetupEditSession(pEFMCenterPtFC)

            ' make minimum bounding geometry of each polygon
            pVarAry = New VarArrayClass

            ' set up output settings (saved when pGP was made)
            pGP.AddOutputsToMap = False
            ' OverwriteOutput lets reruns replace the in-memory envelopes, the buffer output and
            ' the zonal table.
            pGP.OverwriteOutput = True

            pVarAry = New VarArrayClass

            sWsFile = "in_memory\BoundingPoly"
            pVarAry = New VarArrayClass
            pVarAry.Add(pFeatureLayer.Name)
            pVarAry.Add(sWsFile)
            pVarAry.Add("ENVELOPE")
            pVarAry.Add("NONE")
            pVarAry.Add("#")
            pVarAry.Add("NO_MBG_FIELDS")
            ' The layer's name is passed rather than its class, so the tool reads the patches
            ' through the map layer. With grouping NONE each patch gets its own envelope.
            pGP.Execute("MinimumBoundingGeometry_management", pVarAry, Nothing)

            pWsFC = pGPUtilities2.OpenFeatureClassFromString(sWsFile)
            Dim iOrigFidField As Integer
            ' ORIG_FID in the envelope output holds the object ID of the source patch; it is used
            ' below to fetch that patch.
            iOrigFidField = pWsFC.Fields.FindField(FN_ORIG_FID)

            sMsg = "Boundary polygons created. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            lPartialTicks = DateTime.Now.Ticks

            ' Each envelope row is handled independently, and all of its points are stored before
            ' the next row is read.
            pFCursor = pWsFC.Search(Nothing, False)
            pFeat = pFCursor.NextFeature
            Do Until pFeat Is Nothing
                ' ShapeCopy is used so that building side lines never touches the cursor's
                ' geometry.
                pPolyEnv = CType(pFeat.ShapeCopy, IPolygon)
                pEnvPts = CType(pPolyEnv, IPointCollection)
                Dim pSidePoly1 As Generic.List(Of IPolyline)
                pSidePoly1 = New Generic.List(Of IPolyline)
                Dim pSidePoly2 As Generic.List(Of IPolyline)
                pSidePoly2 = New Generic.List(Of IPolyline)
                Dim SidePoly1Pts As Generic.List(Of IPoint)
                SidePoly1Pts = New Generic.List(Of IPoint)
                Dim SidePoints As Generic.List(Of IPoint)
                SidePoints = New Generic.List(Of IPoint)
                Dim SidePoly2Pts As Generic.List(Of IPoint)
                SidePoly2Pts = New Generic.List(Of IPoint)

                Dim centerPoints As Generic.List(Of IPoint)
                centerPoints = New Generic.List(Of IPoint)

                centerPts = New Generic.List(Of IPoint)

                ' start from the first basal side
                pLine = New PolylineClass
                ' The indexes below assume a closed four-corner ring, where point 4 repeats point
                ' 0.
                pPts = CType(pLine, IPointCollection)
                pPts.AddPoint(pEnvPts.Point(0))
                pPts.AddPoint(pEnvPts.Point(1))
                pSidePoly2.Add(pLine)

                ' find a second side 
                pLine = New PolylineClass
                pPts = CType(pLine, IPointCollection)
                pPts.AddPoint(pEnvPts.Point(pEnvPts.PointCount - 2))
                pPts.AddPoint(pEnvPts.Point(pEnvPts.PointCount - 3))
                pSidePoly2.Add(pLine)

                ' if one more side exists, it will be the other basal side
                pLine = New PolylineClass
                pPts = CType(pLine, IPointCollection)
                ' This line runs from corner 0 (through index 4) to corner 3. Together with the
                ' 1-to-2 line below, it gives two parallel sides of equal length and the same
                ' direction.
                pPts.AddPoint(pEnvPts.Point(pEnvPts.PointCount - 1))
                pPts.AddPoint(pEnvPts.Point(pEnvPts.PointCount - 2))
                pSidePoly1.Add(pLine)
                ' connect the first Basal side with the second Basal side
                pLine = New PolylineClass
                pPts = CType(pLine, IPointCollection)
                pPts.AddPoint(pEnvPts.Point(1))
                pPts.AddPoint(pEnvPts.Point(2))
                pSidePoly1.Add(pLine)
                ' now the sidePoly1 only has two segments

                ' loop through two sides converting points to polylines segments
                For i = 0 To pSidePoly1.Count - 1
                    ' The point count is fixed from the first side only, which matches the second
                    ' because the sides are opposite edges of the envelope.
                    pLine = pSidePoly1.Item(i)
                    ' if the first basal side, cut a segment and move to the second sity to cut
                    ' Also calculate iNum Patches
                    If i = 0 Then
                        dLineLength = pLine.Length
                        ' This count reaches past the side's end. For a side of 5 with dR = 1,
                        ' Int(2.5)+1 = 3, and the j loop then makes 4 points per list.
                        iNumPoints = Int(dLineLength / dR3) + 1
                    End If

                    ' Row anchors fall at 0, 2R, 4R… along the side, and offset anchors fall at
                    ' -R, R, 3R…. For the example above these are 0, 2, 4, 6 and -1, 1, 3, 5.
                    For j = 0 To iNumPoints
                        pInPoint = New PointClass
                        pOutPoint = New PointClass
                        ' A negative distance with esriExtendAtFrom places the first offset anchor
                        ' dR before the start of the side, outside the envelope.
                        If j = 0 Then
                            pLine.QueryFromPoint(pInPoint)
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtFrom, -1 * dR2, False, pOutPoint)
                        Else
                            ' esriExtendAtTo lets distances beyond the line's length project past
                            ' its end instead of clamping, so the lattice covers the whole side.
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, j * dR3, False, pInPoint)
                            pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, (j - 1) * dR3 + dR2, False, pOutPoint)
                        End If
                        If i = 0 Then
                            SidePoly1Pts.Add(pInPoint)
                            SidePoly2Pts.Add(pOutPoint)
                        Else
                            SidePoints.Add(pInPoint)
                            centerPoints.Add(pOutPoint)
                        End If
                    Next j
                    ' Debug bit 4 draws each side used for slicing.
                    If (debugLevel And 4) = 4 Then
                        pApProgMgr.pUtils.AddGraphicLine(pLine, pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                    End If

                Next i

                ' The first cross line, between matching anchors on the two sides, measures the
                ' envelope's width; every cross line has that same length.
                pLine = New PolylineClass
                pPts = CType(pLine, IPointCollection)
                pPts.AddPoint(SidePoly1Pts.Item(0))
                pPts.AddPoint(SidePoints.Item(0))

                dLineLength = pLine.Length


                ' For a width of 5 with dR = 1, Int(5/1.732)+1 = 3. The j loop then runs over 0
                ' and 2, giving 2 points on each cross line of the pair.
                numSegments = Int(dLineLength / dLength) + 1
                ' only create the centerpoints
                iNumPoints = SidePoly1Pts.Count - 1
                ' Matching indexes pair anchors at the same distance along both sides, so each
                ' iteration spans the envelope with one row line and one offset line.
                For i = 0 To iNumPoints
                    pLine = New PolylineClass
                    pPts = CType(pLine, IPointCollection)
                    pPts.AddPoint(SidePoly1Pts.Item(i))
                    pPts.AddPoint(SidePoints.Item(i))

                    Dim pSidePoly As IPolyline
                    Dim pSidePoints As IPointCollection
                    pSidePoly = New PolylineClass
                    pSidePoints = CType(pSidePoly, IPointCollection)
                    pSidePoints.AddPoint(SidePoly2Pts.Item(i))
                    pSidePoints.AddPoint(centerPoints.Item(i))
                    ' Even multiples of dLength go on the row line and odd multiples on the offset
                    ' line, which staggers neighbouring rows. In the example, points fall at 0 and
                    ' 3.46 on one line and at 1.73 and 5.20 on the other.
                    For j = 0 To numSegments Step 2
                        pInPoint = New PointClass
                        pLine.QueryPoint(esriSegmentExtension.esriExtendAtTo, (j * dLength), False, pInPoint)
                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pInPoint, pApProgMgr.pMap, 4, New RgbColorClass() With {.Red = 127, .Green = 127}, 0, "pnt", False, 0, False)
                        centerPts.Add(pInPoint)

                        pInPoint = New PointClass
                        pSidePoly.QueryPoint(esriSegmentExtension.esriExtendAtTo, ((j + 1) * dLength), False, pInPoint)
                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pInPoint, pApProgMgr.pMap, 4, New RgbColorClass() With {.Red = 127, .Blue = 120}, 0, "pnt", False, 0, False)
                        centerPts.Add(pInPoint)
                    Next j
                Next i

                sMsg = centerPts.Count & " centroid points. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
                SetMsg(sMsg)
                lPartialTicks = DateTime.Now.Ticks
                ' The shift builds new points, so the unshifted list is replaced whole rather than
                ' edited in place.
                If dShiftDelta > 0 Then
                    Dim pPt4 As IPoint
                    Dim pInPts As Generic.List(Of IPoint)
                    pInPts = New Generic.List(Of IPoint)
                    For Each pPt4 In centerPts
                        pOutPoint = New PointClass
                        pOutPoint.X = pPt4.X + dx
                        pOutPoint.Y = pPt4.Y + dy

                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pOutPoint, pApProgMgr.pMap, 3, New RgbColorClass() With {.Red = 50, .Blue = 50, .Green = 50}, 0, "pnt", False, 0, False)
                        pInPts.Add(pOutPoint)
                    Next pPt4
                    centerPts = pInPts
                    sMsg = centerPts.Count & " center points shifted. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
                    SetMsg(sMsg)
                    lPartialTicks = DateTime.Now.Ticks

                End If
                ' The name suggests an index, but this variable holds the HYDROID value written to
                ' FEATUREID, and it is reset for each envelope.
                iGridCodeField = 0
                ' Without a usable ORIG_FID index, every lattice point of the envelope is kept,
                ' with no patch check and FEATUREID left at 0.
                If iOrigFidField > 0 Then
                    Try
                        ' ORIG_FID ties the envelope back to the patch it came from. If any step
                        ' here throws, it is logged and the patch gets no points.
                        iCtr = pFeat.Value(iOrigFidField)
                        pUnitFeat = pEfmPatchFC.GetFeature(iCtr)
                        ' When HYDROID is not found or is null, FEATUREID gets 0.
                        If iEFMHydroIDField > 0 AndAlso Not IsDBNull(pUnitFeat.Value(iEFMHydroIDField)) Then iGridCodeField = pUnitFeat.Value(iEFMHydroIDField)

                        Dim pUnitPoly As IPolygon
                        pUnitPoly = pUnitFeat.ShapeCopy
                        ' The lattice points go to the helper together with the source patch
                        ' polygon and the radius, and only the points it returns are stored.
                        inPoints = GetPointsInPolygon(centerPts, pUnitPoly, dR)
                    Catch ex As Exception
                        Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
                        inPoints = New Generic.List(Of IPoint)
                    End Try
                Else
                    inPoints = centerPts
                End If

                sMsg = inPoints.Count & " centroid points selected. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
                SetMsg(sMsg)
                lPartialTicks = DateTime.Now.Ticks

                ' create new features
                Dim pMCenterPtFeat As IFeature

                ' One center feature is created and stored per selected point, all in the edit
                ' session opened earlier.
                For Each pInPoint In inPoints
                    pMCenterPtFeat = pEFMCenterPtFC.CreateFeature()
                    If iEFMIDField >= 0 Then
                        pMCenterPtFeat.Value(iEFMIDField) = iGridCodeField
                    End If
                    pMCenterPtFeat.Shape = pInPoint
                    pMCenterPtFeat.Store()
                Next
                sMsg = inPoints.Count & " centroid points saved. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
                SetMsg(sMsg)
                lPartialTicks = DateTime.Now.Ticks

                pFeat = pFCursor.NextFeature()
            Loop


            ' make the circle polygons
            pApLayer = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)

            pGP.AddOutputsToMap = False
            ' The layer variable now points to the unit patch layer, and its full path receives
            ' the buffer output.
            s = pApLayer.FullDataPathFC
            pVarAry = New VarArrayClass
            pVarAry.Add(pEFMCenterPtFC)
            pVarAry.Add(s)
            pVarAry.Add(dR)
            pVarAry.Add("FULL")
            pVarAry.Add("ROUND")
            ' The circles are FULL round buffers of dR around every stored center from all
            ' envelopes, so this step must follow the loop.
            pGP.Execute("Buffer_analysis", pVarAry, Nothing)

            pVarAry = New VarArrayClass
            pVarAry.Add(pApLayer.FullDataPathFC)
            pVarAry.Add("ValueSum")
            pVarAry.Add("DOUBLE")
            pVarAry.Add("10")
            pVarAry.Add("6")
            ' ValueSum is a DOUBLE with precision 10 and scale 6 and receives the zonal sum below.
            pGP.Execute("AddField_management", pVarAry, Nothing)

            pVarAry = New VarArrayClass
            pVarAry.Add(pApLayer.FullDataPathFC)
            pVarAry.Add(FN_IsValid)
            pVarAry.Add("SHORT")
            pVarAry.Add("10")
            pVarAry.Add("6")
            ' The IsValid field is added even when dLevel is 0 or less; in that case this method
            ' never fills it.
            pGP.Execute("AddField_management", pVarAry, Nothing)

            sMsg = "Circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            lPartialTicks = DateTime.Now.Ticks


            ' The buffer class is reopened from its path because the join and the field
            ' calculations need a map layer wrapped around it.
            pInPointFeatures = TryToOpenFeatureClassFromString(pApLayer.FullDataPathFC, Nothing)

            sJoinTblName = "ZonalTblTemp"
            pFeatureLayer = New FeatureLayerClass
            pFeatureLayer.FeatureClass = pInPointFeatures
            pFeatureLayer.Name = pInPointFeatures.AliasName
            pLayer = pFeatureLayer
            ' The layer is added to the map so the geoprocessing calls below can find it by name.
            pApProgMgr.pMap.AddLayer(pLayer)
            pInPointApLayer = cApLayers.GetApLayerByTagName(LN_FITGRID)
            s = pInPointApLayer.FullDataPathFC

            ' A backslash is appended only when the target folder lacks one, so the zonal table
            ' lands inside that folder.
            sZType = IIf(pApLayer.TargetLocation.EndsWith("\"), pApLayer.TargetLocation, pApLayer.TargetLocation & "\") & sJoinTblName
            pVarAry = New VarArrayClass
            pVarAry.Add(pApLayer.FullDataPathFC)
            pVarAry.Add(pInPointFeatures.OIDFieldName)
            pVarAry.Add(pInPointApLayer.FullDataPathFC)
            pVarAry.Add(sZType)
            pVarAry.Add("DATA")

            pGP.AddOutputsToMap = False
            ' Zones are the circles, keyed by their object ID, and values come from the fit grid
            ' layer's raster. DATA skips NoData cells in the sums.
            pGP.Execute("ZonalStatisticsAsTable_sa", pVarAry, Nothing)
            sMsg = "Done with ZonalStatistics. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            lPartialTicks = DateTime.Now.Ticks

            'open zonal stats table
            pTable = TryToOpenTableFromString(sZType, pGPUtilities2)

            ' The sum column name depends on the output format, so SUM is tried first and then
            ' SUM_.
            sGridCode = "SUM"
            If pTable.Fields.FindField(sGridCode) < 0 Then
                sGridCode = "SUM_"
                If pTable.Fields.FindField(sGridCode) < 0 Then
                    Dim iTick As Integer
                    iTick = 0
                    Dim pField As IField
                    Dim pListDialog As IListDialog
                    pListDialog = New ListDialogClass
                    Dim sList() As String
                    ' sList and the dialog receive the same names in the same order, so the
                    ' dialog's Choice index reads straight from sList. Only numeric fields are
                    ' offered.
                    ReDim sList(-1)
                    For i = 0 To pTable.Fields.FieldCount - 1
                        pField = pTable.Fields.Field(i)
                        Select Case pField.Type
                            Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger

                                ReDim Preserve sList(iTick)
                                sList(iTick) = pField.Name
                                pListDialog.AddString(pField.Name)
                                iTick = iTick + 1
                        End Select
                    Next i

                    ' If the dialog is cancelled, sGridCode stays "SUM_" even though that field
                    ' was not found.
                    If pListDialog.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then
                        sGridCode = sList(pListDialog.Choice)
                    End If
                End If
            End If

            ' The join passes the layer's OID field name and that name with "_1" appended, tying
            ' each circle to its zonal row.
            bAns = JoinTableToLayer(CType(pFeatureLayer, IGeoFeatureLayer), pTable, pInPointFeatures.OIDFieldName, pInPointFeatures.OIDFieldName & "_1", Nothing)
            ' After the join, fields are qualified by table name, so the Python expression reads
            ' the sum as, for example, !ZonalTblTemp.SUM!.
            sCenterPt = "!" & sJoinTblName & "." & sGridCode & "!"
            ' The target field is qualified with the layer's alias in the same way.
            sCode = pInPointFeatures.AliasName & ".ValueSum"

            pVarAry = New VarArrayClass
            pVarAry.Add(pFeatureLayer.Name)
            pVarAry.Add(sCode)
            pVarAry.Add(sCenterPt)
            pVarAry.Add("PYTHON")
            ' The calculation runs on the layer by name so that it sees the joined fields.
            pGP.Execute("CalculateField_management", pVarAry, Nothing)

            sMsg = "ValueSum field values calculated. dt=" & GetDSMsg(lPartialTicks, -1, 10000000, "0.00", "s")
            SetMsg(sMsg)
            lPartialTicks = DateTime.Now.Ticks

            ' Use a field calculator for the IsValid field.
            ' When the tolerance is low and the density is high, too many patches of zero values 
            ' may result. Once the patch is deemed invalid, methods such as water source allocation etc. will be skipped;
            ' the saving of time may be important.
            If dLevel > 0 Then
                ' The qualified ValueSum name is reused as the first argument to IsOK.
                sCenterPt = sCode

                sCode = pInPointFeatures.AliasName & ".IsValid"
                ' The Python block returns 1 when the sum is at least the level and 0 otherwise.
                ' Its indentation uses fixed runs of spaces because Python relies on it.
                sTmpFormat = "def IsOK(val, level):"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(4) & "i = 0"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(4) & "if(val>=level):"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(8) & "i = 1"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(4) & "else:"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(8) & "i = 0"
                sTmpFormat = sTmpFormat & vbCrLf & Microsoft.VisualBasic.Space(4) & "return i"

                pVarAry = New VarArrayClass
                pVarAry.Add(pFeatureLayer.Name)
                pVarAry.Add(sCode)
                ' The invariant culture keeps the decimal point in the level. A level of 0.5
                ' written as "0,5" in some locales would be read as two arguments.
                pVarAry.Add("IsOK(!" & sCenterPt & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                pVarAry.Add("Python")
                pVarAry.Add(sTmpFormat)
                pGP.Execute("CalculateField_management", pVarAry, Nothing)

            End If
        Catch ex As Exception
            ' Any failure ends the run here after logging, and the remaining steps are skipped.
            Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pFCursor Is Nothing Then
                ' The cursor is released explicitly so that the COM object for the in-memory class
                ' does not outlive this call.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pGP Is Nothing Then
                ' The geoprocessor's settings are restored whether or not an error occurred.
                pGP.AddOutputsToMap = bOld_AddOutputsToMap
                pGP.OverwriteOutput = bOld_OverwriteOutput
            End If
            If Not (pGPUtilities2 Is Nothing) AndAlso Not (pEFMCenterPtFC Is Nothing) Then

                ' The edit session is closed only if the center point class was opened, matching
                ' where the session was set up.
                pGPUtilities2.CleanupEditSession(False)
            End If
            sMsg = "Patch creation process completed. dt=" & GetDSMsg(lStartTicks, -1, 10000000, "0.00", "s")
            pApProgMgr.SetMsg(sMsg)
        End Try
        ' Always returns 0; callers learn of errors only through the log.
        Return iReturn

    End Function

#End Region

End Class
