' Builds circle polygons whose centers sit on a hexagonal lattice laid over polygon features.
' ConstructCirclesDXDY walks the selected polygons of a layer, or all of them when nothing is
' selected. Over each polygon's dR buffer it places centers 2·dR apart in rows √3·dR apart,
' optionally shifts them, and filters them with GetPointsInPolygon. The kept points are appended
' to a center-point class, tagged with the polygon's id. After the loop the Buffer tool turns the
' whole center-point class into circles, and two fields are added to the result. A lazily created
' shared AoInitialize backs the license check.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ApConfig
    Inherits ApConfigWork
#Region "Public Constants"

#End Region

    Protected Shared m_HelpFileName As String = "ARCHYDRO.chm"
    Public Shared bIniConst As Boolean = False
    Protected Shared mAppDebugLevel As Integer = 0

    ''' <summary>
    ''' Creates the AoInitialize object on first access and hands back the same shared instance
    ''' afterwards, so every license query goes through one object.
    ''' </summary>
    Public Shared ReadOnly Property AOInitilizer() As ESRI.ArcGIS.esriSystem.IAoInitialize
        Get
            If pAOInitilizer Is Nothing Then
                pAOInitilizer = New ESRI.ArcGIS.esriSystem.AoInitialize
            End If
            Return pAOInitilizer
        End Get
    End Property

    Public Shared Function IsLicensedForProduct(ByVal licenseCode As _
   ESRI.ArcGIS.esriSystem.esriLicenseProductCode) As Boolean

        ' Only the esriLicenseAvailable status counts as licensed; any other status returned for
        ' the product code yields False.
        If AOInitilizer.IsProductCodeAvailable(licenseCode) = esriLicenseStatus.esriLicenseAvailable _
    Then
            IsLicensedForProduct = True
        Else
            IsLicensedForProduct = False
        End If

    End Function

    ''' <summary>
    ''' Polygons are constructed by circled centered at locations given by the center point sored in pFCCenterPoint
    ''' The centers points are attributed with "Featureid" from where polygons will have an attribute.
    ''' </summary>
    ''' <param name="pFCCenterPoint">Center Point feature class. It will get attributed with the Featureid
    ''' which can later be used as the foreign key to select polygons.</param>
    ''' <param name="trackcancel">Use to monitor cancellation</param>
    ''' <param name="ddx">Use to shift all created x coordinate in x direction. Must be smaller dx</param>
    ''' <param name="ddy">Use to shift all created y coordinate in y direction. Must be smaller dy</param>
    ''' <param name="dLevel"> used to distinguish several sets of points</param>
    ''' <param name="Path2Circles">Provide path string to where circles will be stored. If "" then
    ''' circle will be saved in the same GDB pFCCenterPoint resides</param>
    ''' <returns>Circle polygon feature class. </returns>
    ''' <remarks></remarks>
    Public Shared Function ConstructCirclesDXDY(ByVal pFLPolygon As IFeatureLayer, _
                                            ByRef pFCCenterPoint As IFeatureClass, _
                                            ByVal dR As Double, ByVal ddx As Double, ByVal ddy As Double, ByVal dLevel As Double, _
                                            ByVal Path2Circles As String, ByRef nCircles As Integer, _
                                            Optional ByVal debugLevel As Integer = 15, _
                                            Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                            Optional ByRef messages As IGPMessages = Nothing) As IFeatureClass
        ' The result stays Nothing if cancellation returns early; if an exception is thrown before
        ' the circle class is opened, pFCCircles is returned without having been set.
        ConstructCirclesDXDY = Nothing
        Dim pFC As IFeatureClass
        Dim pFCCircles As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim j, nRings, nSegs, idxFeatureID, idxCircleOrder, i As Integer
        Dim dxHalf As Double
        Dim start_time As Long = System.DateTime.Now.Ticks
        Dim pPt, pPt2 As IPoint
        Dim pPtC, pPtR, pPtLL, pPtUL, pPtUR As List(Of IPoint)
        Dim pPtNew As List(Of IPoint)
        Dim pPoly, pPoly2 As IPolyline
        Dim pCtF, pEdt As IPointCollection
        Dim pBnds As List(Of IPolyline)
        Dim dx, dy As Double
        start_time = System.DateTime.Now.Ticks
        Dim pPolygon As IPolygon
        Dim pEnv As IEnvelope
        Dim pFea As IFeature
        Dim fid As Integer
        Dim pFSet As IFeatureSelection
        Dim pGPRestore As IGeoProcessor = Nothing
        Dim owr, adstm As Boolean
        Try
            ' Hexagonal packing of circles of radius dR. Neighbouring centers in a row are dx =
            ' 2·dR apart, and rows are dy = 2·dR·sin60 ≈ 1.732·dR apart. Alternate rows are offset
            ' by dxHalf = 2·dR·cos60 = dR. Example: dR = 10 gives dx = 20, dxHalf ≈ 10 and dy ≈
            ' 17.32, so diagonal neighbours are √(10² + 17.32²) ≈ 20 apart.
            dxHalf = 2 * dR * Math.Cos(Math.PI / 180.0 * 60)
            dx = 2.0 * dR
            dy = 2.0 * dR * Math.Sin(Math.PI / 180.0 * 60.0)

            Dim pGPUT As IGPUtilities2 = New GPUtilitiesClass
            Dim pGP As IGeoProcessor = New GeoProcessorClass

            pFC = pFLPolygon.FeatureClass

            ' FindField returns -1 when the polygons lack HYDROID, and the id then falls back to
            ' the object id further down.
            idxFeatureID = pFC.Fields.FindField("HYDROID")
            idxCircleOrder = pFCCenterPoint.Fields.FindField("FEATUREID")
            ' Adds a nullable LONG FEATUREID field through AddField_management, with empty strings
            ' holding the places of the unused optional parameters. The index is then looked up
            ' again so the stores below can write to it.
            If idxCircleOrder < 0 Then
                Dim vA As IVariantArray = New VarArrayClass
                vA.Add(pFCCenterPoint)
                vA.Add("FEATUREID")
                vA.Add("LONG")
                vA.Add("")
                vA.Add("")
                vA.Add("")
                vA.Add("")
                vA.Add("NULLABLE")
                vA.Add("")
                pGP.Execute("AddField_management", vA, Nothing)
                idxCircleOrder = pFCCenterPoint.Fields.FindField("FEATUREID")
            End If
            ' Opens an edit session on the center-point class before the CreateFeature and Store
            ' calls in the loop.
            pGPUT.SetupEditSession(pFCCenterPoint)

            Dim vArr As IVariantArray = New VarArrayClass
            ' The geoprocessor's overwrite and add-to-map settings are saved here and put back in
            ' the Finally block. Overwrite is forced on so an existing output at Path2Circles is
            ' replaced.
            owr = pGP.OverwriteOutput
            adstm = pGP.AddOutputsToMap
            pGPRestore = pGP
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            SetMsg("Boundary polygons created. dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
            start_time = System.DateTime.Now.Ticks

            'get catchment polygons

            pFSet = pFLPolygon
            ' A layer selection restricts the work to the selected polygons; otherwise every
            ' feature of the class is read.
            If pFSet.SelectionSet.Count > 0 Then
                pFSet.SelectionSet.Search(Nothing, False, pFCursor)
            Else
                pFCursor = pFC.Search(Nothing, False)
            End If

            pFea = pFCursor.NextFeature()
            nCircles = 0
            Do Until pFea Is Nothing
                If Not trackCancel Is Nothing Then
                    If Not trackCancel.Continue Then
                        Return Nothing
                    End If
                End If

                ' The polygon is buffered by dR so the lattice also covers circles that reach past
                ' the polygon edge, and the buffer's envelope bounds the grid.
                pPolygon = CType(CType(pFea.ShapeCopy, IPolygon), ITopologicalOperator).Buffer(dR)
                pEnv = pPolygon.Envelope
                ' Bit 4 of debugLevel turns on debug graphics; the default of 15 has that bit set.
                If (debugLevel And 4) = 4 Then
                    pApProgMgr.pUtils.DrawExtent(pEnv, pMap, False, "ExtentRect", False)
                End If

                Dim pPc As IPointCollection = ExtentToPolygon(pEnv)

                pBnds = New List(Of IPolyline)
                Dim pBndsIn As New List(Of IPolyline)
                pPtC = New List(Of IPoint)
                pPtR = New List(Of IPoint)
                pPtLL = New List(Of IPoint)
                pPtUL = New List(Of IPoint)
                pPtUR = New List(Of IPoint)

                pPoly = New PolylineClass
                pCtF = pPoly
                pCtF.AddPoint(pPc.Point(0))
                pCtF.AddPoint(pPc.Point(1))
                pBndsIn.Add(pPoly)
                pPoly = New PolylineClass
                pCtF = pPoly
                ' Of the ring returned by ExtentToPolygon, the segment from the last vertex to the
                ' one before it and the segment from vertex 1 to vertex 2 are kept in pBnds. They
                ' are used as two opposite edges of the extent whose matching points are joined
                ' further down.
                pCtF.AddPoint(pPc.Point(pPc.PointCount - 2))
                pCtF.AddPoint(pPc.Point(pPc.PointCount - 3))
                pBndsIn.Add(pPoly)

                pPoly = New PolylineClass
                pCtF = pPoly
                pCtF.AddPoint(pPc.Point(pPc.PointCount - 1))
                pCtF.AddPoint(pPc.Point(pPc.PointCount - 2))
                pBnds.Add(pPoly)
                pPoly = New PolylineClass
                pCtF = pPoly
                pCtF.AddPoint(pPc.Point(1))
                pCtF.AddPoint(pPc.Point(2))
                pBnds.Add(pPoly)
                'get hexagon
                'get center row  1 and 2 with double points
                For j = 0 To pBnds.Count - 1
                    If Not trackCancel Is Nothing Then
                        If Not trackCancel.Continue Then
                            Return Nothing
                        End If
                    End If
                    pPoly = pBnds(j)
                    If j = 0 Then
                        ' The point count is fixed from the first edge only, so both edges get the
                        ' same number of points. This keeps pPtC/pPtR and pPtLL/pPtUL aligned
                        ' index by index. Example: edge length 95 and dx = 20 give Int(4.75) + 1 =
                        ' 5, so six points (i = 0..5).
                        nRings = Int(pPoly.Length / (dx)) + 1
                    End If
                    For i = 0 To nRings
                        pPt = New PointClass
                        pPt2 = New PointClass
                        ' The esriExtend flags let distances beyond either end of the edge still
                        ' produce points on its extension. pPt falls at 0, dx, 2·dx, … while pPt2
                        ' falls at -dxHalf, dxHalf, dxHalf + dx, …, the half-step offset
                        ' positions. Example with dR = 10: pPt at 0, 20, 40…, pPt2 at -10, 10,
                        ' 30….
                        If i = 0 Then
                            pPoly.QueryFromPoint(pPt)
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendTangentAtFrom Or esriSegmentExtension.esriExtendEmbeddedAtFrom, -1 * dxHalf, False, pPt2)
                        Else
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo Or esriSegmentExtension.esriExtendEmbeddedAtTo, (i * dx), False, pPt)
                            pPoly.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo Or esriSegmentExtension.esriExtendEmbeddedAtTo, ((i - 1) * dx) + dxHalf, False, pPt2)
                        End If
                        ' Points from the first edge go to pPtC (aligned) and pPtLL (offset);
                        ' points from the second edge go to pPtR and pPtUL.
                        If j = 0 Then
                            pPtC.Add(pPt)
                            pPtLL.Add(pPt2)
                        Else
                            pPtR.Add(pPt)
                            pPtUL.Add(pPt2)
                        End If
                    Next
                    If (debugLevel And 4) = 4 Then
                        pApProgMgr.pUtils.AddGraphicLine(pPoly, pApProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)
                    End If
                Next
                pPoly = New PolylineClass
                pCtF = pPoly
                pCtF.AddPoint(pPtC.Item(0))
                pCtF.AddPoint(pPtR.Item(0))
                ' The number of rows comes from the distance between the first points of the two
                ' edges divided by dy, plus one.
                nRings = Int(pPoly.Length / (dy)) + 1
                nSegs = pPtC.Count - 1
                For j = 0 To nSegs
                    If Not trackCancel Is Nothing Then
                        If Not trackCancel.Continue Then
                            Return Nothing
                        End If
                    End If
                    ' For lattice column j, pPoly joins the aligned points of the two edges and
                    ' pPoly2 joins the offset points, giving two parallel lines dxHalf apart.
                    pPoly = New PolylineClass
                    pCtF = pPoly
                    pCtF.AddPoint(pPtC.Item(j))
                    pCtF.AddPoint(pPtR.Item(j))
                    pPoly2 = New PolylineClass
                    pEdt = pPoly2
                    pEdt.AddPoint(pPtLL.Item(j))
                    pEdt.AddPoint(pPtUL.Item(j))

                    ' Each pass adds two rows. The even row lies on the aligned line at i·dy, and
                    ' the odd row on the offset line at (i + 1)·dy. Example: dy ≈ 17.32 gives rows
                    ' at 0, 17.32, 34.64, 51.96… alternating between the two lines. pPtUR collects
                    ' every candidate center.
                    For i = 0 To (nRings) Step 2
                        If Not trackCancel Is Nothing Then
                            If Not trackCancel.Continue Then
                                Return Nothing
                            End If
                        End If
                        pPt = New PointClass
                        pPoly.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo Or esriSegmentExtension.esriExtendEmbeddedAtTo, i * dy, False, pPt)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Green = 127}, 0, "pnt", False, 0, False)
                        End If
                        pPtUR.Add(pPt)
                        pPt = New PointClass
                        pPoly2.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo Or esriSegmentExtension.esriExtendEmbeddedAtTo, (i + 1) * dy, False, pPt)
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt, pApProgMgr.pMap, 4, New RgbColor With {.Red = 127, .Blue = 120}, 0, "pnt", False, 0, False)
                        End If
                        pPtUR.Add(pPt)
                    Next
                Next

                SetMsg(pPtUR.Count & " centroid points. dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
                start_time = System.DateTime.Now.Ticks

                ' The shift is applied only when ddx or ddy is positive; a negative value is still
                ' added if the other one is positive. The shifted copies replace the candidate
                ' list.
                If ddx > 0 OrElse ddy > 0 Then
                    pPtNew = New List(Of IPoint)
                    For Each pPt In pPtUR
                        pPt2 = New PointClass
                        pPt2.X = pPt.X + ddx
                        pPt2.Y = pPt.Y + ddy
                        If (debugLevel And 4) = 4 Then
                            pApProgMgr.pUtils.AddGraphicPoint(pPt2, pApProgMgr.pMap, 3, New RgbColor With {.Red = 50, .Blue = 50, .Green = 50}, 0, "pnt", False, 0, False)
                        End If
                        pPtNew.Add(pPt2)
                    Next
                    pPtUR = pPtNew
                    SetMsg(pPtUR.Count & " center points shifted. dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
                    start_time = System.DateTime.Now.Ticks
                End If
                'Now add points to pFCCenterPoint
                If idxFeatureID > 0 Then
                    ' The polygon's HYDROID is read only when that field was found at an index
                    ' above 0. Its value is turned into text and parsed as an integer; a value
                    ' that does not parse falls back to the feature's OID.
                    s = "" & pFea.Value(idxFeatureID)
                    If Not Integer.TryParse(s, fid) Then
                        fid = pFea.OID
                    End If
                Else
                    fid = pFea.OID
                End If
                ' Only the candidates returned by GetPointsInPolygon for the buffered polygon are
                ' kept and counted into nCircles, which accumulates over all polygons.
                pPtNew = GetPointsInPolygon(pPtUR, pPolygon, 0)
                nCircles += pPtNew.Count
                SetMsg(pPtNew.Count & " centroid points selected. dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
                start_time = System.DateTime.Now.Ticks
                For Each pPt In pPtNew
                    Dim pFBuffer As IFeature
                    ' Each kept center becomes a new point feature carrying the polygon's id in
                    ' FEATUREID. That id lets circles be matched back to their source polygon.
                    pFBuffer = pFCCenterPoint.CreateFeature
                    If idxCircleOrder >= 0 Then
                        pFBuffer.Value(idxCircleOrder) = fid
                    End If
                    pFBuffer.Shape = pPt
                    pFBuffer.Store()

                Next
                SetMsg(pPtNew.Count & " centroid points saved. dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
                start_time = System.DateTime.Now.Ticks
                pFea = pFCursor.NextFeature
            Loop
            ' Without a path, the output is named EFMCircles inside the center-point class's
            ' workspace, with a backslash added when the path lacks one.
            If Path2Circles = "" Then
                Dim Path As String = CType(pFCCenterPoint, IDataset).Workspace.PathName
                Path = IIf(Path.EndsWith("\"), Path, Path & "\")
                Path2Circles = Path & "EFMCircles"
            End If
            pGP.AddOutputsToMap = False
            ' Create the parameter value array.
            vArr = New VarArrayClass
            vArr.Add(pFCCenterPoint)
            vArr.Add(Path2Circles)
            vArr.Add(dR)
            vArr.Add("FULL")
            vArr.Add("ROUND")
            ' Buffers every feature in the center-point class by dR, including points stored in it
            ' before this call. FULL and ROUND ask for full round buffers.
            pGP.Execute("Buffer_analysis", vArr, Nothing)
            pFCCircles = TryToOpenFeatureClassFromString(Path2Circles, Nothing)
            ' Adds ValueSum as a DOUBLE (precision 10, scale 6) and the FN_IsValid field as SHORT,
            ' each only when the output lacks it.
            If pFCCircles.Fields.FindField("ValueSum") < 0 Then

                vArr = New VarArrayClass
                vArr.Add(Path2Circles)
                vArr.Add("ValueSum")
                vArr.Add("DOUBLE")
                vArr.Add("10")
                vArr.Add("6")
                pGP.Execute("AddField_management", vArr, Nothing)
            End If
            If pFCCircles.Fields.FindField(FN_IsValid) < 0 Then
                vArr = New VarArrayClass
                vArr.Add(Path2Circles)
                vArr.Add(FN_IsValid)
                vArr.Add("SHORT")
                vArr.Add("6")
                pGP.Execute("AddField_management", vArr, Nothing)
            End If

            SetMsg("Circle polygons are created and saved to " & Path2Circles & ". Getting Zonal Values.... dt=" & GetDSMsg(start_time, -1, 10000000, "0.00", "s"))
            start_time = System.DateTime.Now.Ticks
            ' The class is opened again after the field additions, so the returned object reflects
            ' the updated schema.
            pFCCircles = TryToOpenFeatureClassFromString(Path2Circles, Nothing)

        Catch ex As Exception
            ' Exceptions are logged rather than rethrown, so callers must check for a Nothing
            ' result.
            Write2Log("ConstructCircles: " & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' Runs on every exit, including cancellation returns. It restores the geoprocessor
            ' settings captured earlier and releases the COM cursor.
            If Not pGPRestore Is Nothing Then
                pGPRestore.OverwriteOutput = owr
                pGPRestore.AddOutputsToMap = adstm
            End If
            If Not pFCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        ConstructCirclesDXDY = pFCCircles
    End Function

End Class
