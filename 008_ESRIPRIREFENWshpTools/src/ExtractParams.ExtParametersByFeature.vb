' Helpers for an extraction class that computes terrain parameters for polygon features and
' handles map display and unit conversion. ExtParametersByFeature passes a feature's polygon and a
' DEM to ExtParametersByPoly, then writes the filled ApField values back to the feature's
' attribute columns. CheckSpatialReference and GetLinearUnitConv turn coordinate systems into the
' zFactor and unit factors that the extraction takes as arguments. InitEvents must run before
' DrawPoly or the ContentsChanged handler can draw, because it sets the shared display and fill
' symbol. TerminateEvents clears that state and the polygon collection, so later redraws do
' nothing.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns False only when the feature has no shape or no DEM is given. Otherwise it returns
    ''' True, even when ExtParametersByPoly reports failure, and in that case the feature is left
    ''' unchanged. The slope, unit and message arguments are passed through unchanged to
    ''' ExtParametersByPoly.
    ''' </summary>
    Public Function ExtParametersByFeature(ByRef pProgmgr As ApProgworkMgr, ByRef pFeature As IFeature, _
            ByRef pDemRaster As IRaster, ByRef cApFields As ApFields, _
            Optional ByRef pSlpRaster As IRaster = Nothing, _
            Optional ByRef nSlpPercent As Short = 30, _
            Optional ByVal SlopeType As ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisSlopeEnum = esriGeoAnalysisSlopeEnum.esriGeoAnalysisSlopePercentrise, _
            Optional ByRef Unit2Miles As Double = 1, _
            Optional ByRef zFactor As Double = 1, _
            Optional ByRef pSlpGE30 As IRaster = Nothing, _
            Optional ByRef pSlopeGE30N As IRaster = Nothing, _
            Optional ByRef strMsg As String = "", _
            Optional ByRef iWholeLayerProcessing As Int16 = 0, _
            Optional ByRef dOtherRasters As dCollection = Nothing) As Boolean
        Dim i16Status As Int16 = 0
        Dim pPoly As IPolygon
        pPoly = pFeature.Shape

        If pPoly Is Nothing Then
            i16Status = 1
        ElseIf pDemRaster Is Nothing Then
            i16Status = 1
        Else
            ' ExtParametersByPoly fills each ApField.Value in cApFields. Only after it succeeds
            ' are values copied into the feature.
            If ExtParametersByPoly(pProgmgr, pPoly, pDemRaster, cApFields, pSlpRaster, _
                nSlpPercent, SlopeType, Unit2Miles, zFactor, pSlpGE30, pSlopeGE30N, strMsg, iWholeLayerProcessing, dOtherRasters) Then
                Dim pApField As ApField
                Dim bValueUpdated As Boolean
                bValueUpdated = False

                ' Bit 2 of the debug level shows a dump of the field collection before it is
                ' written.
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    pProgmgr.pUtils.ShowMsgBox(cApFields.ToString, CStr(cApFields.Count) & " in ExtParametersByFeature", Nothing, 1)
                End If
                ' Each required field's column index is looked up by name once and kept in
                ' ApField.index, so later features reuse it. Fields with no matching column keep
                ' FindField's negative result and are skipped. A blank or all-space value leaves
                ' the existing attribute untouched, but it still counts as an update, so Store
                ' runs.
                For Each pApField In cApFields.Values
                    If pApField.Required Then
                        If pApField.index < 0 Then
                            pApField.index = pFeature.Fields.FindField(pApField.Name)
                        End If
                        If pApField.index > 0 Then
                            bValueUpdated = True
                            If Not (Trim(pApField.Value) = "") Then
                                pFeature.Value(pApField.index) = pApField.Value
                            End If
                        End If
                    End If
                Next
                ' Store runs once per feature, after all values are set, instead of once per
                ' field.
                If bValueUpdated Then
                    pFeature.Store()
                End If
            End If
            ExtParametersByFeature = True
            Exit Function
        End If
        If i16Status = 0 Then
            If Err.Number = -2147467259 Then
                strMsg = strMsg + "|Err=Please make sure the elevation DEM is not read only."
            Else
                strMsg = strMsg + "|ExtParametersbyFeature=" & CStr(Err.Number) & "," & Err.Description
            End If
        End If
        ' Reached only when the shape or the DEM is missing.
        ExtParametersByFeature = False
    End Function
    ''' <summary>
    ''' Answers whether a tag needs computing. With no collection at all, every tag counts as
    ''' required. With a collection, a tag that is not in it counts as not required.
    ''' </summary>
    Public Function FieldRequired(ByRef cApFields As ApFields, ByRef sTagname As String) As Boolean
        Dim pApField As ApField
        If cApFields Is Nothing Then
            FieldRequired = True
        Else
            pApField = cApFields.GetApFieldByTagName(sTagname)
            If pApField Is Nothing Then
                FieldRequired = False
            Else
                FieldRequired = pApField.Required
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads cell size (X of the mean cell size), extent and statistics from the first band of the
    ''' dataset. Band statistics are computed on demand, so the first call on a large raster can be
    ''' slow. Returns True when a statistics object is in pRasterStats afterwards. Any exception is
    ''' logged and gives False.
    ''' </summary>
    Public Function GetGridProp(ByRef pGeoGrid As IGeoDataset, ByRef dCellSize As Double, _
                                ByRef pExt As IEnvelope, ByRef pRasterStats As IRasterStatistics) As Boolean
        Dim pRasterProps As IRasterProps
        Dim pRasterBand As IRasterBand
        Dim bStatExit As Boolean
        Try
            pRasterProps = pGeoGrid
            If Not pRasterProps Is Nothing Then
                dCellSize = pRasterProps.MeanCellSize.X
                pExt = pRasterProps.Extent
                pRasterBand = CType(pRasterProps, IRasterBandCollection).Item(0)
                pRasterBand.HasStatistics(bStatExit)
                If Not bStatExit Then
                    pRasterBand.ComputeStatsAndHist()
                End If
                pRasterStats = pRasterBand.Statistics
            End If
            GetGridProp = Not pRasterStats Is Nothing
        Catch ex As Exception
            Call ApConfigBasic.write2Log(",- " + ex.Message, False)
            GetGridProp = False
        End Try
    End Function

    ''' <summary>
    ''' Handler for the map's ContentsChanged event, which InitEvents connects. It redraws every
    ''' stored polygon on the screen display while bDrawPolys is on. After TerminateEvents, cPolys
    ''' is Nothing and nothing is drawn.
    ''' </summary>
    Private Sub ActiveViewEvents_ContentsChanged()
        Dim pPoly As IPolygon
        If Me.bDrawPolys Then
            If Not Me.cPolys Is Nothing Then
                If Me.cPolys.Count > 0 Then
                    For Each pPoly In Me.cPolys
                        Call Me.DrawPoly(pPoly)
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Defaults: polygon drawing is off, the collections are empty, and NoData cells are ignored.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Me.bDrawPolys = False
        cPolys = New dCollection
        cParamFields = New List(Of String)
        bIgnoreNoData = True
        sWshParamDelimiter = ""
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Unhooks the map events first, then drops the collections.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Me.TerminateEvents()

        cPolys = Nothing
        cParamFields = Nothing
    End Sub

    ''' <summary>
    ''' Needs a document whose focus map is also an IActiveView. VerboseEvents is switched on so the
    ''' view-manager events reach ActiveViewEvents. The display and symbols built here are the ones
    ''' DrawPoly uses: a solid red outline of width 2 with a cross-hatch fill.
    ''' </summary>
    Public Sub InitEvents(ByRef pDoc As IMxDocument)
        Dim pRgbColor As IRgbColor
        CType(pDoc.FocusMap, IViewManager).VerboseEvents = True
        Me.ActiveViewEvents = pDoc.FocusMap
        pActiveView = pDoc.FocusMap
        pDisplay = pActiveView.ScreenDisplay
        pRgbColor = New RgbColor
        pRgbColor.Red = 250
        pRgbColor.Green = 0
        pRgbColor.Blue = 0
        ' Create a line symbol that will be used to outline a polygon.
        pFillSymbol = New SimpleFillSymbol
        pLSymbol = New SimpleLineSymbol
        With pLSymbol
            .Color = pRgbColor
            .Width = 2
            .Style = esriSimpleLineStyle.esriSLSSolid
        End With

        ' Create a fill symbol that will be used to draw the polygon.
        With pFillSymbol
            .Style = ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSCross
            .Outline = pLSymbol
        End With
    End Sub
    ''' <summary>
    ''' Releases the display and event hook. DrawPoly's error trap then turns any later draw into a
    ''' no-op.
    ''' </summary>
    Public Sub TerminateEvents()
        pDisplay = Nothing
        Me.ActiveViewEvents = Nothing
        pActiveView = Nothing
        cPolys = Nothing
    End Sub
    ''' <summary>
    ''' Draw 1 polygon
    ''' </summary>
    Public Sub DrawPoly(ByRef pPoly As IPolygon)
        ' Any error, such as a missing display before InitEvents or a null polygon, is swallowed
        ' so a redraw never stops the caller.
        On Error GoTo L0
        With pDisplay
            .SetSymbol(pFillSymbol)
            .DrawPolygon(pPoly)
        End With
L0:
    End Sub
    ''' <summary>
    ''' Returns a fresh default raster built from the dataset of the layer's first band, rather than
    ''' the layer's own raster object.
    ''' </summary>
    Public Function GetRaster(ByRef pRasterLayer As IRasterLayer) As ESRI.ArcGIS.Geodatabase.IRaster
        GetRaster = CType(pRasterLayer.Raster, IRasterBandCollection).Item(0).RasterDataset.CreateDefaultRaster()
    End Function
    ''' <summary>
    ''' Sets zFactor from the DEM's spatial reference and dUnit2Miles from the zone dataset's, and
    ''' collects problems in StrErr. Returns False when the DEM has no spatial reference, or when
    ''' the zone's XY unit cannot be found. With On Error Resume Next, a failing call is skipped and
    ''' the values already set stay in place.
    ''' </summary>
    Public Overloads Function CheckSpatialReference(ByRef pDEMDataset As IGeoDataset, ByRef pZoneDataset As IGeoDataset, ByRef zFactor As Double, _
                                                    ByRef dUnit2Miles As Double, ByRef StrErr As String, Optional ByRef pProgmgr As ApProgworkMgr = Nothing) As Boolean
        On Error Resume Next
        Dim pSptRef As ISpatialReference
        Dim pDataSet As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pUnitConvertor As UnitConvertor
        Dim pDEMLinearUnit As ILinearUnit
        Dim pXYLinearUnit As ILinearUnit
        Dim pAngularUnit As IAngularUnit
        Dim pPProjspatialref As IPRJSpatialReference
        Dim sTmp As String
        Dim pProjCS As IProjectedCoordinateSystem
        Dim pGeoCS As IGeographicCoordinateSystem
        Dim xythetaPerUnit As Double
        pSptRef = pDEMDataset.SpatialReference
        ' zFactor starts at 1, so a DEM without a Z unit leaves elevations unscaled.
        zFactor = 1.0#
        CheckSpatialReference = True
        If pSptRef Is Nothing Then
            pDataSet = pDEMDataset
            StrErr = "Spatial Reference of the DEM: " & pDataSet.Name & " is not found."
            StrErr = StrErr & vbCrLf & "ZUnits of DEM: " & pDataSet.Name & " is not found."
            CheckSpatialReference = False
        Else
            ' -1 marks an XY unit that could not be read. In the zFactor division its absolute
            ' value, 1, leaves the Z factor unscaled.
            xythetaPerUnit = -1
            Select Case True
                Case TypeOf pSptRef Is IProjectedCoordinateSystem Or TypeOf pSptRef Is IProjectedCoordinateSystem2 Or _
                     TypeOf pSptRef Is IProjectedCoordinateSystem3
                    pProjCS = pSptRef
                    pXYLinearUnit = pProjCS.CoordinateUnit
                    If Not pXYLinearUnit Is Nothing Then
                        ' For a projected system the XY factor is meters per coordinate unit.
                        xythetaPerUnit = pXYLinearUnit.MetersPerUnit()
                    End If

                Case TypeOf pSptRef Is IGeographicCoordinateSystem Or TypeOf pSptRef Is IGeographicCoordinateSystem2
                    pGeoCS = pSptRef
                    pAngularUnit = pGeoCS.CoordinateUnit
                    If Not pAngularUnit Is Nothing Then
                        ' For a geographic system the XY factor is radians per angular unit.
                        xythetaPerUnit = pAngularUnit.ConversionFactor()
                    End If
                Case TypeOf pSptRef Is IUnknownCoordinateSystem
                    xythetaPerUnit = -1
            End Select
            pDEMLinearUnit = pSptRef.ZCoordinateUnit
            If pDEMLinearUnit Is Nothing Then
                zFactor = 1
            Else
                ' Z meters-per-unit divided by the XY factor. Example: XY in feet (0.3048) and Z
                ' in meters (1) gives 1/0.3048 ≈ 3.28. XY in degrees (≈0.017453) with Z in meters
                ' gives ≈57.3.
                zFactor = pDEMLinearUnit.ConversionFactor / Math.Abs(xythetaPerUnit)
            End If
            If Not pProgmgr Is Nothing Then
                ' Under debug bit 2, the PRJ text of the spatial reference is shown. Space()
                ' pre-sizes the buffer that ExportSpatialReferenceToPRJ fills.
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    If Not pSptRef Is Nothing Then
                        pPProjspatialref = pSptRef
                        sTmp = Space(pPProjspatialref.PRJSpatialReferenceSize)
                        pPProjspatialref.ExportSpatialReferenceToPRJ(sTmp, pPProjspatialref.PRJSpatialReferenceSize)
                        sTmp = "zConvertUnit=" & CStr(zFactor) + vbCrLf + "SpatialReference for DEM:" + vbCrLf + sTmp
                    Else
                        sTmp = "zConvertUnit=" & CStr(zFactor)
                    End If
                    pProgmgr.pUtils.ShowMsgBox(sTmp, "CheckSpatialReference", Nothing, 1)

                End If
            End If
        End If
        If Not pZoneDataset Is Nothing Then
            pSptRef = pZoneDataset.SpatialReference
            ' -1 is the sentinel for an unknown zone unit. It is checked after the Select.
            dUnit2Miles = -1
            If Not pSptRef Is Nothing Then
                pUnitConvertor = New UnitConvertor
                Select Case True
                    Case TypeOf pSptRef Is IProjectedCoordinateSystem Or TypeOf pSptRef Is IProjectedCoordinateSystem2 Or _
                         TypeOf pSptRef Is IProjectedCoordinateSystem3
                        pProjCS = pSptRef
                        pXYLinearUnit = pProjCS.CoordinateUnit
                        If Not pXYLinearUnit Is Nothing Then
                            ' Miles per projected unit: Meter2OtherUnit's mile factor times meters
                            ' per unit.
                            dUnit2Miles = pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile) _
                                 * pXYLinearUnit.MetersPerUnit()
                        End If
                    Case TypeOf pSptRef Is IGeographicCoordinateSystem Or TypeOf pSptRef Is IGeographicCoordinateSystem2
                        pGeoCS = pSptRef
                        pAngularUnit = pGeoCS.CoordinateUnit
                        If Not pAngularUnit Is Nothing Then
                            ' For degrees this treats one unit as an arc on the spheroid's
                            ' semi-major axis. Example: 6378137 m × 0.017453 ≈ 111319 m, which is
                            ' then converted to miles.
                            dUnit2Miles = pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile) _
                                  * pGeoCS.Datum.Spheroid.SemiMajorAxis * pAngularUnit.ConversionFactor()
                        End If
                    Case TypeOf pSptRef Is IUnknownCoordinateSystem
                        dUnit2Miles = -1
                End Select
                If Not pProgmgr Is Nothing Then
                    If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                        If Not pSptRef Is Nothing Then
                            pPProjspatialref = pSptRef
                            sTmp = Space(pPProjspatialref.PRJSpatialReferenceSize)
                            pPProjspatialref.ExportSpatialReferenceToPRJ(sTmp, pPProjspatialref.PRJSpatialReferenceSize)
                            sTmp = "dUnit2Miles=" & CStr(dUnit2Miles) + vbCrLf + "SpatialReference for Polygon:" + vbCrLf + sTmp
                        Else
                            sTmp = "dUnit2Miles=" & CStr(dUnit2Miles)
                        End If
                        pProgmgr.pUtils.ShowMsgBox(sTmp, "CheckSpatialReference", Nothing, 1)

                    End If
                End If

                pUnitConvertor = Nothing
            End If
            ' Keeps any DEM message already in StrErr and appends the zone message, so both
            ' problems are reported together.
            If dUnit2Miles = -1.0# Then
                pDataSet = pZoneDataset
                StrErr = StrErr & vbCrLf & "XY coordinate unit for " & pDataSet.Name & " is not set."
                CheckSpatialReference = False
            End If
        Else
            ' With no zone dataset, pSptRef still holds the DEM's reference, so the result only
            ' says whether the DEM had one.
            CheckSpatialReference = Not pSptRef Is Nothing
        End If
        ' The closing advice is added once, whichever checks failed.
        If StrErr <> "" Then
            StrErr = StrErr & vbCrLf & "Please set the spatial reference(s) before continuing."
        End If
    End Function


    ''' <summary>
    ''' Turns the envelope into a closed five-point ring, the first corner repeated, and adds it to
    ''' the map's graphics container as a polygon element. The outline is red with width 2 and the
    ''' fill is hollow, so the fill colour does not show. The element persists in the map until
    ''' removed. The view redraws only when bRefresh is set.
    ''' </summary>
    Private Sub DrawExtent(ByRef pEnv As IEnvelope2, ByRef pMap As IMap, Optional ByRef bRefresh As Boolean = False)
        Dim pPoly As IPolygon
        CType(pMap, IViewManager).VerboseEvents = True
        Dim pActiveView As IActiveView
        pActiveView = pMap
        Dim pDisplay As IDisplay

        pDisplay = pActiveView.ScreenDisplay
        If Not pEnv Is Nothing Then
            Dim pColor As IColor
            Dim pElement As IElement
            pPoly = New Polygon
            With CType(pPoly, IPointCollection)
                .AddPoint(pEnv.LowerLeft)
                .AddPoint(pEnv.LowerRight)
                .AddPoint(pEnv.UpperRight)
                .AddPoint(pEnv.UpperLeft)
                .AddPoint(pEnv.LowerLeft)
                pColor = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.pUtils.GetRGBColor(250, 30, 30)
                pElement = CreatePolygonElement(pPoly, esriSimpleLineStyle.esriSLSSolid, 2.0#, ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0), esriSimpleFillStyle.esriSFSHollow, pColor)

            End With
            With pActiveView
                .GraphicsContainer.AddElement(pElement, 0)
                If bRefresh Then
                    pActiveView.Refresh()
                End If
            End With
        End If

    End Sub
    ''' <summary>
    ''' Builds a polygon graphic element whose fill symbol carries the given outline. On any error
    ''' it shows a message box and returns Nothing, and callers get no exception.
    ''' </summary>
    Private Function CreatePolygonElement(ByRef pPolygon As IGeometry, ByRef lOutLineStyle As esriSimpleLineStyle, ByRef lOutLineWidth As Double, ByRef pColorOutLine As IRgbColor, ByRef lFillStyle As esriSimpleFillStyle, ByRef pColorFill As IRgbColor) As IPolygonElement
        Dim pFillShapeElem As IFillShapeElement
        Dim pLineSymbol As ISimpleLineSymbol
        Dim pFillSymbol As ISimpleFillSymbol
        Dim pElem As IElement

        On Error GoTo L0
        ' Create the LineSymbol, set its properties, and set the symbols outline property to the LineSymbol
        pLineSymbol = New SimpleLineSymbol
        pLineSymbol.Width = lOutLineWidth
        pLineSymbol.Style = lOutLineStyle
        pLineSymbol.Color = pColorOutLine
        ' Create the FillSymbol, set its properties and set its outline
        pFillSymbol = New SimpleFillSymbol
        pFillSymbol.Style = lFillStyle
        pFillSymbol.Color = pColorFill
        pFillSymbol.Outline = pLineSymbol
        ' Create the FillShapeElement and set its fill symbol.
        pFillShapeElem = New PolygonElement
        pFillShapeElem.Symbol = pFillSymbol
        pElem = pFillShapeElem
        pElem.Geometry = pPolygon
        CreatePolygonElement = pElem
        ' Release variables
        pLineSymbol = Nothing
        pFillSymbol = Nothing
        Exit Function
L0:
        MsgBox("Failed in calling CreatePolygonElement:" & Err.Description)
    End Function
    ''' <summary>
    ''' Case-insensitive only on the input side: sName is upper-cased, and the list entries are
    ''' compared as stored, so they must already be upper case to match. When no list is passed, the
    ''' class's cParamFields is used and is also assigned back to the caller's ByRef argument.
    ''' </summary>
    Public Function bIsDefaultField(ByVal sName As String, Optional ByRef cFields As List(Of String) = Nothing) As Boolean
        Dim sCurName As String
        On Error Resume Next
        If cFields Is Nothing Then
            cFields = Me.cParamFields
        End If
        sName = UCase(sName)
        bIsDefaultField = False
        For Each sCurName In cFields
            If sName = sCurName Then
                bIsDefaultField = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Produces a linear factor, meters per coordinate unit scaled to the target unit, from the
    ''' polygon's spatial reference. Returns False and leaves dUnitConv as it was when sOutUnit is
    ''' empty. Exceptions are logged and give False.
    ''' </summary>
    Public Function GetLinearUnitConv(ByRef pPolygon As IPolygon, ByRef sOutUnit As String, _
                                            ByRef dUnitConv As Double) As Boolean
        Dim pSubSptRef As ISpatialReference
        Dim pLinearUnit As ILinearUnit
        Dim pAngularUnit As IAngularUnit
        Dim pUnitConvertor As UnitConvertor
        Dim s As String
        s = ""
        Try

            '"M2", "KM2", "Hectare", "MI2", "FT2", "Acre"
            If sOutUnit <> "" Then
                pSubSptRef = pPolygon.SpatialReference
                ' -1 marks a unit that could not be determined. The check below then falls back to
                ' 1, so the caller gets an unscaled factor instead of the sentinel.
                dUnitConv = -1
                If Not pPolygon Is Nothing Then
                    pSubSptRef = pPolygon.SpatialReference
                    dUnitConv = -1
                    If Not pSubSptRef Is Nothing Then
                        pUnitConvertor = New UnitConvertor
                        Select Case True
                            Case TypeOf pSubSptRef Is IProjectedCoordinateSystem Or TypeOf pSubSptRef Is IProjectedCoordinateSystem2 Or _
                                TypeOf pSubSptRef Is IProjectedCoordinateSystem3


                                pLinearUnit = CType(pSubSptRef, IProjectedCoordinateSystem).CoordinateUnit
                                If Not pLinearUnit Is Nothing Then
                                    dUnitConv = pLinearUnit.MetersPerUnit()

                                End If

                            Case TypeOf pSubSptRef Is IGeographicCoordinateSystem Or TypeOf pSubSptRef Is IGeographicCoordinateSystem2
                                pAngularUnit = CType(pSubSptRef, IGeographicCoordinateSystem).CoordinateUnit
                                If Not pAngularUnit Is Nothing Then
                                    ' Geographic units become meters along an arc of the
                                    ' semi-major axis. For degrees that is about 111319 m per
                                    ' unit.
                                    dUnitConv = CType(pSubSptRef, IGeographicCoordinateSystem).Datum.Spheroid.SemiMajorAxis * pAngularUnit.ConversionFactor
                                End If
                            Case TypeOf pSubSptRef Is IUnknownCoordinateSystem
                                dUnitConv = -1
                        End Select
                    End If
                    If dUnitConv = -1 Then
                        If s = "" Then
                            s = "XY coordinate unit is not set "
                        Else
                            s = s & vbCrLf & "XY coordinate unit is not set "
                        End If

                        dUnitConv = 1.0#
                    End If
                End If

                ' A convertor is created here when the spatial reference branch never made one,
                ' for example when the polygon has no spatial reference.
                If pUnitConvertor Is Nothing Then
                    pUnitConvertor = New UnitConvertor
                End If
                ' Selected after upper-casing and trimming, so "km2 " matches "KM2". The factors
                ' are linear, not squared. HECTARE uses 0.01 per meter and ACRE uses a fixed
                ' multiplier. An unrecognised unit resets the factor to 1 and drops the coordinate
                ' conversion.
                Select Case Trim(UCase(sOutUnit))
                    Case "KM2"
                        dUnitConv = dUnitConv * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                    Case "M2"
                        dUnitConv = dUnitConv
                    Case "HECTARE"
                        dUnitConv = dUnitConv * 0.01
                    Case "MI2"
                        dUnitConv = dUnitConv * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                    Case "FT2"
                        dUnitConv = dUnitConv * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                    Case "ACRE"
                        dUnitConv = dUnitConv * 0.015719414747375298
                    Case Else
                        dUnitConv = 1.0#
                End Select
                GetLinearUnitConv = True
            End If
            GoTo MacroExit
        Catch ex As Exception
            Call ApConfig.Write2Log("GetLinearunitConv: -2080" & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' The convertor is released on both the success and the exception path.
            If Not pUnitConvertor Is Nothing Then
                pUnitConvertor = Nothing
            End If
        End Try
MacroExit:
    End Function

End Class
