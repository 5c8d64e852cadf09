' Extends the shared configuration class with lazily created ArcObjects licence initialisation and
' a routine that covers polygons with a hexagonal grid of equal circles. For each polygon taken
' from a feature layer, the routine buffers it by the radius and lays staggered rows of centre
' points over the buffer's bounding box. It keeps only the points inside the buffer and stores
' them in a point feature class, tagged with the polygon's id. It then buffers all stored points
' into a circle polygon feature class and makes sure that class has a value field and a validity
' field. Geoprocessor output settings are changed for the run and restored afterwards, and an
' optional track-cancel object is checked between steps.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork


<CLSCompliant(False)> _
Partial Public Class ApConfig
    Inherits ApConfigWork
    Shared m_HelpFileName As String = "ARCHYDRO.chm"

    Shared lastPath As String = ""
    Shared bIniConst As Boolean = False
    Shared mAppDebugLevel As Integer = 0
    ''' <summary>
    ''' Shared backing store for AOInitilizer, so one initialiser object serves every caller in the
    ''' process.
    ''' </summary>
    Shared _AOInit As IAoInitialize
    Public Shared ReadOnly Property AOInitilizer As IAoInitialize
        Get
            ' Created on first access only and reused afterwards.
            If (_AOInit Is Nothing) Then
                _AOInit = New AoInitializeClass
            End If
            Return _AOInit
        End Get
    End Property

    ''' <summary>
    ''' True only when the product code reports esriLicenseAvailable; every other status counts as
    ''' unlicensed.
    ''' </summary>
    Public Shared Function IsLicensedForProduct(ByVal licenseCode As esriLicenseProductCode) As Boolean
        Dim licenseStatus As esriLicenseStatus = ApConfig.AOInitilizer.IsProductCodeAvailable(licenseCode)
        Return licenseStatus = esriLicenseStatus.esriLicenseAvailable
    End Function

    ''' <summary>
    ''' Returns the circle polygon feature class, or Nothing if the run is cancelled or fails before
    ''' the buffer output is opened. Centre points are appended to pFCCenterPoint, and nCircles
    ''' receives the total number of points stored. ddx and ddy shift the whole grid, and bit 4 of
    ''' debugLevel draws the working geometry on the map. The incoming dLevel value is overwritten
    ''' and used to hold line lengths.
    ''' </summary>
    Public Shared Function ConstructCirclesDXDY(ByVal pFLPolygon As IFeatureLayer, ByRef pFCCenterPoint As IFeatureClass, ByVal dR As Double, ByVal ddx As Double, ByVal ddy As Double, ByVal dLevel As Double, ByVal Path2Circles As String, ByRef nCircles As Integer, Optional ByVal debugLevel As Integer = 15, Optional ByRef trackCancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing) As IFeatureClass
        Dim lt As Integer = 0
        Dim lt00 As Long = Date.Now.Ticks
        Dim pFeatureCur As IFeatureCursor = Nothing
        Dim pFcCirc As IFeatureClass = Nothing
        Dim pGPRestore As IGeoProcessor = Nothing
        Dim bOverwrite As Boolean = False
        Dim bAddOutput As Boolean = False
        Try
            ' Horizontal offset of alternate rows, which is 2R cos 60° = R; for R = 10 it is 10,
            ' while dx = 20.
            Dim f2 As Double = 2.0 * dR * Math.Cos(60 / 180 * Math.PI)
            Dim dx As Double = 2.0 * dR
            ' Row spacing for touching circles in a hexagonal layout, 2R sin 60° = R√3; for R = 10
            ' it is about 17.32.
            Dim dy As Double = 2.0 * dR * Math.Sin(60 / 180 * Math.PI)
            Dim iLine, ncircle, icircle, xdir, ydir As Integer
            Dim pSFeatureSelection As IFeatureSelection
            Dim pGeoProcessor As IGeoProcessor
            Dim pGPUtils As IGPUtilities2
            Dim pFc As IFeatureClass
            Dim pVArray As IVariantArray
            Dim pFeat, pFeat2 As IFeature
            Dim pFIDName As Integer
            Dim pFIDName2 As Integer
            Dim pcenter, pcp1 As IPoint
            Dim pPointColl, plineColl, ppointCollSel As IPointCollection
            Dim ppoly As IPolygon
            Dim pline, plineSel As IPolyline
            Dim values() As Integer
            Dim lcurvCollection As List(Of IPolyline)
            Dim lcurvCollection2 As List(Of IPolyline)
            Dim lpntList As List(Of IPoint)
            Dim lleftstart As List(Of IPoint)
            Dim lleftend As List(Of IPoint)
            Dim lrightstart As List(Of IPoint)
            Dim lrighttend As List(Of IPoint)
            Dim lcpoints As List(Of IPoint)
            Dim lcpointsSel As List(Of IPoint)
            Dim lcpointsV As List(Of IPoint)
            Dim switchV As Boolean
            Dim pPolgFeat As IFeature
            Dim bUCircles As Boolean
            Dim pFieldIndex, pFieldMatrix, indID As Integer
            Dim pFlyr As ILayer
            Dim pEnvp As IEnvelope
            Dim pEnvpPoly As IPolygon
            Dim pTopo As ITopologicalOperator
            Dim pPolg, pPolgSel As IPolygon
            Dim pDataSet As IDataset
            Dim pWorkSpace As IWorkspace
            Dim pPath As String
            Dim smsg As String
            pGeoProcessor = New GeoProcessor

            pGPUtils = New GPUtilities
            pFc = pFLPolygon.FeatureClass

            ' FindField gives -1 when HYDROID is absent, which later makes each point fall back to
            ' the object id.
            pFIDName = pFc.Fields.FindField("HYDROID")
            pFIDName2 = pFCCenterPoint.Fields.FindField("FEATUREID")
            ' The FEATUREID field is added through AddField_management, with blank optional
            ' arguments and NULLABLE. Its index is then read again because it did not exist
            ' before.
            If pFIDName2 < 0 Then
                pVArray = New VarArray
                pVArray.Add(pFCCenterPoint)
                pVArray.Add("FEATUREID")
                pVArray.Add("LONG")
                pVArray.Add("")
                pVArray.Add("")
                pVArray.Add("")
                pVArray.Add("")
                pVArray.Add("NULLABLE")
                pVArray.Add("")
                pGeoProcessor.Execute("AddField_management", pVArray, Nothing)
                pFIDName2 = pFCCenterPoint.Fields.FindField("FEATUREID")
            End If
            ' The edit session is set up before any CreateFeature/Store call on the point class.
            pGPUtils.SetupEditSession(pFCCenterPoint)
            pVArray = New VarArray
            ' The caller's geoprocessor flags are captured first; pGPRestore is set only after
            ' this, so Finally restores only values that were actually read.
            bOverwrite = pGeoProcessor.OverwriteOutput
            bAddOutput = pGeoProcessor.AddOutputsToMap
            pGPRestore = pGeoProcessor
            pGeoProcessor.AddOutputsToMap = False
            ' Overwriting lets Buffer_analysis replace an existing output at Path2Circles.
            pGeoProcessor.OverwriteOutput = True

            smsg = "Boundary polygons created. dt=" & GetDSMsg(lt00)
            SetMsg(smsg)
            lt00 = Date.Now.Ticks
            pSFeatureSelection = CType(pFLPolygon, IFeatureSelection)
            nCircles = 0
            ' A non-empty selection limits the run to selected polygons; otherwise every feature
            ' in the class is processed.
            If pSFeatureSelection.SelectionSet.Count > 0 Then
                pSFeatureSelection.SelectionSet.Search(Nothing, False, pFeatureCur)
            Else
                pFeatureCur = pFc.Search(Nothing, False)
            End If

            pFeat = pFeatureCur.NextFeature
            Do While Not pFeat Is Nothing
                If Not trackCancel Is Nothing Then
                    ' Exit Function returns Nothing here, but Finally still restores the
                    ' geoprocessor flags and releases the cursor.
                    If Not trackCancel.Continue Then Exit Function
                End If
                ppoly = CType(pFeat.ShapeCopy, IPolygon)
                pTopo = CType(ppoly, ITopologicalOperator)
                ' Buffering by the radius makes the grid extent, and later the point filter, reach
                ' one radius beyond the polygon boundary.
                pEnvpPoly = CType(pTopo.Buffer(dR), IPolygon)
                pEnvp = pEnvpPoly.Envelope
                If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.DrawExtent(pEnvp, pMap)
                ' The envelope becomes a ring of corner points; the index arithmetic below takes
                ' two opposite sides of it as start lines for the rows.
                pPointColl = ExtentToPolygon(pEnvp)
                lcurvCollection = New List(Of IPolyline)
                lcurvCollection2 = New List(Of IPolyline)
                lleftstart = New List(Of IPoint)
                lleftend = New List(Of IPoint)
                lrightstart = New List(Of IPoint)
                lrighttend = New List(Of IPoint)
                lcpoints = New List(Of IPoint)
                pline = New Polyline
                ppointCollSel = pline
                ppointCollSel.AddPoint(pPointColl.Point(0))
                ppointCollSel.AddPoint(pPointColl.Point(1))
                lcurvCollection2.Add(pline)

                pline = New Polyline
                ppointCollSel = pline
                ppointCollSel.AddPoint(pPointColl.Point(pPointColl.PointCount - 2))
                ppointCollSel.AddPoint(pPointColl.Point(pPointColl.PointCount - 3))
                lcurvCollection2.Add(pline)


                ' lcurvCollection holds the two row-start sides: index 0 runs from the last point
                ' to the second-last, and index 1 runs from point 1 to point 2.
                pline = New Polyline
                ppointCollSel = pline
                ppointCollSel.AddPoint(pPointColl.Point(pPointColl.PointCount - 1))
                ppointCollSel.AddPoint(pPointColl.Point(pPointColl.PointCount - 2))
                lcurvCollection.Add(pline)

                pline = New Polyline
                ppointCollSel = pline
                ppointCollSel.AddPoint(pPointColl.Point(1))
                ppointCollSel.AddPoint(pPointColl.Point(2))
                lcurvCollection.Add(pline)
                For iLine = 0 To lcurvCollection.Count - 1
                    If Not trackCancel Is Nothing Then
                        If Not trackCancel.Continue Then Exit Function
                    End If
                    pline = lcurvCollection(iLine)
                    ' ncircle is taken from the first side only and reused for the second, so both
                    ' sides get exactly ncircle+1 points and can be paired by index later.
                    If iLine = 0 Then
                        dLevel = pline.Length
                        ' For a side of length 95 and R = 10, Int(95/20)+1 = 5, so icircle runs 0
                        ' to 5 and places 6 points at 0, 20, …, 100.
                        ncircle = Int(dLevel / dx) + 1.0
                    End If
                    For icircle = 0 To ncircle
                        pcenter = New Point
                        pcp1 = New Point
                        If icircle = 0 Then 'starting point
                            pline.QueryFromPoint(pcenter)
                            ' For the first point, the offset partner lies f2 before the side's
                            ' start, reached by extending along the tangent.
                            pline.QueryPoint(esriSegmentExtension.esriExtendTangents, -1 * f2, False, pcp1)
                        Else
                            pline.QueryPoint(esriSegmentExtension.esriExtendEmbedded, icircle * dx, False, pcenter)
                            ' The offset partner sits f2 past the previous centre, halfway between
                            ' two neighbouring centres when f2 = R.
                            pline.QueryPoint(esriSegmentExtension.esriExtendEmbedded, (icircle - 1) * dx + f2, False, pcp1)
                        End If

                        If iLine = 0 Then
                            lleftstart.Add(pcenter)
                            lleftend.Add(pcp1)
                        Else
                            lrightstart.Add(pcenter)
                            lrighttend.Add(pcp1)
                        End If
                    Next icircle
                    If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicLine(pline, pApProgMgr.pMap)
                Next iLine
                pline = New Polyline
                ppointCollSel = pline
                ppointCollSel.AddPoint(lleftstart(0))
                ppointCollSel.AddPoint(lrightstart(0))
                ' The length of the line joining the first pair of start points sets how many row
                ' positions each cross line needs.
                dLevel = pline.Length
                ' For a cross length of 50 and R = 10, Int(50/17.32)+1 = 3.
                ncircle = Int(dLevel / dy) + 1.0
                For iLine = 0 To lleftstart.Count - 1
                    If Not trackCancel Is Nothing Then
                        If Not trackCancel.Continue Then Exit Function
                    End If
                    pline = New Polyline
                    ppointCollSel = pline
                    ppointCollSel.AddPoint(lleftstart(iLine))
                    ppointCollSel.AddPoint(lrightstart(iLine))

                    plineSel = New Polyline
                    plineColl = plineSel
                    plineColl.AddPoint(lleftend(iLine))
                    plineColl.AddPoint(lrighttend(iLine))

                    ' Each pass places one centre on the main cross line at an even multiple of dy
                    ' and one on the offset line at the next odd multiple. With ncircle = 3,
                    ' icircle takes 0 and 2, giving 0 and 34.64 on the main line and 17.32 and
                    ' 51.96 on the offset line.
                    For icircle = 0 To ncircle Step 2
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then Exit Function
                        End If
                        pcenter = New Point
                        pline.QueryPoint(esriSegmentExtension.esriExtendEmbedded, icircle * dy, False, pcenter)
                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pcenter, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Green = 127})
                        lcpoints.Add(pcenter)

                        pcp1 = New Point
                        plineSel.QueryPoint(esriSegmentExtension.esriExtendEmbedded, (icircle + 1) * dy, False, pcp1)
                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pcp1, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Blue = 120})
                        lcpoints.Add(pcp1)
                    Next icircle
                Next iLine
                smsg = lcpoints.Count & " centroid points. dt=" & GetDSMsg(lt00)
                SetMsg(smsg)
                lt00 = Date.Now.Ticks
                ' The shift is applied only when at least one of ddx and ddy is positive;
                ' otherwise the grid is left unshifted.
                If (ddx > 0 OrElse ddy > 0) Then
                    lcpointsSel = New List(Of IPoint)
                    For Each pnt As IPoint In lcpoints
                        pcp1 = New Point
                        pcp1.X = pnt.X + ddx
                        pcp1.Y = pnt.Y + ddy
                        If (debugLevel And 4) = 4 Then pApProgMgr.pUtils.AddGraphicPoint(pcp1, pApProgMgr.pMap, 3, New RgbColor With {.Red = 50, .Green = 50, .Blue = 50})
                        lcpointsSel.Add(pcp1)
                    Next
                    lcpoints = lcpointsSel
                    smsg = lcpoints.Count & " center points shifted. dt=" & GetDSMsg(lt00)
                    SetMsg(smsg)
                    lt00 = Date.Now.Ticks
                End If
                ' The HydroID is used only when its field index is positive; otherwise the object
                ' id tags the points.
                If pFIDName > 0 Then ' HydroID
                    s = "" & pFeat.Value(pFIDName)
                    ' A HydroID value that does not parse as an integer also falls back to the
                    ' object id.
                    If Not Integer.TryParse(s, indID) Then indID = pFeat.OID

                Else
                    indID = pFeat.OID
                End If
                ' Points are filtered against the buffered polygon, not its envelope, so grid
                ' points in the envelope corners are dropped.
                lcpointsSel = GetPointsInPolygon(lcpoints, pEnvpPoly, 0.0)
                ' nCircles accumulates over all polygons, so it holds the grand total of points
                ' stored.
                nCircles = nCircles + lcpointsSel.Count

                smsg = lcpointsSel.Count & " centroid points selected. dt=" & GetDSMsg(lt00)
                SetMsg(smsg)

                lt00 = Date.Now.Ticks
                For Each pnt As IPoint In lcpointsSel
                    pPolgFeat = pFCCenterPoint.CreateFeature
                    ' Each stored point carries the id of the polygon it was generated for,
                    ' linking its circle back to that polygon.
                    If (pFIDName2 >= 0) Then
                        pPolgFeat.Value(pFIDName2) = indID
                    End If
                    pPolgFeat.Shape = pnt
                    pPolgFeat.Store()
                Next
                smsg = lcpointsSel.Count & " centroid points saved. dt=" & GetDSMsg(lt00)
                SetMsg(smsg)
                lt00 = Date.Now.Ticks
                pFeat = pFeatureCur.NextFeature
            Loop ' for each polygon
            ' An empty path defaults to an EFMCircles dataset in the point class's workspace.
            If Path2Circles = "" Then
                pDataSet = CType(pFCCenterPoint, IDataset)
                pWorkSpace = pDataSet.Workspace
                pPath = pWorkSpace.PathName
                ' A backslash is appended only when the workspace path does not already end with
                ' one.
                pPath = IIf(pPath.EndsWith("\"), pPath, pPath & "\")
                Path2Circles = pPath & "EFMCircles"
            End If
            pGeoProcessor.AddOutputsToMap = False
            pVArray = New VarArray
            pVArray.Add(pFCCenterPoint)
            pVArray.Add(Path2Circles)
            pVArray.Add(dR)
            pVArray.Add("FULL")
            pVArray.Add("ROUND")

            ' Buffer_analysis arguments: input points, output path, distance dR, side type FULL
            ' and end type ROUND, giving one circle of radius dR per point.
            pGeoProcessor.Execute("Buffer_analysis", pVArray, Nothing)
            pFcCirc = CType(TryToOpenFeatureClassFromString(Path2Circles, Nothing), IFeatureClass)
            ' ValueSum is added as a DOUBLE with precision 10 and scale 6, and only if it is
            ' missing, so reruns on an existing output do not fail.
            If pFcCirc.Fields.FindField("ValueSum") < 0 Then
                pVArray = New VarArray
                pVArray.Add(Path2Circles)
                pVArray.Add("ValueSum")
                pVArray.Add("DOUBLE")
                pVArray.Add("10")
                pVArray.Add("6")
                pGeoProcessor.Execute("AddField_management", pVArray, Nothing)
            End If
            ' The validity field is added as SHORT under the name held in FN_IsValid, again only
            ' when absent.
            If pFcCirc.Fields.FindField(FN_IsValid) < 0 Then
                pVArray = New VarArray
                pVArray.Add(Path2Circles)
                pVArray.Add(FN_IsValid)
                pVArray.Add("SHORT")
                pVArray.Add("6")
                pGeoProcessor.Execute("AddField_management", pVArray, Nothing)
            End If
            smsg = "Circle polygons are created and saved to " & Path2Circles & ". Getting Zonal Values.... dt=" & GetDSMsg(lt00)
            SetMsg(smsg)
            lt00 = Date.Now.Ticks
            ' The class is opened again after the field additions, so the returned object is
            ' opened after any new fields were added.
            pFcCirc = CType(TryToOpenFeatureClassFromString(Path2Circles, Nothing), IFeatureClass)
        Catch ex As Exception
            ' Errors are logged, not raised; the method then returns whatever pFcCirc held at that
            ' point.
            Write2Log("ConstructCircles: " & ex.ToString)
        Finally
            ' The caller's overwrite and add-to-map settings are put back whether the run
            ' succeeded, failed or was cancelled.
            If (pGPRestore IsNot Nothing) Then
                pGPRestore.OverwriteOutput = bOverwrite
                pGPRestore.AddOutputsToMap = bAddOutput
            End If
            If (pFeatureCur IsNot Nothing) Then
                ' The feature cursor is released explicitly so it does not stay open until garbage
                ' collection.
                Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If
        End Try
        Return pFcCirc
    End Function
End Class
