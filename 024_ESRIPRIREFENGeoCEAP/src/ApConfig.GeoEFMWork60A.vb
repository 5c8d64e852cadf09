' Lays out a triangular lattice of circular sample units over each functional patch and scores
' each unit against the FIT grid raster. DoGeoEFMWork60A takes the envelope of every feature in
' the functional-patch layer and places points across it, spaced 2·dR apart. It can translate the
' whole lattice, then passes the points through GetPointsInPolygon against the source patch shape.
' The remaining points are written, tagged with the patch's HYDROID, to the EFM centroid layer.
' Those points are then buffered by dR into the EFM unit patch layer, and zonal statistics sum the
' FIT grid under each circle into ValueSum through a table join. When dLevel is positive, each
' circle is also flagged in the FN_IsValid field. The geoprocessor's overwrite and add-to-map
' settings are changed for the run and put back in Finally.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog

Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' work for FunctionalPatch layer. Create point-layer in it for EFM centroid point, create polygon patch layer for EFM patch. Create buffer polygon for EFM ZoneStat
    ''' Applicable to GeoCEA version 6.0A
    ''' </summary>
    ''' <param name="cApLayers">ApLayers object</param>
    ''' <param name="dR">R size in meter</param>
    Public Shared Function DoGeoEFMWork60A(ByVal cApLayers As ApLayers, _
                                         ByVal dR As Double, _
                                         ByVal dShiftDelta As Double, _
                                         ByVal dShiftDir As Double, ByVal dLevel As Double, Optional ByVal debugLevel As Integer = 15) As Integer

        Dim pGPUtils As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim aOvewrite As Boolean
        Dim aGPAddOutputsToMap As Boolean
        Dim ptIndex As Integer
        Dim pFtLayer As IFeatureLayer
        Dim pEFMcentroidFC As IFeatureClass
        Dim vArray As IVariantArray

        Dim pBoundingPolyFC As IFeatureClass
        Dim pBoundingPolyFcName As String
        Dim pCursor As IFeatureCursor
        Dim pFt As IFeature
        Dim pGeom As IPolygon
        Dim pPatchEdgeCol As IPointCollection
        Dim pPolys As List(Of IPolyline)
        Dim pPoly As IPolyline
        Dim pInputPolyFC As IFeatureClass
        Dim pInputPolyFt As IFeature
        Dim pEFMcentroidFt As IFeature

        Dim i, j As Integer
        Dim iOrigFID As Integer = 0
        Dim iHydroID As Integer
        Dim iHydroValue As Integer
        Dim iFeatureID As Integer
        Dim p1, p2 As IPoint
        Dim pRightPtList, pLeftPtList, pTopPtList, pBotPtList As List(Of IPoint)
        Dim pOPtList As List(Of IPoint)
        Dim p, pL As IPoint
        Dim pL1 As IPolyline
        Dim pLines As List(Of IPolyline)
        Dim pValidPointList As List(Of IPoint)

        Dim dRA, dR2X, dRA3X, dRA2 As Double
        Dim strMsg As String = ""
        Dim startTicks As Long
        Dim startTicks00 As Long
        Dim idx As Integer = 0

        ' Both offsets stay 0 unless dShiftDelta is positive, so by default the lattice is not
        ' moved.
        Dim dSX As Double = 0
        Dim dSY As Double = 0
        Dim pApLayerPatch As ApLayer
        Dim pApLayerFITGrid As ApLayer

        ' startTicks is reset after each progress message, so each dt covers only the step just
        ' finished; startTicks00 is kept for the total time reported in Finally.
        startTicks = DateTime.Now.Ticks
        startTicks00 = DateTime.Now.Ticks

        Try
            ' dShiftDir is in degrees, measured counterclockwise from the +X axis; for example,
            ' delta 50 and direction 90 give dSX ≈ 0 and dSY = 50.
            If dShiftDelta > 0 Then
                dSX = dShiftDelta * Math.Cos(dShiftDir / 180 * Math.PI)
                dSY = dShiftDelta * Math.Sin(dShiftDir / 180 * Math.PI)
            End If

            ' With cos 60° = 0.5 and sin 60° ≈ 0.866, dRA3X equals dR, dR2X is 2·dR and dRA2 is
            ' about 1.732·dR. For dR = 100 they are 100, 200 and 173.2. Lattice neighbours then
            ' sit sqrt(100² + 173.2²) = 200 apart, so buffers of radius dR just touch.
            dRA3X = 2 * dR * Math.Cos(Math.PI / 3)
            dR2X = 2 * dR
            dRA2 = 2 * dR * Math.Sin(Math.PI / 3)

            pGPUtils = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            ' The caller's geoprocessor settings are captured here so that Finally can restore
            ' them after they are overridden below.
            aOvewrite = pGP.OverwriteOutput
            aGPAddOutputsToMap = pGP.AddOutputsToMap

            pFtLayer = cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH).pLayer
            pInputPolyFC = pFtLayer.FeatureClass
            ' FindField gives −1 when HYDROID is absent, and the later check then leaves
            ' iHydroValue at 0.
            iHydroID = pInputPolyFC.Fields.FindField("HYDROID")


            '1. open layer EFMcentroid and create new feature
            pEFMcentroidFC = CType(cApLayers.GetApLayerByTagName(LN_EFMCENTROID).pLayer, IFeatureLayer).FeatureClass
            iFeatureID = pEFMcentroidFC.Fields.FindField("FEATUREID")
            ' The AddField parameters are positional: table, name, type, then blanks for
            ' precision, scale, length and alias, then NULLABLE. The index is read again
            ' afterwards because the new field's position is only known once it exists.
            If iFeatureID < 0 Then 'add field
                vArray = New VarArray
                vArray.Add(pEFMcentroidFC)
                vArray.Add("FEATUREID")
                vArray.Add("LONG")
                vArray.Add("")
                vArray.Add("")
                vArray.Add("")
                vArray.Add("")
                vArray.Add("NULLABLE")
                vArray.Add("")
                pGP.Execute("AddField_management", vArray, Nothing)
                iFeatureID = pEFMcentroidFC.Fields.FindField("FEATUREID")
            End If
            ' The edit session must be open before CreateFeature and Store are called on this
            ' class in the patch loop; it is closed in Finally.
            pGPUtils.SetupEditSession(pEFMcentroidFC)

            'set Geoprocessor
            vArray = New VarArray
            ' The prior GP settings, kept when pGP was made, are restored in Finally. Overwrite is
            ' turned on so in_memory\BoundingPoly, the buffer output and the zonal table replace
            ' those of earlier runs.
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            '2. create a temp layer for storing Boundaing polys
            vArray = New VarArray
            pBoundingPolyFcName = "in_memory\BoundingPoly"
            vArray = New VarArray
            vArray.Add(pFtLayer.Name)
            vArray.Add(pBoundingPolyFcName)
            vArray.Add("ENVELOPE")
            vArray.Add("NONE")
            vArray.Add("#")
            vArray.Add("NO_MBG_FIELDS")
            ' The ENVELOPE geometry with group option NONE yields one rectangle per input feature,
            ' and the tool adds ORIG_FID pointing back to the source feature. NO_MBG_FIELDS skips
            ' the extra geometry attributes.
            pGP.Execute("MinimumBoundingGeometry_management", vArray, Nothing)


            pBoundingPolyFC = pGPUtils.OpenFeatureClassFromString(pBoundingPolyFcName)
            iOrigFID = pBoundingPolyFC.Fields.FindField(FN_ORIG_FID)


            ' GetDSMsg is given 10000000 ticks per second, which matches DateTime ticks of 100 ns,
            ' so dt is reported in seconds.
            strMsg = "Boundary polygons created. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
            SetMsg(strMsg)
            startTicks = DateTime.Now.Ticks

            'loop thru each polygon in BoundingPoly
            pCursor = pBoundingPolyFC.Search(Nothing, False)
            ' Each envelope record drives one pass of the loop: lattice building, optional shift,
            ' clipping to the patch, then storing the points.
            pFt = pCursor.NextFeature()
            While Not pFt Is Nothing
                pGeom = pFt.ShapeCopy
                ' The envelope ring is closed, so for a rectangle it holds five points and its
                ' last point repeats point 0.
                pPatchEdgeCol = pGeom
                pPolys = New List(Of IPolyline)
                pLines = New List(Of IPolyline)
                pRightPtList = New List(Of IPoint)  'right side edge points
                pLeftPtList = New List(Of IPoint)  'left 
                pTopPtList = New List(Of IPoint)   'top
                pBotPtList = New List(Of IPoint)   'bott
                pValidPointList = New List(Of IPoint) 'target valid points

                pPoly = New PolylineClass
                p1 = pPatchEdgeCol.Point(0)
                p2 = pPatchEdgeCol.Point(1)
                CType(pPoly, IPointCollection).AddPoint(p1)
                CType(pPoly, IPointCollection).AddPoint(p2)
                pLines.Add(pPoly)

                pPoly = New PolylineClass
                p1 = pPatchEdgeCol.Point(pPatchEdgeCol.PointCount - 2)
                p2 = pPatchEdgeCol.Point(pPatchEdgeCol.PointCount - 3)
                CType(pPoly, IPointCollection).AddPoint(p1)
                CType(pPoly, IPointCollection).AddPoint(p2)
                pLines.Add(pPoly)

                ' The first entry of pPolys runs from the closing point, which equals point 0, to
                ' point PointCount−2, which is point 3. The second runs from point 1 to point 2.
                ' These are opposite, parallel edges running the same way, so equal distances
                ' along them give matching positions across the envelope.
                pPoly = New PolylineClass
                p1 = pPatchEdgeCol.Point(pPatchEdgeCol.PointCount - 1)
                p2 = pPatchEdgeCol.Point(pPatchEdgeCol.PointCount - 2)
                CType(pPoly, IPointCollection).AddPoint(p1)
                CType(pPoly, IPointCollection).AddPoint(p2)
                pPolys.Add(pPoly)

                pPoly = New PolylineClass
                p1 = pPatchEdgeCol.Point(1)
                p2 = pPatchEdgeCol.Point(2)
                CType(pPoly, IPointCollection).AddPoint(p1)
                CType(pPoly, IPointCollection).AddPoint(p2)
                pPolys.Add(pPoly)


                For j = 0 To pPolys.Count - 1 Step 1
                    pPoly = pPolys(j)
                    If j = 0 Then ''do once only
                        ' The step count comes from the first edge only and is reused for the
                        ' second edge, which has the same length.
                        ptIndex = Int(pPoly.Length / dR2X) + 1
                    End If
                    ' Example with edge length 450 and dR 100: ptIndex = Int(450/200)+1 = 3. The
                    ' p1 points fall at 0, 200, 400 and 600, and the p2 points at −100, 100, 300
                    ' and 500. Distances beyond the edge end are extended along its line, so the
                    ' lattice overshoots the envelope rather than falling short.
                    For i = 0 To ptIndex Step 1
                        p1 = New PointClass
                        p2 = New PointClass
                        If i = 0 Then
                            pPoly.QueryFromPoint(p1)
                            ' At i = 0 the second point lies dR before the edge start, extended
                            ' backward along it, which keeps the offset series one half-step
                            ' behind p1.
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendAtFrom, -1 * dRA3X, False, p2)
                        Else
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendAtTo, i * dR2X, False, p1)
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendAtTo, (i - 1) * dR2X + dRA3X, False, p2)
                        End If
                        ' Entries at the same index in the four lists correspond across the
                        ' envelope, and the next loop pairs them by index.
                        If j = 0 Then ''Right side
                            pRightPtList.Add(p1)
                            pTopPtList.Add(p2)
                        Else
                            pLeftPtList.Add(p1)
                            pBotPtList.Add(p2)
                        End If
                    Next i

                    If (debugLevel And 4) = 4 Then
                        pApProgMgr.pUtils.AddGraphicLine(pPoly, pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                    End If
                Next


                'add interlined points
                pPoly = New PolylineClass
                p1 = pRightPtList.Item(0)
                p2 = pLeftPtList.Item(0)
                CType(pPoly, IPointCollection).AddPoint(p1)
                CType(pPoly, IPointCollection).AddPoint(p2)

                ' This count is taken across the envelope width, from the first pair of opposite
                ' points, and is reused for every row.
                ptIndex = Int(pPoly.Length / dRA2) + 1
                ' For each index, pPoly runs between the p1 points of both edges and pL1 between
                ' the p2 points, giving two parallel lines dR apart.
                For i = 0 To (pRightPtList.Count - 1) Step 1
                    pPoly = New PolylineClass
                    p1 = pRightPtList.Item(i)
                    p2 = pLeftPtList.Item(i)
                    CType(pPoly, IPointCollection).AddPoint(p1)
                    CType(pPoly, IPointCollection).AddPoint(p2)

                    pL1 = New PolylineClass
                    p1 = pTopPtList.Item(i)
                    p2 = pBotPtList.Item(i)
                    CType(pL1, IPointCollection).AddPoint(p1)
                    CType(pL1, IPointCollection).AddPoint(p2)

                    ' Example with width 500 and dR 100: ptIndex = Int(500/173.2)+1 = 3, so j
                    ' takes 0 and 2. Points fall at 0 and 346.4 on pPoly and at 173.2 and 519.6 on
                    ' pL1. Alternating between the two lines staggers the rows by dR, which forms
                    ' the triangular lattice.
                    For j = 0 To ptIndex Step 2
                        pL = New PointClass
                        pPoly.QueryPoint(esriSegmentExtension.esriExtendAtTo, j * dRA2, False, pL)
                        ' Bit 4 of debugLevel draws the lattice as map graphics; the default of 15
                        ' has that bit set.
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pL, pApProgMgr.pMap, 4, New RgbColorClass With {.Red = 127, .Green = 127}, 0, "pnt", False, 0, False)
                        End If
                        pValidPointList.Add(pL)

                        pL = New PointClass
                        pL1.QueryPoint(esriSegmentExtension.esriExtendAtTo, (j + 1) * dRA2, False, pL)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pL, pApProgMgr.pMap, 4, New RgbColorClass With {.Red = 127, .Blue = 120}, 0, "pnt", False, 0, False)
                        End If
                        pValidPointList.Add(pL)
                    Next j
                Next i

                strMsg = pValidPointList.Count & " centroid points. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
                SetMsg(strMsg)
                startTicks = DateTime.Now.Ticks


                'here to add shift
                If dShiftDelta > 0 Then
                    ' The shift builds new points into a separate list, so the unshifted lattice
                    ' points are not altered.
                    pOPtList = New List(Of IPoint)
                    For Each p In pValidPointList
                        pL = New PointClass With {.X = p.X + dSX, .Y = p.Y + dSY}
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pL, pApProgMgr.pMap, 3, New RgbColorClass With {.Red = 50, .Blue = 50, .Green = 50}, 0, "pnt", False, 0, False)
                        End If
                        pOPtList.Add(pL)
                    Next
                    pValidPointList = pOPtList
                    strMsg = pValidPointList.Count & " center points shifted. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
                    SetMsg(strMsg)
                    startTicks = DateTime.Now.Ticks
                End If

                ' FindField returns −1 when ORIG_FID is absent; then no clipping to the patch
                ' shape happens and every lattice point of the envelope is stored. A failure
                ' inside the Try is logged and no points are stored for that patch.
                iHydroValue = 0
                If iOrigFID > 0 Then
                    Try
                        ' ORIG_FID is used as the object ID for GetFeature on the functional-patch
                        ' class, linking each envelope to its source patch.
                        i = pFt.Value(iOrigFID)
                        pInputPolyFt = pInputPolyFC.GetFeature(i)
                        If iHydroID > 0 AndAlso Not IsDBNull(pInputPolyFt.Value(iHydroID)) Then
                            iHydroValue = pInputPolyFt.Value(iHydroID)
                        End If
                        pGeom = pInputPolyFt.ShapeCopy
                        ' The shape of the source patch, not its envelope, is passed here, and the
                        ' returned list replaces the lattice.
                        pValidPointList = GetPointsInPolygon(pValidPointList, pGeom, dR)
                    Catch ex As Exception 'error while selecting features in polygon, then skip this patch
                        Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
                        pValidPointList = New List(Of IPoint)
                    End Try
                End If

                strMsg = pValidPointList.Count & " centroid points selected. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
                SetMsg(strMsg)
                startTicks = DateTime.Now.Ticks

                ' Each remaining point becomes its own feature in the EFM centroid class, inside
                ' the edit session opened earlier.
                For Each pL In pValidPointList
                    pEFMcentroidFt = pEFMcentroidFC.CreateFeature
                    ' When HYDROID is not found or is null, FEATUREID is written as 0.
                    If iFeatureID >= 0 Then
                        pEFMcentroidFt.Value(iFeatureID) = iHydroValue
                    End If
                    pEFMcentroidFt.Shape = pL
                    pEFMcentroidFt.Store()
                Next
                strMsg = pValidPointList.Count & " centroid points saved. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
                SetMsg(strMsg)
                startTicks = DateTime.Now.Ticks

                ' Fetching the next envelope last ensures that the loop ends when the cursor
                ' returns Nothing.
                pFt = pCursor.NextFeature()
            End While

            '3. create buffer polygon for ZonalStatistics
            pApLayerPatch = cApLayers.GetApLayerByTagName(LN_EFMUnitPATCH)
            pGP.AddOutputsToMap = False
            s = pApLayerPatch.FullDataPathFC
            vArray = New VarArray
            vArray.Add(pEFMcentroidFC)
            vArray.Add(s)
            vArray.Add(dR)
            vArray.Add("FULL")
            vArray.Add("ROUND")
            ' Every stored centroid is buffered by dR with FULL sides and ROUND ends, giving one
            ' circle per point. Because OverwriteOutput is on, an existing output at this path is
            ' replaced.
            pGP.Execute("Buffer_analysis", vArray, Nothing)

            'first add field to layer
            vArray = New VarArray
            vArray.Add(pApLayerPatch.FullDataPathFC)
            vArray.Add("ValueSum")
            vArray.Add("DOUBLE")
            vArray.Add("10")
            vArray.Add("6")
            ' ValueSum is created as a DOUBLE with precision 10 and scale 6 to receive the zonal
            ' sum.
            pGP.Execute("AddField_management", vArray, Nothing)

            vArray = New VarArray
            vArray.Add(pApLayerPatch.FullDataPathFC)
            vArray.Add(FN_IsValid)
            vArray.Add("SHORT")
            vArray.Add("10")
            vArray.Add("6")
            ' The FN_IsValid field is passed the same precision and scale values, though it is
            ' created as a SHORT.
            pGP.Execute("AddField_management", vArray, Nothing)


            strMsg = "Circle polygons are created and saved to " & s & ". " & "Getting Zonal Values...." & " dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
            SetMsg(strMsg)
            startTicks = DateTime.Now.Ticks

            Dim pupt_FC As IFeatureClass
            ' The new class is wrapped in a fresh layer and added to the map, because the join and
            ' the CalculateField calls below address it through that layer.
            pupt_FC = TryToOpenFeatureClassFromString(pApLayerPatch.FullDataPathFC, Nothing)
            '---use ZonalStatisticsAsTable method
            'create ZonalTblTemp table
            Dim sTemZonalTbl As String = "ZonalTblTemp"
            Dim pPatchFtLayer As IFeatureLayer
            pPatchFtLayer = New FeatureLayerClass
            pPatchFtLayer.FeatureClass = pupt_FC
            pPatchFtLayer.Name = pupt_FC.AliasName
            pApProgMgr.pMap.AddLayer(pPatchFtLayer)
            pApLayerFITGrid = cApLayers.GetApLayerByTagName(LN_FITGRID)


            'GP ZonalStatisticsAsTable
            s = pApLayerFITGrid.FullDataPathFC
            ' The temporary table is placed in the patch layer's target location, adding a
            ' backslash only when one is missing; for example, C:\out becomes C:\out\ZonalTblTemp.
            Dim pTempTableZonal As String = IIf(pApLayerPatch.TargetLocation.EndsWith("\"), pApLayerPatch.TargetLocation & sTemZonalTbl, pApLayerPatch.TargetLocation & "\" & sTemZonalTbl)
            vArray = New VarArray
            vArray.Add(pApLayerPatch.FullDataPathFC)
            vArray.Add(pupt_FC.OIDFieldName)
            vArray.Add(pApLayerFITGrid.FullDataPathFC)
            vArray.Add(pTempTableZonal)
            vArray.Add("DATA")

            pGP.AddOutputsToMap = False
            ' The OID of each circle serves as its zone. The DATA option leaves NoData cells out
            ' of the statistics, so a circle over NoData only gets a smaller or missing sum.
            pGP.Execute("ZonalStatisticsAsTable_sa", vArray, Nothing)

            strMsg = "Done with ZonalStatistics. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
            SetMsg(strMsg)
            startTicks = DateTime.Now.Ticks

            Dim pTempTable As ITable = TryToOpenTableFromString(pTempTableZonal, pGPUtils)
            Dim pMSField As String = "SUM"
            Dim pField As IField
            ' The sum column is looked for as SUM and then SUM_. If neither exists, the user picks
            ' from the table's numeric fields. strSA and the dialog are filled in the same order,
            ' so the Choice index maps straight to a name. A cancelled dialog leaves SUM_.
            If (pTempTable.Fields.FindField(pMSField) < 0) Then
                pMSField = "SUM_"
                If (pTempTable.Fields.FindField(pMSField) < 0) Then
                    Dim i2 As Integer = 0
                    Dim pSF As IListDialog = New ListDialogClass
                    Dim strSA() As String = {}
                    For i = 0 To pTempTable.Fields.FieldCount - 1 Step 1
                        pField = pTempTable.Fields.Field(i)
                        If pField.Type = esriFieldType.esriFieldTypeDouble OrElse pField.Type = esriFieldType.esriFieldTypeInteger OrElse pField.Type = esriFieldType.esriFieldTypeSingle OrElse pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                            ReDim Preserve strSA(i2)
                            strSA(i2) = pField.Name
                            pSF.AddString(pField.Name)
                            i2 = i2 + 1
                        End If
                    Next
                    If pSF.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) = True Then
                        pMSField = strSA(pSF.Choice)
                    End If
                End If
            End If
            ' The join matches the layer's OID field to a table field with the same name plus _1,
            ' which is where this code expects the zone values to be.
            JoinTableToLayer(CType(pPatchFtLayer, IGeoFeatureLayer), pTempTable, pupt_FC.OIDFieldName, pupt_FC.OIDFieldName & "_1", Nothing)

            ' After the join, field names are qualified by table, so the expression reads
            ' ZonalTblTemp.<sum field>. The target field is qualified by the class alias, for
            ' example ZonalTblTemp.SUM into <alias>.ValueSum.
            Dim s1 As String = "!" & sTemZonalTbl & "." & pMSField & "!"
            Dim s2 As String = pupt_FC.AliasName & "." & "ValueSum"
            vArray = New VarArray
            vArray.Add(pPatchFtLayer.Name)
            vArray.Add(s2)
            vArray.Add(s1)
            vArray.Add("PYTHON")
            pGP.Execute("CalculateField_management", vArray, Nothing)
            strMsg = "ValueSum field values calculated. dt=" & ApConfigBasic.GetDSMsg(startTicks, -1, 10000000, "0.00", "s")
            SetMsg(strMsg)
            startTicks = DateTime.Now.Ticks

            ' With dLevel positive, the Python code block sets FN_IsValid to 1 when ValueSum ≥
            ' dLevel and to 0 otherwise; for example, with dLevel 0.5, a sum of 0.7 gives 1 and
            ' 0.3 gives 0. InvariantCulture keeps a dot as the decimal sign in the expression.
            If dLevel > 0 Then
                s1 = s2
                s2 = pupt_FC.AliasName & "." & FN_IsValid

                Dim strc As String = "def IsOK(val, level):"
                strc = strc & vbCrLf & Space(4) & "i = 0"
                strc = strc & vbCrLf & Space(4) & "if(val>=level):"
                strc = strc & vbCrLf & Space(8) & "i = 1"
                strc = strc & vbCrLf & Space(4) & "else:"
                strc = strc & vbCrLf & Space(8) & "i = 0"
                strc = strc & vbCrLf & Space(4) & "return i"

                vArray = New VarArray
                vArray.Add(pPatchFtLayer.Name)
                vArray.Add(s2)
                vArray.Add("IsOK(!" & s1 & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                vArray.Add("Python")
                vArray.Add(strc)
                pGP.Execute("CalculateField_management", vArray, Nothing)
            End If

        Catch ex As Exception
            ' Errors are only logged and not rethrown, so the caller cannot detect a failure
            ' through an exception; Finally still runs.
            Write2Log("DoGeoEFMwork60A" & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' The cursor is released explicitly so that the in-memory class is not held open
            ' through the COM reference.
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Restoring the settings captured at the start keeps this run's overwrite and
            ' add-to-map choices from affecting later geoprocessing calls.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = aGPAddOutputsToMap
                pGP.OverwriteOutput = aOvewrite
            End If
            ' The edit session is cleaned up once the centroid class has been obtained, whether or
            ' not the loop completed.
            If Not pGPUtils Is Nothing AndAlso Not pEFMcentroidFC Is Nothing Then
                pGPUtils.CleanupEditSession(False)
            End If

            strMsg = "Patch creation process completed. dt=" & ApConfigBasic.GetDSMsg(startTicks00, -1, 10000000, "0.00", "s")
            pApProgMgr.SetMsg(strMsg)

        End Try

        ' idx starts at 0 and this method never assigns it again, so the returned value is 0 in
        ' every case.
        Return idx
    End Function

End Class
