' Delineates a watershed upstream of a point with Spatial Analyst, can merge it with a stored
' aggregated watershed, and binds configured layer descriptors to map layers.
' WshDelineateFromPointAndAggWsh runs the main chain: point, pour-point raster, watershed raster,
' then polygon and point feature classes in a temporary workspace, then one unioned polygon. It
' returns the results in a dCollection under the keys "POURWSH" and "POURPNT". It calls
' MergePolyShape only when iOnRiver is 1, to union in the aggregated watershed whose ID matches
' the map watershed under the pour point. Its temporary feature classes get tick-based names and
' are deleted in the Finally block when the workspace allows. SetpLayer4ApLayers is independent
' and fills missing layer references from the map or from local and global workspaces.
Option Strict Off
Option Explicit On
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.Office.Interop
Imports ESRI.ArcGIS.ADF
Imports System.Math
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApUniqueIDMgr.ApUniqueIDMgr
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.WshpTools.WshpTools


Partial Public Class ApConfigImpact
    Inherits ApHydro.ApConfig


#Region "Project Specific"
#Region "Basic Elements"

    ''' <summary>
    ''' Returns a dCollection, or Nothing when a failure happens before the collection is created at
    ''' the midpoint. Errors are logged and never rethrown, so the caller must check for the
    ''' "POURWSH" and "POURPNT" keys. dSnapDist of 0 skips snapping. dAreaCleanupThreshold controls
    ''' whether small pieces are removed from the final polygon.
    ''' </summary>
    Public Shared Function WshDelineateFromPointAndAggWsh(ByVal pProgmgr As ApProgworkMgr, ByVal pWS As IWorkspace, ByVal sDataset As String, ByVal pGeoFlowDir As IGeoDataset, _
                                            ByVal pGeoStreamGrid As IGeoDataset, ByVal pPoint As IPoint, ByVal m_App As IMxApplication, _
                                            ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, _
                                            ByVal dSnapDist As Double, ByVal iOnRiver As Integer, ByRef strMsg As String, _
                                            ByVal dAreaCleanupThreshold As Double) As dCollection
        ' Start tick for the elapsed-time log written in the Finally block when debug bit 1 is
        ' set.
        Dim dTick As Long = Date.Now.Ticks
        Dim pExtraOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
        Dim pHydroOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
        Dim pConvertO As ESRI.ArcGIS.GeoAnalyst.IConversionOp
        Dim SnapPnt As IPoint = Nothing
        Dim strTmpWshPolyName As String
        Dim TmpWS As String
        Dim strPourPntName As String
        Dim TmpWS_future As IWorkspace
        Dim pdatasetNameVector As IDataset
        Dim pfeatureWS_Future As IFeatureWorkspace
        Dim pfeature As IFeature
        Dim pCursor As IFeatureCursor
        Dim pFeatureWshPnt As IFeature
        Dim pWshPntFC As IFeatureClass
        Dim pGeoWshPnt As IGeoDataset

        Dim pPointCollection As IPointCollection
        Dim pOutGeoDs As IGeoDataset
        Dim TmppPolyFC As IFeatureClass
        Dim pTmppPolyFC As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pThresholdCursor As IFeatureCursor

        Dim pWshShpCpy As IGeometry
        Dim pUnionGeom As IGeometry
        Dim pFeatWshCpy As IGeometry
        Dim pPolIDFld As Integer
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pfeature2 As IFeature
        Dim pPolIDValue As Long
        Dim pWshTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim pWshArea As ESRI.ArcGIS.Geometry.IArea

        Dim pGeoDSShape As IGeoDataset
        Dim bCheckThreshold As Boolean

        Try
            pExtraOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp
            pHydroOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            pConvertO = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOp

            TmpWS = ApConfigWork.apProgMgr.pUtils.pUtilsSup.ReturnTempPath
            ' Adds a trailing backslash when it is missing, so the folder path is opened as a
            ' workspace in one consistent form.
            TmpWS = IIf(Right(TmpWS, 1) = "\", TmpWS, TmpWS & "\")
            TmpWS_future = pProgmgr.pUtils.OpenVectorWorkSpace(TmpWS, 0)
            pfeatureWS_Future = TmpWS_future
            ' Checked before any raster work, because every later conversion writes into this
            ' workspace.
            If TmpWS_future Is Nothing Then
                Throw New ApplicationException("Cannot create temp workspace: " & TmpWS)
            End If

            '1. Snap the initial point onto the grid
            If dSnapDist = 0 Then
                SnapPnt = pPoint
            Else
                ' SnapToGrid moves the point toward the stream grid within dSnapDist, and iOnRiver
                ' is passed on unchanged.
                SnapPnt = SnapToGrid(pProgmgr, pPoint, pGeoStreamGrid, dSnapDist, TmpWS_future, iOnRiver)
            End If

            ' The extraction needs a point collection, so the single point is wrapped in a
            ' multipoint. The result is a raster holding the flow-direction value only at the pour
            ' cell.
            pPointCollection = New MultipointClass
            pPointCollection.AddPoint(SnapPnt)
            Try
                pGeoDSShape = pExtraOp.Points(pGeoFlowDir, pPointCollection, True)
            Catch ex As Exception
                ' An extraction failure is only logged here. pGeoDSShape then stays Nothing, so
                ' the Watershed call below throws into the outer Catch.
                Write2Log(ex.ToString)
            End Try

            ' Traces every cell that drains to the pour cell. The output zone carries the
            ' pour-point raster's value, which is later matched between the polygon and point
            ' classes.
            pOutGeoDs = pHydroOp.Watershed(pGeoFlowDir, pGeoDSShape)

            ' The tick suffix makes the name unique per call. If a class with this name still
            ' exists, it is deleted, or a fresh unique name is requested when it cannot be
            ' deleted.
            strTmpWshPolyName = "TMPPLY" & System.DateTime.Now.Ticks()
            TmppPolyFC = pProgmgr.pUtils.GetDatasetByName(0, TmpWS_future.PathName, "*", strTmpWshPolyName, esriDatasetType.esriDTFeatureClass, pfeatureWS_Future)
            If Not TmppPolyFC Is Nothing Then
                pdatasetNameVector = TmppPolyFC
                If pdatasetNameVector.CanDelete Then
                    Try
                        pdatasetNameVector.Delete()
                        Exit Try
                    Catch ex2 As Exception

                    End Try
                Else
                    strTmpWshPolyName = pProgmgr.pUtils.GetUniqueFeatureClassName(pfeatureWS_Future, strTmpWshPolyName)
                End If
            End If


            ' Clears stray files with the chosen name so the conversion does not collide with
            ' leftovers.
            ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strTmpWshPolyName)
            Try
                TmppPolyFC = pConvertO.RasterDataToPolygonFeatureData(pOutGeoDs, TmpWS_future, strTmpWshPolyName, False)
            Catch ex As Exception
                Write2Log("Error converting to polygon: " & ex.Message)
                ' Retries the conversion once, only when no feature class object is held. A second
                ' failure propagates to the outer Catch.
                If Not TmppPolyFC Is Nothing Then
                Else
                    ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strTmpWshPolyName)
                    TmppPolyFC = pConvertO.RasterDataToPolygonFeatureData(pOutGeoDs, TmpWS_future, strTmpWshPolyName, False)
                End If
            End Try

            pTmppPolyFC = TmppPolyFC

            ' Same naming and cleanup pattern as the polygon class, here for the point version of
            ' the pour cell.
            strPourPntName = "TmpPnt" & System.DateTime.Now.Ticks()
            pGeoWshPnt = pProgmgr.pUtils.GetDatasetByName(0, TmpWS_future.PathName, "*", strPourPntName, esriDatasetType.esriDTFeatureClass, pfeatureWS_Future)
            If Not pGeoWshPnt Is Nothing Then
                pdatasetNameVector = pGeoWshPnt
                If pdatasetNameVector.CanDelete Then
                    Try
                        pdatasetNameVector.Delete()
                        Exit Try
                    Catch ex2 As Exception

                    End Try
                Else
                    strPourPntName = pProgmgr.pUtils.GetUniqueFeatureClassName(pfeatureWS_Future, strPourPntName)
                End If
            End If

            ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strPourPntName)
            Try
                pGeoWshPnt = pConvertO.RasterDataToPointFeatureData(pGeoDSShape, TmpWS_future, strPourPntName)
            Catch ex As Exception
                Write2Log("Error converting to point: " & ex.Message)
                If Not pGeoWshPnt Is Nothing Then
                Else 'catch error and clean up temp files and recreate temp files.
                    ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strPourPntName)
                    pGeoWshPnt = pConvertO.RasterDataToPointFeatureData(pGeoDSShape, TmpWS_future, strPourPntName)
                End If
            End Try
            ' The returned geodataset is used through its feature class interface for the
            ' GRID_CODE query and the final POURPNT loop.
            pWshPntFC = pGeoWshPnt

            ' Created only after both conversions succeed, so any earlier failure returns Nothing
            ' instead of an empty collection.
            WshDelineateFromPointAndAggWsh = New dCollection

            'Find Polyshp intersect with WshPnt.

            pPolIDFld = pTmppPolyFC.FindField("GRIDCODE")
            ' Example: 3 polygons and a threshold of 5000 where the polygon under the snapped
            ' point has area 3200, so cleanup is turned off. One polygon also turns it off. With
            ' several polygons and a threshold of 0 or less, cleanup stays on and is called with
            ' that value.
            bCheckThreshold = True
            If pTmppPolyFC.FeatureCount(Nothing) > 1 Then   'We dont need to cleanup the small sliver polygons for a small waterhshed - we need it if its midstream or downstream of confluence
                If dAreaCleanupThreshold > 0 Then
                    pSpatialFilter = New SpatialFilter
                    pSpatialFilter.GeometryField = pTmppPolyFC.ShapeFieldName
                    pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpatialFilter.Geometry = SnapPnt
                    pThresholdCursor = pTmppPolyFC.Search(pSpatialFilter, False)
                    ' The first polygon touching the snapped point is taken as the point's own
                    ' piece. Its absolute area decides whether cleanup runs later.
                    pWshArea = pThresholdCursor.NextFeature.ShapeCopy
                    If Abs(pWshArea.Area) < dAreaCleanupThreshold Then
                        Write2Log("do not cleanup " & pWshArea.Area & " threshold " & dAreaCleanupThreshold)
                        bCheckThreshold = False
                    End If
                    If Not pThresholdCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pThresholdCursor)
                        pThresholdCursor = Nothing
                    End If
                    If Not pSpatialFilter Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                        pSpatialFilter = Nothing
                    End If
                End If
            Else
                bCheckThreshold = False
            End If

            ' Unions every polygon of the converted watershed into one geometry. For parts A, B
            ' and C, the first part is taken as is, then A∪B, then A∪B∪C.
            pCursor = pTmppPolyFC.Search(Nothing, False)
            pfeature = pCursor.NextFeature

            Dim iPolFeatureCount As Long = 1
            Dim pUnionPoly, pPolyPart As IGeometry
            Dim pPolyPartTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator2
            Do While Not pfeature Is Nothing
                If Not pfeature Is Nothing Then
                    pPolyPartTopo = pfeature.Shape

                    pPolyPart = pfeature.ShapeCopy
                    If iPolFeatureCount = 1 Then
                        pUnionGeom = pPolyPart
                        pUnionPoly = pUnionGeom
                    Else
                        pUnionPoly = CType(pUnionGeom, ESRI.ArcGIS.Geometry.ITopologicalOperator).Union(pPolyPart)
                        pUnionGeom = pUnionPoly
                    End If
                End If
                iPolFeatureCount = iPolFeatureCount + 1
                ' Assigns the running union to the feature object in memory only, since Store is
                ' never called. After the loop, pfeature2 is the last feature read and its Shape
                ' holds the full union.
                pfeature.Shape = pUnionPoly
                pfeature2 = pfeature
                pfeature = pCursor.NextFeature
            Loop
            ' Released here so the point-class query below uses a fresh cursor.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            pQueryFilter = New QueryFilter

            'Get the gridcode of the union watershed which is the intersection of the polygon generated from stream raser and point shapefile
            pPolIDValue = pfeature2.Value(pPolIDFld)

            '2009-04-07 defect 1571: the grid code field of the pour point class is GRID_CODE.
            pQueryFilter.WhereClause = "GRID_CODE = " & pPolIDValue & ""
            ' The GRIDCODE is read from the last polygon read, and the pour-point class names the
            ' same value GRID_CODE. Both come from the pour-point raster, which is why they can
            ' match. With no match, POURWSH is not stored, but POURPNT still is.
            pFeatureCursor = pWshPntFC.Search(pQueryFilter, False)
            pFeatureWshPnt = pFeatureCursor.NextFeature


            If Not pFeatureWshPnt Is Nothing Then
                '-----------------------------------------------------------------------------------------------------------------------
                'CR # 1410: merge the polygon with the aggregated watershed instead of a union
                If iOnRiver = 1 Then    'only perform poly merge for upstream delineation
                    ' Keeps a copy of the unioned delineation so the merge result can be compared
                    ' by spatial equality.
                    Dim pReOp As ESRI.ArcGIS.Geometry.IRelationalOperator

                    pReOp = pfeature2.ShapeCopy
                    ' MergePolyShape returns the union with the aggregated watershed, a copy of
                    ' the delineation when no aggregated feature matches, or Nothing when no map
                    ' watershed contains the pour point.
                    pWshShpCpy = MergePolyShape(pWshFC, pAggWshFC, pfeature2, pFeatureWshPnt, sWshIDFld, sAggWshIDFld, strMsg)
                    ' Simplifying is skipped when the merge changed nothing, which is the case
                    ' when no aggregated feature matched.
                    If Not pWshShpCpy Is Nothing AndAlso Not pReOp.Equals(pWshShpCpy) Then
                        '-----------------------------------------------------------------------------------------------------------
                        'Watershed QA fix 4273: the delineated watershed must match the map based watersheds.
                        'Approximate densification gives jagged lines on very large rivers, so MergePolyShape stays unchanged
                        'and only the simplification here works on a coarser resolution,
                        'so that we keep the correct spatial reference and geometry.
                        '-----------------------------------------------------------------------------------------------------------
                        'Two Step simplification
                        '-----------------------------------------------------------------------------------------------------------
                        Dim X0 As Double, Y0 As Double, XY2 As Double

                        ' XY units are grid steps per map unit. Dividing by 250 makes the grid
                        ' coarser: 10000 becomes 40, so the step is 1/40. A value of 100 gives
                        ' 0.4, which is raised to 1, a step of one map unit.
                        With pWshShpCpy.SpatialReference
                            .GetFalseOriginAndUnits(X0, Y0, XY2)
                            Dim currentReslution As Double = XY2 / 250
                            If currentReslution < 1 Then currentReslution = 1 'one meter is high enough resolution
                            ' The geometry's spatial reference object is changed in place.
                            ' Simplify must run while the coarse units are active, and the
                            ' original units are restored afterwards.
                            .SetFalseOriginAndUnits(X0, Y0, currentReslution)

                            'Simpligy should remove the jaggy artifacts of raster to polygon
                            'Simplify removes the vertext of the least importance to keep the shape of the object
                            pWshTopoOp = pWshShpCpy
                            pWshArea = pWshTopoOp

                            ' Clearing the simple flag forces Simplify to rework the geometry
                            ' instead of returning early.
                            pWshTopoOp.IsKnownSimple_2 = False
                            pWshTopoOp.Simplify()

                            .SetFalseOriginAndUnits(X0, Y0, XY2) 'set back to original spatial reference - 2011 Aug.
                        End With
                        '---------------------------------------------------------------------------------------------------------------------
                    Else
                        ' Here pWshShpCpy is either Nothing or the unchanged delineation, and it
                        ' is used without simplifying.
                        pWshTopoOp = pWshShpCpy

                    End If
                Else
                    ' For downstream delineation (iOnRiver not 1), the in-memory union from the
                    ' loop is used directly, with no aggregated merge.
                    pWshShpCpy = pfeature2.Shape
                    pWshTopoOp = pWshShpCpy
                End If

                pWshArea = pWshTopoOp

                ' A Nothing shape means MergePolyShape found no containing watershed, no ID field,
                ' or an error, so POURWSH is left out.
                If Not pWshShpCpy Is Nothing Then
                    Dim pIndPolygon As IPolygon = CType(pWshTopoOp, IPolygon)
                    ' Runs only when the area test above left cleanup enabled.
                    If bCheckThreshold = True Then
                        pIndPolygon = polygonCleanUpWithThreshold(pIndPolygon, dAreaCleanupThreshold) 'quick fix to eliminate small polygons at the intersection with original WS polygon
                    End If
                    pWshTopoOp = pIndPolygon
                    WshDelineateFromPointAndAggWsh.SetValue(pWshTopoOp, "POURWSH")
                End If
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Exit Do stops the loop after the first feature, so only one pour point is stored
            ' under POURPNT.
            pCursor = pWshPntFC.Search(Nothing, False)
            pfeature = pCursor.NextFeature
            Do While Not pfeature Is Nothing
                pFeatWshCpy = pfeature.Shape
                WshDelineateFromPointAndAggWsh.SetValue(pFeatWshCpy, "POURPNT")
                pfeature = pCursor.NextFeature
                Exit Do
            Loop

        Catch ex As Exception
            ' Logging replaces rethrowing. The Finally block still removes the temporary data.
            Write2Log("WshDelineateFromPointAndAggWsh:" & ex.ToString)
        Finally
            ' Cursors are released before the temporary classes are deleted, on both the success
            ' and failure paths.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            pfeature = Nothing
            pFeatWshCpy = Nothing
            pWshShpCpy = Nothing
            ' Deletes the temporary polygon and point classes only when the workspace reports them
            ' deletable. The file removal below then clears any leftovers by name.
            If Not pTmppPolyFC Is Nothing Then
                pdatasetNameVector = pTmppPolyFC
                If pdatasetNameVector.CanDelete Then
                    pdatasetNameVector.Delete()
                End If
            End If
            If Not pWshPntFC Is Nothing Then
                pdatasetNameVector = pWshPntFC
                If pdatasetNameVector.CanDelete Then
                    pdatasetNameVector.Delete()
                End If
            End If
            pGeoWshPnt = Nothing
            If Not TmpWS_future Is Nothing Then
                ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strTmpWshPolyName)
                ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(TmpWS_future.PathName, strPourPntName)
            End If
            ' Bit 1 of WebDebug enables the elapsed-time entry measured from dTick.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                Write2Log("WshDelineationFromPointAndAggWsh: ", False, dTick)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Finds the map watershed (pWshFC) that contains the pour point, reads its ID, and looks up
    ''' the aggregated watershed with the same ID. It returns their union with the delineated shape.
    ''' It returns a copy of the delineated shape when no aggregated feature matches. It returns
    ''' Nothing when no watershed contains the point, the ID field is missing, or an error is
    ''' logged.
    ''' </summary>
    Public Shared Function MergePolyShape(ByVal pWshFC As IFeatureClass, ByVal pAggWshFC As IFeatureClass, ByVal pFeature As IFeature, ByVal pFeaturePnt As IFeature, ByVal sWshIDFld As String, ByVal sAggWshIDFld As String, ByVal strMsg As String) As IGeometry
        'Merge the boundarys of 2 polygons
        Dim pCursor As IFeatureCursor
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFeatureAS As IFeature
        Dim pFeatureWS As IFeature
        Dim pGeoWS As IGeometry
        Dim pPntGeo As IPoint

        Dim pWSGeo As IGeometry
        Dim pTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pMergedWS As IPolygon
        Dim pWshIDPnt As Long
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pFeatDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pGeoDSWshP As IGeoDataset
        Dim pAreaPolySR As ISpatialReference
        Dim pFieldIndex As Integer
        Dim pFeatClassWshP As IFeatureClass
        Dim pFeatClassWshPnt As IFeatureClass
        Try
            pFeatClassWshP = pWshFC
            pFeatClassWshPnt = pAggWshFC

            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pPntGeo = pFeaturePnt.Shape
            pSpatialFilter.Geometry = pFeaturePnt.Shape
            pSpatialFilter.GeometryField = pFeatClassWshP.ShapeFieldName
            ' Within here means the query point lies inside a watershed polygon. Only the first
            ' such feature is used.
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            pCursor = pFeatClassWshP.Search(pSpatialFilter, False)
            pFeatureWS = pCursor.NextFeature

            If Not pFeatureWS Is Nothing Then
                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            Else
                'should report the error, and return
                MergePolyShape = Nothing
                ' Returning Nothing makes the caller skip POURWSH entirely.
                Exit Function
            End If

            pFieldIndex = pFeatClassWshP.FindField(sWshIDFld)
            If pFieldIndex >= 0 Then
                ' A non-numeric ID leaves pWshIDPnt at 0, so the query below looks for ID 0.
                If IsNumeric(pFeatureWS.Value(pFieldIndex)) Then
                    pWshIDPnt = pFeatureWS.Value(pFieldIndex)
                End If

                pQueryFilter = New QueryFilter

                ' The value is concatenated without quotes, so the aggregated ID field is compared
                ' as a number.
                pQueryFilter.WhereClause = sAggWshIDFld & " = " & pWshIDPnt

                pCursor = pFeatClassWshPnt.Search(pQueryFilter, False)
                pFeatureAS = pCursor.NextFeature
                If Not pFeatureAS Is Nothing Then
                    ' Takes the spatial reference from the feature dataset when the class sits in
                    ' one, and from the class otherwise.
                    pFeatDS = pFeatClassWshPnt.FeatureDataset
                    If pFeatDS Is Nothing Then
                        pGeoDSWshP = pFeatClassWshPnt
                    Else
                        pGeoDSWshP = pFeatDS
                    End If
                    pAreaPolySR = pGeoDSWshP.SpatialReference
                    ' Works on copies, so neither stored feature is altered.
                    pWSGeo = pFeature.ShapeCopy
                    pGeoWS = pFeatureAS.ShapeCopy
                    pTopo = pWSGeo
                    Try
                        pTopo.IsKnownSimple_2 = False
                        ' Simplify errors are only logged, and the union is still attempted on the
                        ' unsimplified shape.
                        pTopo.Simplify()
                    Catch ex As Exception
                        Write2Log("simplify1 error")
                    End Try
                    pWSGeo.SpatialReference = pAreaPolySR 'Simplify may alter the spatial reference
                    pWSGeo.SnapToSpatialReference() 'snap to apply new spatial reference
                    pTopo = pGeoWS
                    Try
                        pTopo.IsKnownSimple_2 = False
                        pTopo.Simplify()
                    Catch ex As Exception
                        Write2Log("simplify2 error")
                    End Try
                    pGeoWS.SpatialReference = pAreaPolySR 'Simplify may alter the spatial reference
                    pGeoWS.SnapToSpatialReference() 'snap to apply new spatial reference
                    ' Both shapes now sit on the aggregated class's spatial-reference grid, so
                    ' their shared boundaries snap to the same vertices before the union.
                    pMergedWS = pTopo.Union(pWSGeo)
                    MergePolyShape = pMergedWS
                Else
                    MergePolyShape = pFeature.ShapeCopy
                End If
            End If


        Catch ex As Exception
            ' Uses the VB Err object's description. The result stays whatever was assigned before
            ' the failure, usually Nothing.
            Write2Log("MergePolyShape " & Err.Description)
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Fills pLayer for each ApLayer that has none. The search goes from dataset name in the map,
    ''' to top-level layer name, to opening the data from local and then global workspaces. Returns
    ''' 0 on success and -1 when an exception stops the loop, which leaves the remaining layers
    ''' unresolved.
    ''' </summary>
    Public Shared Function SetpLayer4ApLayers(ByVal cApLayers As ApFramework.ApLayers, ByVal pMap As IMap, _
                                              ByVal sRasterPathLocal As String, ByVal sRasterPathGlobal As String, _
                                              ByVal sFeaturePathLocal As String, ByVal sFeaturePathGlobal As String, _
                                              Optional ByVal pRasterWKSLocal As IRasterWorkspace = Nothing, _
                                              Optional ByVal pRasterWKSGlobal As IRasterWorkspace = Nothing, _
                                              Optional ByVal pFeatureWKSLocal As IFeatureWorkspace = Nothing, _
                                              Optional ByVal pFeatureWKSGlobal As IFeatureWorkspace = Nothing, _
                                              Optional ByVal htParams As Hashtable = Nothing) As Integer
        Dim dTick As Long = System.DateTime.Now.Ticks
        Dim pALayer As ApFramework.ApLayer
        Dim pLayer As ILayer
        Dim iDebug As Integer
        Dim pUtils As ApFramework.ApUtilsGen
        Dim pRDS As IRasterDataset
        Dim pRaster As IRaster
        Dim pRasterLayer As IRasterLayer
        Dim pFC As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim i1 As Integer
        Try

            Try

                ' Reads the debug flag from htParams, falling back to 0 when the table or key
                ' cannot supply an integer.
                iDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)

            Catch ex As Exception
                iDebug = 0
            End Try

            pUtils = ApConfigWork.apProgMgr.pUtils

            ' Workspaces not passed in are opened once here and reused for every layer in the
            ' loop.
            If pRasterWKSLocal Is Nothing Then pRasterWKSLocal = pUtils.OpenRasterWorkspace(sRasterPathLocal)
            If pRasterWKSGlobal Is Nothing Then pRasterWKSGlobal = pUtils.OpenRasterWorkspace(sRasterPathGlobal)

            If pFeatureWKSLocal Is Nothing Then pFeatureWKSLocal = pUtils.OpenFeatureWorkspace(sFeaturePathLocal)
            If pFeatureWKSGlobal Is Nothing Then pFeatureWKSGlobal = pUtils.OpenFeatureWorkspace(sFeaturePathGlobal)

            For Each pALayer In cApLayers.Values
                ' Layers that already have a pLayer are left untouched, so repeated calls only
                ' fill the gaps.
                If IsNothing(pALayer.pLayer) Then
                    'try to find the layer in the Mxd first:
                    pLayer = pUtils.GetpLayerByDatasetName(pMap, pALayer.Name)
                    If pLayer Is Nothing Then
                        pLayer = pUtils.GetpLayerByDatasetName(pMap, pALayer.AliasName)
                    End If

                    If pLayer Is Nothing Then
                        'layer not in the mxd. Search in the TOC:
                        For i1 = 0 To pMap.LayerCount - 1
                            ApConfigWork.s = pMap.Layer(i1).Name
                            If Trim(UCase(ApConfigWork.s)) = Trim(UCase(pALayer.Name)) Or Trim(UCase(ApConfigWork.s)) = Trim(UCase(pALayer.AliasName)) Then
                                pLayer = pMap.Layer(i1)
                                Exit For
                            End If
                        Next
                    End If

                    ' Tries local data before global, and Name before AliasName in each. For
                    ' example, a raster missing locally under both names is then opened from the
                    ' global path.
                    If pLayer Is Nothing Then

                        'layer not in the mxd and not in the TOC : create this layer
                        If pALayer.LayerType = ApFramework.ApLayer.ApLayerType.eRasterLayer Then
                            'try to find the file in the Local data sources
                            pRDS = pUtils.OpenRasterDataset(Trim(pALayer.Name), sRasterPathLocal, pRasterWKSLocal)
                            If pRDS Is Nothing Then
                                pRDS = pUtils.OpenRasterDataset(Trim(pALayer.AliasName), sRasterPathLocal, pRasterWKSLocal)
                            End If

                            If pRDS Is Nothing Then
                                'try to find the file in the Global data sources
                                pRDS = pUtils.OpenRasterDataset(Trim(pALayer.Name), sRasterPathGlobal, pRasterWKSGlobal)
                            End If

                            If pRDS Is Nothing Then
                                pRDS = pUtils.OpenRasterDataset(Trim(pALayer.AliasName), sRasterPathGlobal, pRasterWKSGlobal)
                            End If

                            If Not pRDS Is Nothing Then
                                pRasterLayer = New RasterLayer
                                pRaster = pRDS.CreateDefaultRaster
                                pRasterLayer.CreateFromRaster(pRaster)
                                pLayer = CType(pRasterLayer, ILayer)
                                ' A new raster layer is named after the configured Name. A new
                                ' vector layer takes the feature class's alias instead.
                                pLayer.Name = pALayer.Name
                            Else
                                Write2Log("SetpLayer4ApLayers Raster: " & pALayer.Name & " - pLayer not found.")
                            End If

                        ElseIf pALayer.LayerType = ApFramework.ApLayer.ApLayerType.eVectorLayer Then
                            'try to find the file in the Local data sources
                            pFC = pUtils.OpenFeatureClass(pFeatureWKSLocal, Trim(pALayer.Name))
                            If pFC Is Nothing Then
                                pFC = pUtils.OpenFeatureClass(pFeatureWKSLocal, Trim(pALayer.AliasName))
                            End If

                            If pFC Is Nothing Then
                                'try to find the file in the Global data sources
                                pFC = pUtils.OpenFeatureClass(pFeatureWKSGlobal, Trim(pALayer.Name))
                            End If

                            If pFC Is Nothing Then
                                pFC = pUtils.OpenFeatureClass(pFeatureWKSGlobal, Trim(pALayer.AliasName))
                            End If

                            If Not pFC Is Nothing Then
                                pFeatureLayer = New FeatureLayer
                                pFeatureLayer.FeatureClass = pFC
                                pLayer = CType(pFeatureLayer, ILayer)
                                pLayer.Name = pFC.AliasName
                            Else
                                Write2Log("SetpLayer4ApLayers Vector: " & pALayer.Name & " - pLayer not found.")
                            End If
                        End If
                    End If

                    ' When nothing is found, pLayer stays Nothing and only a log line records it.
                    If Not pLayer Is Nothing Then
                        pALayer.pLayer = pLayer
                    End If
                End If
            Next

            SetpLayer4ApLayers = 0

        Catch ex As Exception
            Write2Log("SetpLayer4ApLayers:" & ex.ToString, True)
            SetpLayer4ApLayers = -1
        Finally
            ' Bit 1 of the ApDebug parameter enables the elapsed-time log measured from dTick.
            If (iDebug And 1) = 1 Then
                Write2Log("SetpLayer4ApLayers:", True, dTick)
            End If
        End Try

    End Function



#End Region


#End Region


End Class
