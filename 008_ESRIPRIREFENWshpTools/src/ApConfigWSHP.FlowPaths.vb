' Turns a longest flow path into a 3D curve, derives its elevations and slopes, and writes the
' results to a flow path feature class and a slope point feature class. Create3DCurve samples
' elevations from a DEM raster layer along a 2D curve, with CheckSameCell used to avoid sampling
' the same cell twice. ComputeFlowPathParameters then reads end, 10% and 85% elevations and slopes
' from the resulting Z curve. StoreLongestFlowPath replaces the flow path feature keyed by the
' watershed's HYDROID and hands that ID back through vDrainID. Store1085Point uses that ID as the
' key for its two point features. All members are shared and keep no state between calls, so
' values pass only through their ByRef parameters.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ApConfigWSHP
    Inherits ApConfig

#Region "LFP moved from Toolboxes"
    ''' <summary>
    ''' Fills the ByRef outputs from an already Z-aware curve and returns True only when the curve
    ''' length is positive. Elevations and points are assigned before the length test, so callers
    ''' get them even when the result is False. Any exception is reported as a warning when messages
    ''' is given, and the function returns False.
    ''' </summary>
    Public Shared Function ComputeFlowPathParameters(ByRef pLFPZCurve As ICurve, _
                                                      ByRef dZ10 As Double, _
                                                      ByRef dZ85 As Double, ByRef dZTo As Double, _
                                                      ByRef dZFrom As Double, ByRef dSlp As Double, _
                                                      ByRef dSlp1085 As Double, ByRef pPoint10 As IPoint, _
                                                      ByRef pPoint85 As IPoint, Optional ByRef messages As IGPMessages = Nothing) As Boolean
        Try
            Dim pSlpPoint1 As IPoint
            Dim pSlpPoint2 As IPoint

            ' Length is taken in the curve's own units, so both slopes are elevation units per
            ' those length units.
            Dim dLen As Double = pLFPZCurve.Length

            ' Fresh point objects are created for QueryPoint to fill, so the points the caller
            ' passed in are replaced rather than changed.
            pPoint10 = New PointClass()
            pPoint85 = New PointClass()

            ' compute point location at 10% and 85% of longest flow path

            pLFPZCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.9, True, pPoint10)
            ' With asRatio True, the distances are fractions measured from the FromPoint. The
            ' "10%" point sits at 0.9 of the length and the "85%" point at 0.15, so both are
            ' counted from the ToPoint end. For a 1000 long curve they lie 900 and 150 from the
            ' FromPoint.
            pLFPZCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.15, True, pPoint85)

            '  compute ZFrom and ZTo
            '  compute elev 10 and elev85
            pSlpPoint1 = pLFPZCurve.FromPoint
            ' FromPoint Z is later written as ELEVUP and ToPoint Z as ELEVDS by
            ' StoreLongestFlowPath.
            pSlpPoint2 = pLFPZCurve.ToPoint

            dZ10 = pPoint10.Z
            dZ85 = pPoint85.Z
            dZFrom = pSlpPoint1.Z
            dZTo = pSlpPoint2.Z

            '  compute slp1085 and slp
            If dLen > 0 Then
                ' The rise over the full length is then rescaled to the 75% stretch between the
                ' two points. For example, a length of 1000 with Z85 = 150 and Z10 = 120 gives 30
                ' / 1000 = 0.03, and 0.03 / 0.75 = 0.04.
                dSlp1085 = (dZ85 - dZ10) / dLen 'rise/run
                dSlp1085 = dSlp1085 / (1 - 0.25)
                ' This is positive when the FromPoint is higher than the ToPoint. For example,
                ' ZFrom 200, ZTo 100 and length 1000 give 0.1.
                dSlp = (dZFrom - dZTo) / dLen
            Else
                ' A zero length would divide by zero, so the slopes are left unset and False is
                ' returned.
                Return False
            End If
            Return True

        Catch ex As Exception
            If Not messages Is Nothing Then messages.AddWarning("Error in ComputeFlowPathParameters " & ex.ToString)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Replaces any flow path features carrying this watershed's drain ID with one new feature.
    ''' Geometry and slope/elevation attributes are written only when pLongestFpCurve is given, so a
    ''' Nothing curve stores a bare record holding only the IDs. It returns False with sMsg set if
    ''' the shape cannot be assigned, and False with a warning on any other exception.
    ''' </summary>
    Public Shared Function StoreLongestFlowPath(ByRef pLongestFpCurve As ICurve, _
                       ByRef pFlowPathApLayer As ApLayer, ByRef pWshFeature As IFeature,
                       ByRef dZ10 As Double, ByRef dZ85 As Double,
                       ByRef dZTo As Double, ByRef dZFrom As Double,
                       ByRef dSlp As Double, ByRef dSlp1085 As Double,
                       ByRef vDrainID As Object, _
                       Optional ByRef sMsg As String = "",
                       Optional ByRef sGeoTransformArea As String = "",
                       Optional ByRef messages As IGPMessages = Nothing) As Boolean
        Dim pSqlFilter As IQueryFilter, pFPFeatureCursor As IFeatureCursor
        Try
            Dim pFlowPathFtrClass As IFeatureClass
            Dim pFPFeature As IFeature, iIndex As Integer
            Dim pFpDrainIDField As ApField, pSlpField As ApField, pSlp1085Field As ApField
            Dim pElevUpField As ApField, pElevDSField As ApField
            Dim pElev10Field As ApField, pElev85Field As ApField

            ' Field indexes are refreshed against the actual feature class so that the .index
            ' values used below match its current schema.
            pFlowPathFtrClass = CType(pFlowPathApLayer.pLayer, IFeatureLayer).FeatureClass
            pFlowPathApLayer.Fields.UpdateFieldsIndex(pFlowPathFtrClass)

            pFpDrainIDField = pFlowPathApLayer.Fields.GetApFieldByTagName("DRAINID")
            pSlp1085Field = pFlowPathApLayer.Fields.GetApFieldByTagName(FN_SLP1085)
            pSlpField = pFlowPathApLayer.Fields.GetApFieldByTagName("SLP")
            pElevUpField = pFlowPathApLayer.Fields.GetApFieldByTagName("ELEVUP")
            pElevDSField = pFlowPathApLayer.Fields.GetApFieldByTagName("ELEVDS")
            pElev10Field = pFlowPathApLayer.Fields.GetApFieldByTagName(FN_ELEV10)
            pElev85Field = pFlowPathApLayer.Fields.GetApFieldByTagName(FN_ELEV85)

            ' The watershed's HYDROID becomes the drain ID and goes back to the caller through the
            ' ByRef vDrainID, ready to pass to Store1085Point.
            iIndex = pWshFeature.Class.FindField("HYDROID")
            vDrainID = pWshFeature.Value(iIndex)

            'search for and delete existing fp feature with the same drainid
            pSqlFilter = New QueryFilter
            ' The value is concatenated without quotes, so the query assumes a numeric drain ID
            ' field.
            pSqlFilter.WhereClause = pFpDrainIDField.Name & " = " & vDrainID & ""

            ' A non-recycling cursor is used, so each returned feature is its own object and can
            ' be deleted while the cursor moves on.
            pFPFeatureCursor = pFlowPathFtrClass.Search(pSqlFilter, False)
            pFPFeature = pFPFeatureCursor.NextFeature
            If Not pFPFeature Is Nothing Then
                While Not pFPFeature Is Nothing
                    pFPFeature.Delete()
                    pFPFeature = pFPFeatureCursor.NextFeature
                End While
            End If

            ' Filter and cursor are released before the new feature is created. Setting them to
            ' Nothing keeps the Finally block from releasing them a second time.
            If Not pSqlFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSqlFilter)
                pSqlFilter = Nothing
            End If
            If Not pFPFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFPFeatureCursor)
                pFPFeatureCursor = Nothing
            End If

            'save results in flowpath

            pFPFeature = pFlowPathFtrClass.CreateFeature
            If Not pLongestFpCurve Is Nothing Then
                Dim pFlowPathGeoDS As IGeoDataset
                Dim pFpCurve As ICurve = pLongestFpCurve
                pFlowPathGeoDS = CType(pFlowPathFtrClass, IGeoDataset)
                ' Reprojection is decided by comparing spatial reference names only, and happens
                ' only when both sides have a spatial reference.
                If Not pLongestFpCurve.SpatialReference Is Nothing AndAlso Not pFlowPathGeoDS.SpatialReference Is Nothing _
                    AndAlso pLongestFpCurve.SpatialReference.Name <> pFlowPathGeoDS.SpatialReference.Name Then
                    pFpCurve = GeometryHelper.projectGeo(CType(pLongestFpCurve, IGeometry2),
                                                         pFlowPathGeoDS.SpatialReference, sGeoTransformArea, "")
                End If

                ' SetShape turns a geometry mismatch into False plus a message in sMsg instead of
                ' an exception.
                If SetShape(pFPFeature, pFpCurve, sMsg) = False Then Return False
            End If

            pFPFeature.Value(pFpDrainIDField.index) = vDrainID
            ' A failure to assign a HydroID is ignored, so the feature is still stored without
            ' one.
            Try
                SetHydroID(pFPFeature, pFlowPathFtrClass, Nothing, "HYDROID", True)
            Catch ex2 As Exception

            End Try

            ' Slope and elevation fields are filled only when a curve was given, matching the
            ' shape logic above.
            If Not pLongestFpCurve Is Nothing Then
                pFPFeature.Value(pSlpField.index) = dSlp
                pFPFeature.Value(pSlp1085Field.index) = dSlp1085

                pFPFeature.Value(pElevDSField.index) = dZTo
                pFPFeature.Value(pElevUpField.index) = dZFrom

                pFPFeature.Value(pElev10Field.index) = dZ10
                pFPFeature.Value(pElev85Field.index) = dZ85
            End If

            ' Nothing reaches the table until Store, so an early return above leaves no new record
            ' written.
            pFPFeature.Store()

            Return True

        Catch ex As Exception
            If Not messages Is Nothing Then messages.AddWarning("Error in StoreLongestFlowPath " & ex.ToString)
            Return False
        Finally
            ' This releases the COM filter and cursor only if an exception came before their early
            ' release.
            If Not pFPFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFPFeatureCursor)
                pFPFeatureCursor = Nothing
            End If
            If Not pSqlFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSqlFilter)
                pSqlFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes two point features for one drain ID: the 10% point named "10PNT" and the 85% point
    ''' named "85PNT". Each point carries its elevation both as its Z value and in the elevation
    ''' field. Old points with the same drain ID are deleted first, but only when vDrainID is not
    ''' DBNull. Errors go to messages as plain messages, not warnings, and the function returns
    ''' False.
    ''' </summary>
    Public Shared Function Store1085Point(ByRef pSlp1085PntLayer As ApLayer,
                       ByRef vDrainID As Object,
                       ByRef dZ10 As Double, ByRef dZ85 As Double,
                       ByRef pPoint10 As IPoint,
                       ByRef pPoint85 As IPoint,
                       ByRef sMsg As String, _
                       Optional ByRef sGeoTransformArea As String = "",
                       Optional ByRef messages As IGPMessages = Nothing) As Boolean
        Dim pSqlFilter As IQueryFilter, pSlp1085FtrCursor As IFeatureCursor
        Try
            Dim pSlp1085FtrClass As IFeatureClass
            Dim pSlp1085Feature As IFeature
            Dim pSlp1085NameField As ApField, pSlp1085DrainIDField As ApField, pSlp1085ElevField As ApField

            pSlp1085FtrClass = CType(pSlp1085PntLayer.pLayer, IFeatureLayer).FeatureClass
            pSlp1085PntLayer.Fields.UpdateFieldsIndex(pSlp1085FtrClass)

            ' 20160218 3D Hydro rewrite
            Dim pDemGCS As IGeoDataset = CType(pSlp1085FtrClass, IGeoDataset)

            pSlp1085NameField = CType(pSlp1085PntLayer.Fields.GetApFieldByTagName(FN_NAME), ApField)
            pSlp1085DrainIDField = CType(pSlp1085PntLayer.Fields.GetApFieldByTagName("DRAINID"), ApField)
            pSlp1085ElevField = CType(pSlp1085PntLayer.Fields.GetApFieldByTagName(FN_ELEV), ApField)

            ' With a null drain ID no delete query is built, so existing points are kept and the
            ' new ones are added alongside them.
            If IsDBNull(vDrainID) = False Then
                'search for and delete existing pnt feature with the same drainid
                pSqlFilter = New QueryFilter
                pSqlFilter.WhereClause = pSlp1085DrainIDField.Name & " = " & vDrainID & ""
                pSlp1085FtrCursor = pSlp1085FtrClass.Search(pSqlFilter, False)
                pSlp1085Feature = pSlp1085FtrCursor.NextFeature()
                If Not pSlp1085Feature Is Nothing Then
                    While Not pSlp1085Feature Is Nothing
                        pSlp1085Feature.Delete()
                        pSlp1085Feature = pSlp1085FtrCursor.NextFeature
                    End While
                End If
            End If
            ' Released early for the same reason as in StoreLongestFlowPath, and set to Nothing so
            ' Finally skips them.
            If Not pSqlFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSqlFilter)
                pSqlFilter = Nothing
            End If
            If Not pSlp1085FtrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSlp1085FtrCursor)
                pSlp1085FtrCursor = Nothing
            End If

            ' 20160220 Project
            Dim pPnt10 As IPoint = pPoint10
            ' pDemGCS holds the point feature class's own spatial reference, and the point is
            ' projected into it only when the names differ.
            If Not pPoint10.SpatialReference Is Nothing AndAlso Not pDemGCS.SpatialReference Is Nothing Then
                If pPoint10.SpatialReference.Name <> pDemGCS.SpatialReference.Name Then
                    pPnt10 = GeometryHelper.projectGeo(CType(pPoint10, IGeometry2),
                                                       pDemGCS.SpatialReference, sGeoTransformArea, "")
                End If
            End If
            ' When no projection happened, pPnt10 is the caller's pPoint10 object itself, so the
            ' ZAware flag and Z set here also change the caller's point.
            DirectCast(pPnt10, IZAware).ZAware = True
            pPnt10.Z = dZ10
            ' end 3Dfix

            pSlp1085Feature = pSlp1085FtrClass.CreateFeature
            ' The shape is assigned directly, so a geometry the class rejects raises an exception
            ' and goes to the outer Catch.
            pSlp1085Feature.Shape = pPnt10
            pSlp1085Feature.Value(pSlp1085DrainIDField.index) = vDrainID
            ' This fixed label is what tells the two points apart within one drain ID.
            pSlp1085Feature.Value(pSlp1085NameField.index) = "10PNT"
            pSlp1085Feature.Value(pSlp1085ElevField.index) = dZ10
            Try
                SetHydroID(pSlp1085Feature, pSlp1085FtrClass, Nothing, "HYDROID", True)
            Catch

            End Try
            ' The 10% point is stored before the 85% point is built, so a failure on the second
            ' point leaves the first one saved.
            pSlp1085Feature.Store()

            ' 20160220 Project
            Dim pPnt85 = pPoint85
            ' The 85% point goes through the same steps as the 10% point, including changing the
            ' caller's object when no projection happens.
            If Not pPoint85.SpatialReference Is Nothing AndAlso Not pDemGCS.SpatialReference Is Nothing Then
                If pPoint85.SpatialReference.Name <> pDemGCS.SpatialReference.Name Then
                    pPnt85 = GeometryHelper.projectGeo(CType(pPoint85, IGeometry2),
                                                       pDemGCS.SpatialReference, sGeoTransformArea, "")
                End If
            End If
            DirectCast(pPnt85, IZAware).ZAware = True
            pPnt85.Z = dZ85
            ' end 3Dfix

            pSlp1085Feature = pSlp1085FtrClass.CreateFeature
            pSlp1085Feature.Shape = pPnt85
            pSlp1085Feature.Value(pSlp1085DrainIDField.index) = vDrainID
            pSlp1085Feature.Value(pSlp1085NameField.index) = "85PNT"
            pSlp1085Feature.Value(pSlp1085ElevField.index) = dZ85
            Try
                SetHydroID(pSlp1085Feature, pSlp1085FtrClass, Nothing, "HYDROID", True)
            Catch

            End Try
            ' Each CreateFeature call yields a separate row, so one drain ID ends up with exactly
            ' two points after a successful call.
            pSlp1085Feature.Store()

            Return True
        Catch ex As Exception
            ' The full exception text goes out through AddMessage rather than AddWarning.
            If Not messages Is Nothing Then messages.AddMessage("Error in Store1085Point: " & ex.ToString)
            Return False
        Finally
            If Not pSlp1085FtrCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSlp1085FtrCursor)
                pSlp1085FtrCursor = Nothing
            End If
            If Not pSqlFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSqlFilter)
                pSqlFilter = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Wraps the shape assignment so that a failure gives False and a message in strMsg instead of
    ''' an exception.
    ''' </summary>
    Public Shared Function SetShape(ByRef pFeature As IFeature, ByRef pGeom As IGeometry, ByRef strMsg As String) As Boolean
        SetShape = True
        Try
            pFeature.Shape = pGeom

        Catch ex As Exception
            strMsg = "SetShape: " & ex.Message
            SetShape = False
        End Try
    End Function

    ''' <summary>
    ''' Builds pZCurve as a Z-aware polyline by reading DEM values at points along pCurve, segment
    ''' by segment. Raster values are scaled by the dataset Z factor. Fallback and null elevations
    ''' leave an explanatory strMsg, and a later message overwrites an earlier one. pZCurve is
    ''' assigned only on success; on any exception the function returns False and pZCurve is left as
    ''' it was.
    ''' </summary>
    Public Shared Function Create3DCurve(ByRef pCurve As ICurve,
                                         ByRef pDEMRasterLayer As IRasterLayer,
                                         ByRef pZCurve As ICurve, Optional ByRef strMsg As String = "",
                                         Optional ByRef messages As IGPMessages = Nothing) As Boolean

        Dim i As Double
        Dim pCCurve As ICurve
        Dim pPtFrom As IPoint
        Dim pPtTo As IPoint
        Dim pPt As IPoint
        Dim pPtsColl As IPointCollection
        Dim pGeoDS As IGeoDataset

        Dim dXmin As Double, dYmax As Double, dXmax As Double, dYmin As Double
        Dim vLocationArray As IArray
        Dim pIdentify As IIdentify
        Dim strZ As String

        Dim pExtract As New ExtractParams
        Dim iCount As Short

        Try
            Dim d3DFactor As Double = 1
            strMsg = ""
            Create3DCurve = True

            ' The raster's extent corners define the cell grid origin used by CheckSameCell: Xmin
            ' for columns and Ymax for rows.
            pGeoDS = pDEMRasterLayer.Raster

            pGeoDS.Extent.QueryCoords(dXmin, dYmin, dXmax, dYmax)

            pPtsColl = New PolylineClass
            DirectCast(pPtsColl, IZAware).ZAware = True ' 20160218 3D Hydro rewrite

            ' Only the mean X cell size is used, so square cells are assumed for both the grid
            ' test and the sampling step.
            Dim dCellX As Double = DirectCast(pGeoDS, IRasterProps).MeanCellSize.X
            Dim dCellY As Double = dCellX

            ' get z factor

            pExtract.GetDatasetZFactor(pGeoDS, d3DFactor, strMsg)

            pPtFrom = New PointClass
            pPtTo = New PointClass
            pPt = New PointClass

            ' Elevations come from identify on the layer, reading the MapTip text of the first
            ' result. Text that is not numeric is treated as a null elevation.
            pIdentify = pDEMRasterLayer

            ' iterate through line segments to avoid getting pts in the same cells 

            pPtFrom = pCurve.FromPoint
            pPtTo = pCurve.ToPoint

            Dim iLineSegCount As Double
            Dim pSegColl As ISegmentCollection = DirectCast(pCurve, ISegmentCollection)

            Dim pLineSeg As ICurve
            Dim pNewPoint As IPoint
            Dim pCellPoint As IPoint

            Dim pBreakClr As IColor
            pBreakClr = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            Dim pDrainClr As IColor
            pDrainClr = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 0, 255)

            Dim dAccLength As Double, dCCurveLength As Double
            Dim bSameCell As Boolean

            ' The loop bound is the last segment index. The index i is also compared with it later
            ' to detect the final segment.
            iLineSegCount = pSegColl.SegmentCount - 1
            iCount = 0

            For i = 0 To iLineSegCount

                pLineSeg = pSegColl.Segment(CInt(i))

                dAccLength = 0.0#

                dCCurveLength = pLineSeg.Length
                pPtFrom = pLineSeg.FromPoint
                pPtTo = pLineSeg.ToPoint

                ' Only the first segment adds its FromPoint. Every segment adds its ToPoint, so
                ' shared vertices between segments are not added twice.
                If i = 0 Then
                    vLocationArray = pIdentify.Identify(pPtFrom)

                    If Not vLocationArray Is Nothing Then
                        strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip
                        If IsNumeric(strZ) Then
                            pPtFrom.Z = CDbl(strZ) * d3DFactor
                            pPtsColl.AddPoint(pPtFrom) ' changed this line so that elevation at the 
                            ' first vertext is always obtained. The old code checked for the UseMouthPt
                        Else
                            ' If the FromPoint has no numeric value, the value half a cell along
                            ' the curve is used instead, and failing that Z is set to 0.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dCellY / 2, False, pPt)
                            vLocationArray = pIdentify.Identify(pPt)
                            If Not vLocationArray Is Nothing Then
                                strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(strZ) Then
                                    pPtFrom.Z = CDbl(strZ) * d3DFactor
                                    pPtsColl.AddPoint(pPtFrom) ' changed this line so that elevation at the 
                                    strMsg = "Null elevation value found for the FromPoint. Elevation from the next downstream point was used."
                                Else
                                    strMsg = "Null elevation value found for FromPoint. Elevation was set to 0."
                                    pPtFrom.Z = 0
                                    pPtsColl.AddPoint(pPtFrom)
                                End If
                            End If
                        End If
                    End If
                End If

                ' Sampling starts half a cell into the segment and advances one cell at a time.
                ' For cell size 10 and segment length 35, samples fall at 5, 15 and 25; 35 is not
                ' less than 35, so the loop stops there.
                dAccLength = dCellY / 2

                pLineSeg.GetSubcurve(0, dAccLength, False, pCCurve)

                ' step along the line at "cell size" intervals -- using the sink method of using the full cell size yields fewer points than 
                'big sheds (where sampling rates will be lower in sheds where they could be higher)

                Do While dAccLength < dCCurveLength

                    ' The ToPoint of the subcurve from 0 to dAccLength is the sample location on
                    ' the segment.
                    pCellPoint = pCCurve.ToPoint
                    ' A sample in the same cell as the segment's FromPoint is skipped, since that
                    ' cell's value is already represented.
                    bSameCell = CheckSameCell(dXmin, dYmax, pPtFrom, pCellPoint, dCellX)

                    ' if last point is not in the same cell as last point on this line segment
                    If bSameCell = False Then
                        ' The sample is also skipped when it shares a cell with the segment's
                        ' ToPoint, which is added after the loop.
                        pCellPoint = pCCurve.ToPoint
                        ' if this new virtual point is not on the From or To endpoint 
                        bSameCell = CheckSameCell(dXmin, dYmax, pPtTo, pCellPoint, dCellX)
                        ' save it in the point collection

                        If bSameCell = False Then
                            pNewPoint = New PointClass

                            pNewPoint = pCCurve.ToPoint

                            ' When identify returns Nothing, the sample is dropped entirely
                            ' instead of being given a Z.
                            vLocationArray = pIdentify.Identify(pNewPoint)


                            If Not vLocationArray Is Nothing Then
                                strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(strZ) Then
                                    pNewPoint.Z = CDbl(strZ) * d3DFactor
                                    pPtsColl.AddPoint(pNewPoint)
                                Else
                                    ' A null sample is kept at Z 0, so the vertex count still
                                    ' follows the cell steps.
                                    strMsg = "Null elevation value found along the line. Elevation was set to 0."
                                    pNewPoint.Z = 0
                                    pPtsColl.AddPoint(pNewPoint)

                                End If
                            End If
                        End If
                    End If

                    ' increment i by cell size
                    dAccLength = dAccLength + dCellY
                    ' The subcurve is rebuilt from the segment start each time, so its ToPoint is
                    ' always exactly dAccLength along the segment.
                    pLineSeg.GetSubcurve(0, dAccLength, False, pCCurve)
                Loop

                ' get current "y" value at end of line seg
                vLocationArray = pIdentify.Identify(pPtTo)
                ' When identify returns Nothing for the ToPoint, no end vertex is added for this
                ' segment.
                If Not vLocationArray Is Nothing Then
                    strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip

                    ' change from using the elevation of the last available neighbor to using the highest
                    ' neighbor - this should correctly work to avoid pt elevs that may be too low due 
                    ' to the flow accum methodology

                    If IsNumeric(strZ) Then
                        ' Segment end vertices keep their original X and Y and get the scaled DEM
                        ' value as Z.
                        pPtTo.Z = CDbl(strZ) * d3DFactor
                        pPtsColl.AddPoint(pPtTo)
                    Else
                        If i = iLineSegCount Then
                            ' For the final segment, a null end value is replaced by the value
                            ' half a cell back along the whole curve, and then by 0.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, pCurve.Length - (dCellY / 2), False, pPt)
                            vLocationArray = pIdentify.Identify(pPt)

                            ' added logic in TauDEM method to check if last point was null and to use its neighbor
                            If Not vLocationArray Is Nothing Then
                                strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(strZ) Then
                                    pPtTo.Z = CDbl(strZ) * d3DFactor
                                    pPtsColl.AddPoint(pPtTo)
                                    strMsg = "Null elevation value found for ToPoint. Elevation from the next upstream point was used."
                                Else
                                    strMsg = "Null elevation value found for ToPoint. Elevation was set to 0."
                                    pPtTo.Z = 0
                                    pPtsColl.AddPoint(pPtTo)
                                End If
                            End If
                        Else
                            ' For an inner segment, a null end value is sampled just short of the
                            ' end of the last subcurve, at one thousandth of a cell.
                            pCCurve.QueryPoint(esriSegmentExtension.esriNoExtension, pCCurve.Length - (dCellY / 1000), False, pPt)
                            vLocationArray = pIdentify.Identify(pPt)

                            ' added logic in TauDEM method to check if last point was null and to use its neighbor
                            If Not vLocationArray Is Nothing Then
                                strZ = CType(vLocationArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(strZ) Then
                                    ' In this branch the nearby sample point itself is added in
                                    ' place of the segment ToPoint, but if that sample is also
                                    ' null the ToPoint is added with Z 0.
                                    pPt.Z = CDbl(strZ) * d3DFactor
                                    pPtsColl.AddPoint(pPt)
                                    strMsg = "Null elevation value found for segment ToPoint. Elevation from neighboring upstream point was used."
                                Else
                                    strMsg = "Null elevation value found for segment ToPoint. Elevation was set to 0."
                                    pPtTo.Z = 0
                                    pPtsColl.AddPoint(pPtTo)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' The point collection is a Z-aware polyline, so it can be handed back as the ICurve
            ' result.
            pZCurve = pPtsColl

            Create3DCurve = True


            Exit Function

        Catch ex As Exception
            ' strMsg receives the error description, and the full exception goes to messages as a
            ' warning when available.
            Create3DCurve = False
            If iCount = 0 Then
                strMsg = "Create3DCurve error " & Err.Description
            End If

            If Not messages Is Nothing Then messages.AddWarning("Create3DCurve error " & ex.ToString)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns True when both points fall in the same raster cell. Column is truncate(|X - dXMin| /
    ''' size) and row is truncate(|Y - dYMax| / size). For example, with dXMin 0 and size 10, X =
    ''' 14.9 gives column 1 and X = 20 gives column 2. Any exception leaves the default result,
    ''' False.
    ''' </summary>
    Public Shared Function CheckSameCell(ByRef dXMin As Double, ByRef dYMax As Double, ByRef pPoint1 As IPoint, ByRef pPoint2 As IPoint, ByRef dCellSize As Double) As Boolean
        Try

            ' round X and Y coord

            Dim iPoint1RdX As Integer
            Dim iPoint1RdY As Integer
            Dim iPoint2RdX As Integer
            Dim iPoint2RdY As Integer

            ' Rows are counted down from the top edge, Ymax, matching raster row order. Abs keeps
            ' the offset positive, and Fix truncates it to a whole cell index.
            iPoint1RdX = CInt(Fix(Math.Abs((pPoint1.X - dXMin) / dCellSize)))
            iPoint1RdY = CInt(Fix(Math.Abs((pPoint1.Y - dYMax) / dCellSize)))

            iPoint2RdX = CInt(Fix(Math.Abs((pPoint2.X - dXMin) / dCellSize)))
            iPoint2RdY = CInt(Fix(Math.Abs((pPoint2.Y - dYMax) / dCellSize)))

            ' Both the column and the row indexes must match for the points to count as the same
            ' cell.
            If iPoint1RdX = iPoint2RdX And iPoint1RdY = iPoint2RdY Then
                CheckSameCell = True
            Else
                CheckSameCell = False
            End If

        Catch ex As Exception

        End Try
    End Function

#End Region

End Class
