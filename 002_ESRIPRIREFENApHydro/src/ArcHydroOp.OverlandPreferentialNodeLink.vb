' Partial class code that clips curves where they meet line features, flags sink polygons that
' contain hydraulic element points, and runs the preferential node and link definition. The two
' trace functions share one step: they find a point on the curve, measure its distance from the
' curve start with QueryPointAndDistance, and return the head of the curve up to that distance
' with GetSubcurve. IdentifySinksUsingHEP edits the sink polygon class through an update cursor
' inside a geoprocessing edit session. DefineOverlandPreferentialNodeLink creates a scratch file
' geodatabase and calls two GDBHelper steps in order, and the first step's output table decides
' whether the second step runs. Every function reports errors through exMessage instead of
' throwing, and releases its COM cursors in Finally.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

#Region "Constants"
#End Region

    ''' <summary>
    ''' Returns the part of curve from its start to where it first meets the line feature whose
    ''' drain-ID field equals catHydroID, and sets downFeature to that feature. It returns Nothing
    ''' when no feature matches, the intersection is empty, or an exception occurs. Only the first
    ''' matching feature is used.
    ''' </summary>
    Public Shared Function TraceToLineUsingID(ByVal curve As ICurve, ByVal lineFC As IFeatureClass, _
                                   ByVal dlDrainIDFieldName As String, ByVal catHydroID As Long, _
                                   ByRef downFeature As IFeature, ByRef exMessage As String) As ICurve
        Dim curveClass As ICurve = Nothing
        Dim pIFeatureCursor As IFeatureCursor = Nothing

        Try
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature

            Dim pipeCurve As IPointCollection, pipePt As IPoint
            Dim distAlong As Double, distFrom As Double
            Dim rightSide As Boolean

            Dim pTraceFeature As IFeature
            Dim midPoint As IPoint = Nothing
            Dim pTraceLineGeometry As IGeometry
            Dim pTopoOperator As ITopologicalOperator

            Dim pQFilter As IQueryFilter = New QueryFilter
            ' The ID is concatenated unquoted, so the field is compared as a number, e.g. "DRAINID
            ' = 42".
            pQFilter.WhereClause = dlDrainIDFieldName & " = " & catHydroID

            Dim pPoyline As IPolyline = curve
            ' The cursor is non-recycling, so pFeat stays a separate object after the cursor is
            ' released and can be handed back through downFeature.
            pIFeatureCursor = lineFC.Search(pQFilter, False)
            pFeat = pIFeatureCursor.NextFeature()
            If pFeat Is Nothing = False Then

                ' The curve takes the feature's spatial reference only when it has none of its
                ' own, so both geometries are in one reference for the intersection. This changes
                ' the caller's curve object.
                If curve.SpatialReference Is Nothing = True _
                            AndAlso pFeat.Shape.SpatialReference Is Nothing = False Then
                    curve.SpatialReference = pFeat.Shape.SpatialReference
                End If
                ' intersect our layer with flowline to find segment that is inside
                pTopoOperator = pFeat.ShapeCopy
                ' ShapeCopy keeps the stored feature geometry out of the operation. Dimension 1
                ' returns the stretches where the curve runs along the line.
                pipeCurve = pTopoOperator.Intersect(curve, esriGeometryDimension.esriGeometry1Dimension)
                ' With no overlapping stretches, the intersection is retried as points, which
                ' catches a curve that only crosses the line. If the first call returned Nothing,
                ' no retry happens.
                If pipeCurve Is Nothing = False AndAlso pipeCurve.PointCount = 0 Then
                    pipeCurve = pTopoOperator.Intersect(curve, esriGeometryDimension.esriGeometry0Dimension)
                End If
                ' if there is a segment inside our basin
                If pipeCurve Is Nothing = False AndAlso pipeCurve.PointCount > 0 Then
                    ' Only the first point of the result is used. For a line result this is the
                    ' start of its first part, not necessarily the point nearest the curve start.
                    pipePt = pipeCurve.Point(0)
                    pTraceFeature = pFeat
                    midPoint = New Point()
                    ' With asRatio False, distAlong is in map units from the curve start to the
                    ' projection of pipePt. For example, a curve 100 long meeting the line at 35
                    ' yields a subcurve from 0 to 35.
                    curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pipePt, False, midPoint, distAlong, distFrom, rightSide)
                    curve.GetSubcurve(0, distAlong, False, curveClass)

                    pTraceLineGeometry = curveClass
                    downFeature = pTraceFeature
                    Return curveClass
                End If
            End If
            ' Reached when no feature matched or the intersection was empty, so curveClass is
            ' still Nothing.
            Return curveClass
        Catch ex As Exception
            exMessage = "TraceToLineUsingID: " & ex.ToString
            curveClass = Nothing
        Finally
            If (Not pIFeatureCursor Is Nothing) Then
                ' Releasing the cursor in Finally frees it on every path, including the early
                ' Return inside the Try.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatureCursor)
                pIFeatureCursor = Nothing
            End If
        End Try
        Return curveClass
    End Function
    ''' <summary>
    ''' Walks the curve's vertices from the start and queries lineFC for any line intersecting each
    ''' one. At the first vertex that hits, it returns the curve from its start to that vertex. Only
    ''' vertices are tested, not points between them.
    ''' </summary>
    Public Shared Function TraceToLine(ByVal curve As ICurve, ByVal lineFC As IFeatureClass, ByRef exMessage As String) As ICurve
        Dim returnCurve As ICurve = Nothing
        Dim pIFeatureCursor As IFeatureCursor = Nothing

        Try
            Dim pipePtr As IPoint
            Dim pipePt As IPoint
            Dim distAlong As Double, distFrom As Double
            Dim rightSide As Boolean
            Dim pTraceFeature As IFeature
            Dim midPoint As IPoint = Nothing
            Dim pTraceLineGeometry As IGeometry
            Dim curveClass As ICurve
            Dim count As Long

            Dim pCurvePoints As IPointCollection = curve
            For ii As Long = 0 To pCurvePoints.PointCount - 1
                pipePtr = pCurvePoints.Point(ii)

                ' count is filled by SpatialQuery through ByRef. The helper may also overwrite
                ' exMessage.
                pIFeatureCursor = GDBHelper.SpatialQuery(lineFC, pipePtr, esriSpatialRelEnum.esriSpatialRelIntersects, count, exMessage)

                ' if there is a selected line
                If count > 0 Then
                    pipePt = pipePtr
                    pTraceFeature = Nothing
                    midPoint = New Point()
                    ' pipePt is a vertex of the curve, so distAlong is that vertex's distance
                    ' along it. With vertices at 0, 40 and 90 and a hit on the second, the result
                    ' spans 0 to 40. A hit on the first vertex gives a zero-length subcurve.
                    curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pipePt, False, midPoint, distAlong, distFrom, rightSide)
                    curve.GetSubcurve(0, distAlong, False, curveClass)

                    pTraceLineGeometry = curveClass
                    returnCurve = curveClass
                    ' Leaving the loop here keeps the current cursor open. The Finally block
                    ' releases it.
                    Exit For
                End If
                ' The cursor for a vertex with no hit is released before the next query, so at
                ' most one cursor is open at a time.
                If pIFeatureCursor Is Nothing = False Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatureCursor)
                    pIFeatureCursor = Nothing
                End If
            Next ii

            ' curveClass stays Nothing when no vertex hit or the curve has no points.
            Return curveClass
        Catch ex As Exception
            exMessage = "TraceToLine: " & ex.ToString
            returnCurve = Nothing
        Finally
            If (Not pIFeatureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pIFeatureCursor)
                pIFeatureCursor = Nothing
            End If
        End Try
        Return returnCurve
    End Function
    ''' <summary>
    ''' Sets the ISSINK field to 1 on each sink polygon that contains at least one hydraulic element
    ''' point. It works on the SinkPoly layer's current selection, or on the whole class when
    ''' nothing is selected. Polygons without a point are left unchanged, not reset. It returns a
    ''' status string, and on cancel or error it returns the message and also stores it in
    ''' exMessage.
    ''' </summary>
    Public Shared Function IdentifySinksUsingHEP(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        'Select all sinkPoly features, flag them as sink using HEP
        Dim pGPUtil2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim featureCursor As IFeatureCursor = Nothing
        Dim hepCursor As IFeatureCursor = Nothing
        Dim pHEPFClass As IFeatureClass
        Dim pPolyLayer As ApLayer
        Dim pFeatLayer As IFeatureLayer
        Dim pSinkField As ApField
        Dim pHEPLayer As ApLayer
        Dim pSinkFClass As IFeatureClass
        Dim count As Long
        Dim pCount As Long
        Dim pFeat As IFeature

        Dim pSelectSet As ISelectionSet2
        Dim lSelCount As Long
        Dim pStepPro As IStepProgressor
        Try
            pGPUtil2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            pPolyLayer = apLayers.GetApLayerByTagName("SinkPoly")
            pFeatLayer = CType(pPolyLayer.pLayer, IFeatureLayer)
            pSinkFClass = pFeatLayer.FeatureClass
            ' Field indexes must be refreshed against this feature class before pSinkField.index
            ' is used for writing.
            pPolyLayer.Fields.UpdateFieldsIndex(pSinkFClass)

            pSinkField = pPolyLayer.Fields.GetApFieldByTagName("ISSINK")

            ' open the hydraulic element point layer and get its feature class
            pHEPLayer = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            pHEPFClass = CType(pHEPLayer.pLayer, IFeatureLayer).FeatureClass
            pHEPLayer.Fields.UpdateFieldsIndex(pHEPFClass)

            pSelectSet = CType(pFeatLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
            If pSelectSet.Count = 0 Then
                ' A Nothing filter selects every row, so an empty selection means the whole class
                ' is processed.
                pSelectSet = pSinkFClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, _
                              esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            lSelCount = pSelectSet.Count

            Try
                ' The cast is wrapped because a cancel tracker may not implement IStepProgressor.
                ' In that case progress display is skipped and processing continues.
                If Not trackcancel Is Nothing Then
                    pStepPro = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            If Not pStepPro Is Nothing Then
                pStepPro.MinRange = 0
                ' The range is set to twice the feature count, while each feature advances the bar
                ' by one step.
                pStepPro.MaxRange = lSelCount * 2
                pStepPro.StepValue = 1
                pStepPro.Message = "Identifying Sinks.."
                pStepPro.Position = 0
                pStepPro.Show()
            End If

            messages.AddMessage("Identifying Sinks..")
            'for each input feature check if it is Sink
            pSelectSet.Update(Nothing, False, featureCursor)
            pFeat = featureCursor.NextFeature()

            ' All writes through the update cursor happen inside this edit session. It is cleaned
            ' up with False on success and with True on cancel or when an exception is caught.
            pGPUtil2.SetupEditSession(pSinkFClass)
            Do Until pFeat Is Nothing
                If (Not trackcancel Is Nothing) AndAlso Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    If Not pStepPro Is Nothing Then
                        pStepPro.Hide()
                    End If
                    pGPUtil2.CleanupEditSession(True)
                    Return exMessage
                End If
                ' Contains tests whether the polygon contains a point. ShapeCopy passes a geometry
                ' separate from the feature being edited.
                hepCursor = GDBHelper.SpatialQuery(pHEPFClass, pFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, count, exMessage)

                ' A feature must actually be fetched, not just counted, before the flag is written
                ' back through the update cursor.
                If count > 0 AndAlso hepCursor.NextFeature() Is Nothing = False Then
                    pFeat.Value(pSinkField.index) = 1
                    featureCursor.UpdateFeature(pFeat)
                End If

                If (Not hepCursor Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(hepCursor)
                    hepCursor = Nothing
                End If
                ' flush every 5000 features
                pCount += 1
                ' Every processed feature is counted, whether updated or not, and buffered writes
                ' are flushed every 5000. For 12000 features, flushes happen at 5000 and 10000,
                ' and the flush after the loop writes the last 2000.
                If pCount = 5000 Then
                    featureCursor.Flush()
                    pCount = 0
                End If
                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                End If
                pFeat = featureCursor.NextFeature()
            Loop
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            ' Flush the stream
            If (Not featureCursor Is Nothing) Then featureCursor.Flush()

            ' Passing False closes the edit session while keeping the writes made above.
            pGPUtil2.CleanupEditSession(False)
            Return "Identifying sinks using HEP completed successfully!"
        Catch ex As Exception
            pGPUtil2.CleanupEditSession(True)
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            System.Windows.Forms.Application.DoEvents()
            ' Forcing collection and waiting for finalizers lets unreleased COM wrappers, such as
            ' the fetched features, be freed before returning.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If (Not featureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            If (Not hepCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(hepCursor)
                hepCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds preferential nodes and links from catchments, junctions and edges. It first marks the
    ''' lowest junction on each catchment boundary, then reads how many rows that step wrote to a
    ''' scratch table. If there are any, it merges the edges connected at those junctions into the
    ''' PreferentialLink class. Geoprocessor settings changed here are restored in Finally.
    ''' </summary>
    Public Shared Function DefineOverlandPreferentialNodeLink(ByVal apLayers As ApLayers, ByVal catchmentGPValue As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGPUtil2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim gp As IGeoProcessor
        Dim orgOverwriteOutput As Boolean
        Dim orgAddOutputsToMap As Boolean

        Dim pBndNodeLowestSingleFC As IFeatureClass
        Dim pTempWS As IWorkspace
        Dim isPGDB As Boolean
        Dim tempPGDBPath As String
        Dim qualifiedFieldNamesEnv As String
        Dim pSinkLayer As ApLayer
        Dim pCatchLayer As ApLayer
        Dim pHydroJLayer As ApLayer
        Dim pHydroJField As ApField
        Dim pHydroJFC As IFeatureClass
        Dim pHydroELayer As ApLayer
        Dim pHydroEFC As IFeatureClass
        Dim pPrefNodeLayer As ApLayer
        Dim pPrefLinkLayer As ApLayer
        Dim pPrefLinkFC As IFeatureClass
        Dim sErrBoundaryLowJunctions As String

        Try
            pGPUtil2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            Dim pApUtilsGen As New ApUtilsGen

            Dim sTempWorkspace As String = RasterHelper.GetTempRasterWorkspace("")
            Dim tempName As String = "AHTempPath"
            Dim tempGdbPath As String
            ' A directory name not already used under the temp workspace is chosen with a .gdb
            ' extension, so separate runs do not collide.
            tempName = ApConfig.GetUniqueDirName(sTempWorkspace, tempName, tempGdbPath, ".gdb", False, 10000)

            pTempWS = pApUtilsGen.Try2OpenOrCreateFileGDB(sTempWorkspace, tempName, 0, isPGDB, Nothing, True)
            tempPGDBPath = pTempWS.PathName
            ' The trailing backslash lets table names be appended directly, e.g. tempPGDBPath &
            ' "bndNodeLowestSingle".
            If tempPGDBPath.EndsWith("\") = False Then
                tempPGDBPath = tempPGDBPath & "\"
            End If


            '******** 1. Defines Preferential Node, considering TerrainError3 parameter
            'get layers
            'init ap Sink layer
            'SinkPoint
            pSinkLayer = apLayers.GetApLayerByTagName("SinkPoint")
            'SinkPoint.HYDROID
            Dim pSinkHydroIdField As ApField = pSinkLayer.Fields.GetApFieldByTagName("HYDROID")

            ' Layers and fields are looked up by tag name. A missing layer tag makes the later
            ' member access throw, which the outer Catch turns into the returned message.
            pCatchLayer = apLayers.GetApLayerByTagName("Catchment")
            'Catchment.HYDROID 'Catchment.ISPITTED, 'Catchment.JUNCTIONID
            Dim pCatchHydroIdField As ApField = pCatchLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim pIsPittedField As ApField = pCatchLayer.Fields.GetApFieldByTagName("ISPITTED")
            Dim pJNCellID As ApField = pCatchLayer.Fields.GetApFieldByTagName("JUNCTIONID")

            'HydroJunction
            pHydroJLayer = apLayers.GetApLayerByTagName("HydroJunction")
            pHydroJFC = CType(pHydroJLayer.pLayer, IFeatureLayer).FeatureClass
            pHydroJField = pHydroJLayer.Fields.GetApFieldByTagName("FTYPE")
            Dim pJEField As ApField = pHydroJLayer.Fields.GetApFieldByTagName("ELEV")
            Dim pHydroJHydroId As ApField = pHydroJLayer.Fields.GetApFieldByTagName("HYDROID")
            'HydroEdge
            pHydroELayer = apLayers.GetApLayerByTagName("HydroEdge")
            pHydroEFC = CType(pHydroELayer.pLayer, IFeatureLayer).FeatureClass
            Dim pHElementOriField As ApField = pHydroELayer.Fields.GetApFieldByTagName("DRAINID")
            Dim pHElementDestField As ApField = pHydroELayer.Fields.GetApFieldByTagName("ISPREFERRED")
            Dim pHElementFlowLenField As ApField = pHydroELayer.Fields.GetApFieldByTagName("FLOWDIR")

            'init the preferencial node layer
            pPrefNodeLayer = apLayers.GetApLayerByTagName("PreferentialNode")
            Dim pPrefNodeSinkIDField As ApField = pPrefNodeLayer.Fields.GetApFieldByTagName("SINKID")
            Dim pPrefNodeDRainIDField As ApField = pPrefNodeLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim pPrefNodeHydroId As ApField = pPrefNodeLayer.Fields.GetApFieldByTagName("HYDROID")


            'init the preferencial Link layer
            pPrefLinkLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            pPrefLinkFC = CType(pPrefLinkLayer.pLayer, IFeatureLayer).FeatureClass
            ' PreferentialLink field indexes are refreshed against its feature class before the
            ' class is handed to the merge step.
            pPrefLinkLayer.Fields.UpdateFieldsIndex(pPrefLinkFC)

            Dim pPrefLinkFNIDField As ApField = pPrefLinkLayer.Fields.GetApFieldByTagName("FNID")
            Dim pPrefLinkTNIDField As ApField = pPrefLinkLayer.Fields.GetApFieldByTagName("TNID")
            Dim pPLIsFlippedField As ApField = pPrefLinkLayer.Fields.GetApFieldByTagName("ISFLIPPED")
            Dim pPLFEAUREID1Field As ApField = pPrefLinkLayer.Fields.GetApFieldByTagName("FEATUREID1")
            Dim pPLFEAUREID2Field As ApField = pPrefLinkLayer.Fields.GetApFieldByTagName("FEATUREID2")

            ' The mean DEM cell size divided by 100; a DEM with 10 unit cells gives 0.1.
            Dim cellSize As Double = RasterHelper.GetMeanCellSize(CType(CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer).Raster, IGeoDataset), exMessage) / 100

            gp = New GeoProcessor
            ' The original values are saved so Finally can put the shared geoprocessor settings
            ' back after outputs were forced to overwrite and kept off the map.
            orgOverwriteOutput = gp.OverwriteOutput
            orgAddOutputsToMap = gp.AddOutputsToMap
            gp.OverwriteOutput = True
            gp.AddOutputsToMap = False

            qualifiedFieldNamesEnv = CStr(gp.GetEnvironmentValue("qualifiedFieldNames"))
            ' Field names are qualified for the duration of the run. The prior environment value
            ' is restored in Finally.
            gp.SetEnvironmentValue("qualifiedFieldNames", "True")

            'Step 1: use GDBHelper.IdentifyLowestJunctionOnBoundary to identify noecho/zeroecho nodes on each catchment boundaries
            If (Not messages Is Nothing) Then
                messages.AddMessage("Identifying lowest Junction along Catchment boundaries...")
            End If
            Dim stTicks As Long = DateTime.Now.Ticks
            ' The helper writes its results into the scratch geodatabase, where
            ' bndNodeLowestSingle is read next. The Catchment layer is passed in two argument
            ' positions.
            Dim bSuccess As Boolean = GDBHelper.IdentifyLowestJunctionOnBoundary(False, catchmentGPValue,
                                pHydroJLayer, pCatchLayer, pCatchLayer, pHydroJField, "Boundary Node", tempPGDBPath, messages, exMessage, trackcancel)
            If messages IsNot Nothing Then
                ' 1000 * 10000 ticks is one second, since .NET counts 10,000 ticks per
                ' millisecond, so the elapsed time is shown in seconds.
                messages.AddMessage("IdentifyLowestJunctionOnBoundary Elapsed Time: " & ApConfigBasic.GetDSMsg(stTicks, -1L, 1000 * 10000, "0", "s"))
            End If

            If bSuccess = False Then
                Return exMessage
            End If

            Dim pFC As IFeatureClass
            Dim rowCountTempHyJFC As Integer

            'Step 3: for each Catchment of the input hydrojunction, calling GDBHelper.selectLowestFromBoundary and check
            'distance between identified boundary node and the junction 
            sErrBoundaryLowJunctions = tempPGDBPath & "bndNodeLowestSingle"
            ' Opening the table throws when the previous step produced no output. That case is
            ' treated as zero rows instead of an error.
            Try
                rowCountTempHyJFC = 0
                pFC = pGPUtil2.OpenFeatureClassFromString(sErrBoundaryLowJunctions)
                rowCountTempHyJFC = pFC.FeatureCount(Nothing)
            Catch ex As Exception
                'table does not exists
                rowCountTempHyJFC = 0
            End Try
            ' pFC remains Nothing if opening failed, so the release is guarded.
            If pFC IsNot Nothing Then
                Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If

            If (Not messages Is Nothing) Then
                messages.AddMessage(rowCountTempHyJFC & " lowest junction(s) identified along the boundaries...")
            End If

            ' No boundary junctions stops the run before the merge step and returns an
            ' informational string, not exMessage.
            If rowCountTempHyJFC = 0 Then
                Return "No lowest junctions identified along the boundaries; no preferential links defined."
            End If

            If (Not messages Is Nothing) Then
                messages.AddMessage("Looking for edges connected to lowest junctions...")
            End If


            stTicks = DateTime.Now.Ticks
            bSuccess = GDBHelper.MergeEdgesConnectedAtLowestJunction(False, pHydroEFC, pPrefLinkFC, pHydroELayer, pHydroJLayer,
                                                                     pPrefNodeLayer, pPrefLinkLayer,
                                          pCatchLayer, pSinkLayer, pCatchLayer, tempPGDBPath, messages, exMessage, trackcancel)
            If (Not messages Is Nothing) Then
                messages.AddMessage("MergeEdgesConnectedAtLowestJunction Elapsed Time: " & ApConfigBasic.GetDSMsg(stTicks, -1L, 1000 * 10000, "0", "s"))
            End If
            If bSuccess = False Then
                Return exMessage
            End If
            Return "Defining overland preferential node link schema completed successfully!"
        Catch ex As Exception
            ' The edit session cleanup is skipped when the exception came before the utilities
            ' object was created.
            If (Not pGPUtil2 Is Nothing) Then
                pGPUtil2.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            Return ex.ToString
        Finally

            ' gp is Nothing if the failure happened before the geoprocessor was created, and then
            ' there are no settings to restore.
            If gp IsNot Nothing Then
                gp.OverwriteOutput = orgOverwriteOutput
                gp.AddOutputsToMap = orgAddOutputsToMap
                gp.SetEnvironmentValue("qualifiedFieldNames", qualifiedFieldNamesEnv)
            End If
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If (Not pBndNodeLowestSingleFC Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBndNodeLowestSingleFC)
                pBndNodeLowestSingleFC = Nothing
            End If
            ' Only the COM reference to the scratch workspace is released here; the geodatabase
            ' folder stays on disk.
            If (Not pTempWS Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTempWS)
                pTempWS = Nothing
            End If

        End Try
    End Function
End Class
