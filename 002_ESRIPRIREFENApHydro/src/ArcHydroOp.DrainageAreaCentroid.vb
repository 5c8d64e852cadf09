' Rebuilds centroid points for the drainage areas selected in the DrainageArea layer and writes
' them to the Centroid layer. It first deletes every existing centroid whose DRAINID matches the
' HydroID of an area in drainageAreaGPValue, using temporary layer views, a join and an attribute
' selection run through the geoprocessor. It then opens an edit session and an insert cursor and
' computes one point per selected area, snapping the point to the area's boundary when the area
' centroid falls outside the polygon; the area's HydroID goes into the point's DRAINID field.
' Finally it runs the AssignHydroID tool on the centroid class and restores the geoprocessor
' settings it changed. The result is 0 on success, 20000 on cancel and 20003 on failure, with
' exMessage holding the error text.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

#Region "Class member variables"
#End Region


#Region "Delineation"


    ''' <summary>
    ''' apLayers must resolve the tags "DrainageArea" and "Centroid". drainageAreaGPValue is handed
    ''' to MakeFeatureLayer as the drainage-area input for the deletion step. trackcancel may be
    ''' Nothing, which turns off both cancellation and progress reporting. On the success path the
    ''' function never assigns a result, so it returns the Integer default of 0.
    ''' </summary>
    Public Shared Function DrainageAreaCentroid(ByVal apLayers As ApLayers, ByVal drainageAreaGPValue As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
        Dim gpUtilities As IGPUtilities2
        Dim centroidFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim geometriesCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim selectedGeometriesCount As Long
        Dim geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim geometryFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim featureID As Object
        Dim stepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing
        Dim parameters As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pbAddOutputsToMap As Boolean
        Dim pbOverwriteOutput As Boolean
        Dim centroidFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing

        Try
            ' initiate Geoprocessor
            gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            ' The caller's AddOutputsToMap and OverwriteOutput values are saved so the Finally
            ' block can put them back. OverwriteOutput is forced on so the fixed "_mainview" layer
            ' names can be recreated on every run.
            pbAddOutputsToMap = geoProcessor.AddOutputsToMap

            pbOverwriteOutput = geoProcessor.OverwriteOutput
            geoProcessor.AddOutputsToMap = False
            geoProcessor.OverwriteOutput = True

            ' input Drainage Areas layer
            Dim drainageAreasApLayer As ApLayer
            drainageAreasApLayer = apLayers.GetApLayerByTagName("DrainageArea")

            ' Drainage Areas layer is an input layer
            Dim drainageAreasFClass As IFeatureClass
            drainageAreasFClass = (DirectCast(drainageAreasApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)).FeatureClass

            Dim drainageAreasHydroIDField As ApField
            drainageAreasHydroIDField = drainageAreasApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim drainageAreasHydroIDFieldIndex As Integer
            ' The loop reads each area's HydroID through this index when it fills the centroid's
            ' DRAINID.
            drainageAreasHydroIDFieldIndex = drainageAreasFClass.FindField(drainageAreasHydroIDField.Name)

            'layer with Centroid is an output layer

            Dim centroidApLayer As ApLayer
            centroidApLayer = apLayers.GetApLayerByTagName("Centroid")

            Dim centroidFclass As IFeatureClass
            centroidFclass = (DirectCast(centroidApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)).FeatureClass

            ' Centroid
            Dim CentroidDrainageAreaIDField As ApField
            CentroidDrainageAreaIDField = centroidApLayer.Fields.GetApFieldByTagName("DRAINID")

            Dim CentroidDrainageAreaIDFieldIndex As Integer
            CentroidDrainageAreaIDFieldIndex = centroidFclass.FindField(CentroidDrainageAreaIDField.Name)

            ' Process: Delete existing Centroid features associated to the selected drainage areas.

            ' Select selected Drainage Areas
            Dim featureSelectionResult As String
            ' The cursor and count that this call fills drive the insert loop and the progressor
            ' further down. Any returned text is treated as failure and ends the function with
            ' 20003.
            featureSelectionResult = GDBHelper.GetLayerSelection(DirectCast(drainageAreasApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer), geometriesCursor, selectedGeometriesCount, exMessage, selectionSet, False)

            If featureSelectionResult <> "" Then
                exMessage = "Could not get the selection set for " & drainageAreasApLayer.Name & "."
                DrainageAreaCentroid = 20003
                Exit Function
            End If

            ' An empty centroid class has nothing to match, so the whole join-select-delete
            ' sequence is skipped.
            If centroidFclass.FeatureCount(Nothing) > 0 Then
                If messages IsNot Nothing Then
                    messages.AddMessage("Deleting existing Centroid feature(s) associated to selected drainage areas...")
                End If
                ' feature layer from the centroids
                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.FullDataPathFC)
                parameters.Add(centroidApLayer.Name & "_mainview")
                geoProcessor.Execute("MakeFeatureLayer_management", parameters, Nothing)

                ' feature layer from the selected drainage areas
                geoProcessor.OverwriteOutput = True
                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(drainageAreaGPValue)
                parameters.Add(drainageAreasApLayer.Name & "_mainview")
                geoProcessor.Execute("MakeFeatureLayer_management", parameters, Nothing)

                ' The centroid view is joined on DRAINID = HydroID with KEEP_ALL. Centroids
                ' without a matching area keep null joined fields. For example, centroids with
                ' DRAINID 5, 7 and 9 joined to areas 5 and 9 give non-null joined HydroIDs only
                ' for 5 and 9.
                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.Name & "_mainview")
                parameters.Add(CentroidDrainageAreaIDField.Name) ' DRAINID of the centroid table as foreign key
                parameters.Add(drainageAreasApLayer.Name & "_mainview")
                parameters.Add(drainageAreasHydroIDField.Name) ' drainage area hydroid
                parameters.Add("KEEP_ALL")
                geoProcessor.Execute("AddJoin_Management", parameters, trackcancel)

                ' select all joined features

                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.Name & "_mainview")
                parameters.Add("NEW_SELECTION")
                ' The joined field has to be qualified as layerName.fieldName. The IS NOT NULL
                ' test selects exactly the centroids that matched a selected area.
                parameters.Add(drainageAreasApLayer.Name & "." & drainageAreasHydroIDField.Name & " IS NOT NULL")
                geoProcessor.Execute("SelectLayerByAttribute_management", parameters, trackcancel)


                ' remove join
                Try
                    parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                    parameters.Add(centroidApLayer.Name & "_mainview")
                    parameters.Add(drainageAreasApLayer.Name)
                    geoProcessor.Execute("RemoveJoin_management", parameters, Nothing)
                Catch ex As Exception

                End Try

                ' delete selected rows
                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.Name & "_mainview") ' selected features in the view only
                ' Only the selected rows are deleted, so centroids of areas outside the selection
                ' survive.
                geoProcessor.Execute("DeleteFeatures_Management", parameters, trackcancel)

                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.Name & "_mainview")

                ' Deleting the two temporary layers frees their names for the next run. The
                ' feature data behind them is untouched.
                geoProcessor.Execute("Delete_management", parameters, Nothing)

                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(drainageAreasApLayer.Name & "_mainview")
                geoProcessor.Execute("Delete_management", parameters, Nothing)
            End If

            ' start editing
            gpUtilities.SetupEditSession(centroidFclass)

            ' initialize stepped progressor
            Try
                ' The cast sits in its own Try because the trackcancel object may not implement
                ' IStepProgressor. In that case stepProgressor stays Nothing and the loop runs
                ' without progress updates.
                If trackcancel IsNot Nothing Then stepProgressor = DirectCast(trackcancel, ESRI.ArcGIS.esriSystem.IStepProgressor)
            Catch ex As Exception
            End Try

            ' A progress bar is shown only when more than one area is selected.
            If selectedGeometriesCount > 1 Then
                If stepProgressor IsNot Nothing Then
                    stepProgressor.MinRange = 0
                    stepProgressor.MaxRange = CInt(selectedGeometriesCount)
                    stepProgressor.StepValue = 1
                    stepProgressor.Message = "Generating Centroid..."
                    stepProgressor.Position = 0
                    stepProgressor.Show()
                End If
            End If


            Dim thecount As Long = 0


            ' A buffered insert cursor is used with a single feature buffer. Each pass overwrites
            ' the buffer's DRAINID and shape before InsertFeature, so no old values carry over.
            centroidFCursor = centroidFclass.Insert(True)
            centroidFeatureBuffer = centroidFclass.CreateFeatureBuffer
            geometryFeature = geometriesCursor.NextFeature()

            Dim successfulEdits As Long

            While Not geometryFeature Is Nothing

                thecount = thecount + 1

                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        If stepProgressor IsNot Nothing Then stepProgressor.Hide()
                        gpUtilities.CleanupEditSession(True)
                        ' Cancel cleans up the edit session with True and returns 20000. The
                        ' Finally block still runs, restoring the flags and releasing the cursors.
                        Return 20000
                    End If
                End If

                featureID = geometryFeature.Value(drainageAreasHydroIDFieldIndex)

                Dim sourcePolygon As IPolygon
                sourcePolygon = geometryFeature.ShapeCopy
                Dim topoOp2 As ITopologicalOperator2
                ' ShapeCopy is used, so simplifying never changes the stored feature. Setting
                ' IsKnownSimple to False makes Simplify actually repair the geometry before the
                ' centroid is computed.
                topoOp2 = sourcePolygon
                topoOp2.IsKnownSimple = False
                topoOp2.Simplify()

                Dim resultPoint As IPoint
                ' The area centroid can lie outside the polygon itself, for example for a U-shaped
                ' or multipart area.
                resultPoint = DirectCast(sourcePolygon, IArea).Centroid

                ' When the centroid is outside the original shape, QueryPointAndDistance replaces
                ' it with the nearest point on the polygon's boundary. asRatio stays False, so the
                ' returned distances are in map units; they are not used afterwards.
                If DirectCast(geometryFeature.ShapeCopy, IRelationalOperator).Disjoint(resultPoint) Then
                    Dim resultPointOnBoundary As IPoint
                    resultPointOnBoundary = New PointClass()
                    Dim asRatio As Boolean
                    Dim distanceAlongCurve As Double
                    Dim distanceFromCurve As Double
                    Dim leftOrRight As Boolean
                    DirectCast(geometryFeature.ShapeCopy, ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, resultPoint, asRatio, resultPointOnBoundary, distanceAlongCurve, distanceFromCurve, leftOrRight)

                    resultPoint = resultPointOnBoundary

                End If

                ' Storing the area's HydroID in DRAINID is what the join in the deletion step
                ' matches on the next run.
                centroidFeatureBuffer.Value(CentroidDrainageAreaIDFieldIndex) = featureID
                centroidFeatureBuffer.Shape = resultPoint

                centroidFCursor.InsertFeature(centroidFeatureBuffer)
                successfulEdits = successfulEdits + 1
                ' Inserts are flushed every 5000 features. For 12000 areas, flushes happen after
                ' 5000 and 10000, and the remaining 2000 are written by the flush after the loop.
                If successfulEdits = 5000 Then
                    centroidFCursor.Flush()
                    successfulEdits = 0
                End If

                geometryFeature = geometriesCursor.NextFeature()

                If stepProgressor IsNot Nothing Then
                    stepProgressor.Step()
                    stepProgressor.Message = "Computing centroid " & thecount & ".. Hit Esc to Cancel"
                End If


            End While

            If centroidFCursor IsNot Nothing Then centroidFCursor.Flush()
            If stepProgressor IsNot Nothing Then stepProgressor.Hide()

            ' The success path passes False here, while the cancel and error paths pass True.
            gpUtilities.CleanupEditSession(False)


            ' Both cursors are released before the tool writes to the same feature class. Setting
            ' them to Nothing keeps the Finally block from releasing them a second time.
            If Not centroidFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(centroidFCursor)
                centroidFCursor = Nothing
            End If

            If Not geometriesCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(geometriesCursor)
                geometriesCursor = Nothing
            End If
            ' assign HydroID to the new centroids
            Try
                parameters = New ESRI.ArcGIS.esriSystem.VarArrayClass
                parameters.Add(centroidApLayer.FullDataPathFC)
                parameters.Add("OVERWRITE_NO") ' do not overwrite fields

                ' The tool runs over the whole centroid class, not just the new points.
                ' OVERWRITE_NO leaves existing values in place.
                geoProcessor.Execute("AssignHydroID_archydro", parameters, trackcancel)

            Catch ex As Exception
                exMessage = ex.Message
                ' This Return exits through the outer Finally, so settings and COM objects are
                ' still cleaned up.
                Return 20003
            End Try
        Catch ex As Exception
            ' The guard protects against a failure before gpUtilities was created.
            If gpUtilities IsNot Nothing Then gpUtilities.CleanupEditSession(True)
            exMessage = ex.Message

            Return 20003
        Finally
            ' The settings are restored whether the run succeeded, was cancelled or failed.
            If geoProcessor IsNot Nothing Then
                geoProcessor.AddOutputsToMap = pbAddOutputsToMap
                geoProcessor.OverwriteOutput = pbOverwriteOutput
            End If

            If Not geometriesCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(geometriesCursor)
                geometriesCursor = Nothing
            End If

            If Not centroidFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(centroidFCursor)
                centroidFCursor = Nothing
            End If

            ' The feature buffer is released only here, because the insert loop may still have
            ' been using it.
            If Not centroidFeatureBuffer Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(centroidFeatureBuffer)
                centroidFeatureBuffer = Nothing
            End If

        End Try

    End Function

#End Region


End Class
