' Turns 3D line features into station-elevation profile rows and, separately, smooths drainage
' boundary polygons into Z-enabled boundary lines. StationElevationCharacterization walks the
' selected (or all) Line3D features. For each one it asks GetStnElvCollection for a
' station-to-elevation list and inserts one SETable row per vertex inside a geoprocessing edit
' session, optionally deleting that feature's earlier rows first. CalcWidthAreaPeri, with GetMax
' and GetMin, slices such a profile at a water elevation to get top width, area and wetted
' perimeter. DrainageBoundarySmoothing chains geoprocessing tools around
' GDBHelper.AccordionInterpolateZ and restores the geoprocessor's output settings on every exit.
Option Strict Off
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Windows.Forms.Application
Imports System.Data

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem.comDispatchWrapper
Partial Public Class ArcHydroOp

#Region "Station - Elevation Characteristic Computation"
    ''' <summary>
    ''' Returns a success text, a cancel text or the exception text, and puts the same text in
    ''' exMessage on cancel or failure. The three flags choose which station columns are written,
    ''' zFactor scales elevations, and useM takes stations from vertex M values instead of measured
    ''' distance along the line.
    ''' </summary>
    Public Shared Function StationElevationCharacterization(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                                         ByRef trackcancel As ITrackCancel, _
                                         ByRef messages As IGPMessages, _
                                         ByRef exMessage As String, _
                                         Optional isPct As Boolean = True, _
                                         Optional isFra As Boolean = True, _
                                         Optional isLen As Boolean = True, _
                                         Optional zFactor As Double = 1, _
                                         Optional useM As Boolean = True, _
                                         Optional overwrite As Boolean = False) As String

        Dim gpUtilities As IGPUtilities2 = Nothing
        Dim fCursor As IFeatureCursor = Nothing
        Dim ITableBufferCursor As ICursor = Nothing
        Dim iCounter As Long
        ' Filled ByRef by GetStnElvCollection with each feature's Z range after scaling.
        Dim dZMin As Double = Nothing
        Dim dZMax As Double = Nothing
        Dim IQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing

        Try
            gpUtilities = New GPUtilitiesClass

            Dim pApLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("Line3D")
            Dim pFLayer As IFeatureLayer = pApLayer.pLayer
            Dim pFeatureClass As IFeatureClass = pFLayer.FeatureClass
            Dim pFieldHydroID As ApFramework.ApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            '-----------------------------
            'pTable
            Dim pApLayerTBL As ApFramework.ApLayer = apLayers.GetApLayerByTagName("SETable")
            ' SETable receives the profile rows; its field indexes are resolved once here by name
            ' and reused for every insert.
            Dim pTable As ITable = pApLayerTBL.pTable
            Dim pTBLFieldFEATUREID As ApFramework.ApField = pApLayerTBL.Fields.GetApFieldByTagName("FEATUREID")
            Dim pTBLFieldELEVATION As ApFramework.ApField = pApLayerTBL.Fields.GetApFieldByTagName("ELEVATION")
            Dim pTBLFieldSTATIONMPCT As ApFramework.ApField = pApLayerTBL.Fields.GetApFieldByTagName("STATIONMPCT")
            Dim pTBLFieldSTATIONMFRA As ApFramework.ApField = pApLayerTBL.Fields.GetApFieldByTagName("STATIONMFRA")
            Dim pTBLFieldSTATIONMLEN As ApFramework.ApField = pApLayerTBL.Fields.GetApFieldByTagName("STATIONMLEN")

            Dim pTBLFieldFEATUREIDIndex As Integer = pTable.FindField(pTBLFieldFEATUREID.Name)
            Dim pTBLFieldELEVATIONIndex As Integer = pTable.FindField(pTBLFieldELEVATION.Name)
            Dim pTBLFieldSTATIONMPCTIndex As Integer = pTable.FindField(pTBLFieldSTATIONMPCT.Name)
            Dim pTBLFieldSTATIONMFRAIndex As Integer = pTable.FindField(pTBLFieldSTATIONMFRA.Name)
            Dim pTBLFieldSTATIONMLENIndex As Integer = pTable.FindField(pTBLFieldSTATIONMLEN.Name)

            '-------------------------------
            'Get FeatureClass Field Index

            Dim pFClassFieldHydroIDIndex As Integer = pFeatureClass.FindField(pFieldHydroID.Name)
            ' The layer's interactive selection limits the work. An empty selection falls back to
            ' an ID set of every feature in the class, so one selection set drives the delete
            ' list, the count and the insert pass.
            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(pFLayer, IFeatureSelection).SelectionSet
            If pSelectionSet.Count = 0 Then
                'Use the entire dataset if no selection
                pSelectionSet = pFeatureClass.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            pSelectionSet.Search(Nothing, False, fCursor)
            Dim sFeatureOIDs As String = ""
            Dim pFeature As IFeature = fCursor.NextFeature
            While Not pFeature Is Nothing
                If sFeatureOIDs = "" Then
                    ' Builds an SQL list of HydroID values; for example, HydroIDs 5 and 7 give
                    ' "(5,7)". Values are joined unquoted, so the where clause below treats them
                    ' as numbers. With no features the string stays empty and becomes ")" after
                    ' the loop.
                    sFeatureOIDs = "(" & pFeature.Value(pFClassFieldHydroIDIndex)
                Else
                    sFeatureOIDs &= "," & pFeature.Value(pFClassFieldHydroIDIndex)
                End If
                pFeature = fCursor.NextFeature()
            End While
            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            sFeatureOIDs = sFeatureOIDs & ")"
            ' Only when overwriting and at least one feature was found are existing rows whose
            ' FEATUREID is in the list removed, so a feature is not profiled twice. A failing
            ' delete returns at once with the exception text, before any edit session is opened.
            If overwrite AndAlso sFeatureOIDs <> ")" Then
                '------------------------------------------------------------------
                IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                IQueryFilter.WhereClause = pTBLFieldFEATUREID.Name & " in " & sFeatureOIDs
                Try
                    If pTable.RowCount(IQueryFilter) > 0 Then
                        pTable.DeleteSearchedRows(IQueryFilter)
                    End If
                Catch ex As Exception
                    exMessage = ex.ToString
                    Return exMessage
                End Try
                If Not IQueryFilter Is Nothing Then
                    Marshal.ReleaseComObject(IQueryFilter)
                    IQueryFilter = Nothing
                End If
                '------------------------------------------------------------------
            End If

            pSelectionSet.Search(Nothing, False, fCursor)
            ' The feature count sizes the progressor range below.
            Dim iCount As Long = pSelectionSet.Count

            Try
                If Not trackcancel Is Nothing Then
                    ' The cancel tracker doubles as a step progressor when it implements
                    ' IStepProgressor; a failing cast is swallowed and progress display is simply
                    ' skipped.
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch e As Exception
            End Try
            If Not pStepProgressor Is Nothing Then
                ' Initialize the stepprogressor
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = iCount * 2
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Calculating Station-Elevation characteristics for line features..."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Calculating Station-Elevation characteristics for line features...")
            End If
            ' Table edits go through an edit session opened by the GP utilities; success and
            ' cancel close it with False, the exception path with True.
            gpUtilities.SetupEditSession(pTable)

            ' Buffered insert cursor with one row buffer reused for every inserted row, so only
            ' the columns assigned below change between inserts.
            ITableBufferCursor = pTable.Insert(True)
            Dim pTableRowBuffer As IRowBuffer = pTable.CreateRowBuffer()

            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            pSelectionSet.Search(Nothing, False, fCursor)
            iCounter = 0
            Dim pRow As IFeature = fCursor.NextFeature()
            While Not pRow Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked once per feature, before that feature's rows are
                    ' written; rows already inserted for earlier features are left to the edit
                    ' session close.
                    If (Not trackcancel.Continue()) Then
                        exMessage = "Operation cancelled by the user!"
                        gpUtilities.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If
                Dim pCol As ApFramework.dCollection = New ApFramework.dCollection()
                Dim pCurve As ICurve
                Dim dElev, dStn As Double
                ' Features with empty geometry produce no rows but still count toward the flush
                ' counter and the progressor.
                If Not pRow.Shape.IsEmpty Then
                    pCurve = pRow.ShapeCopy
                    Dim dLen As Double = pCurve.Length
                    ' Each key of the returned collection is a station and its value the scaled
                    ' elevation at that vertex.
                    pCol = GetStnElvCollection(pCurve, dZMin, dZMax, zFactor, useM)

                    For Each sKey As String In pCol.ReturnKeys
                        dElev = pCol.GetValue(sKey)
                        dStn = sKey
                        ' FEATUREID links each profile row back to the line's HydroID, the same
                        ' value the overwrite delete matches.
                        pTableRowBuffer.Value(pTBLFieldFEATUREIDIndex) = pRow.Value(pFClassFieldHydroIDIndex)
                        pTableRowBuffer.Value(pTBLFieldELEVATIONIndex) = dElev
                        If isLen Then pTableRowBuffer.Value(pTBLFieldSTATIONMLENIndex) = dStn
                        ' Percent and fraction are relative to the curve length; for example,
                        ' station 250 on a 1000-unit line gives 250 in STATIONMLEN, 25 in
                        ' STATIONMPCT and 0.25 in STATIONMFRA.
                        If isPct Then pTableRowBuffer.Value(pTBLFieldSTATIONMPCTIndex) = (dStn / dLen) * 100
                        If isFra Then pTableRowBuffer.Value(pTBLFieldSTATIONMFRAIndex) = (dStn / dLen)
                        ITableBufferCursor.InsertRow(pTableRowBuffer)
                        ITableBufferCursor.Flush()
                    Next
                End If

                'Flush every 2500 rows
                iCounter = iCounter + 1
                ' Counts features, not rows, and pushes buffered inserts to the table every 2500
                ' features.
                If iCounter = 2500 Then
                    ITableBufferCursor.Flush()
                    iCounter = 0
                End If
                If pStepProgressor Is Nothing = False Then pStepProgressor.Step()
                pRow = fCursor.NextFeature()
            End While
            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            'Release Edit Session
            gpUtilities.CleanupEditSession(False)

            Return "Line Station characterization computed successfully!"
        Catch ex As Exception
            ' Any exception ends the edit session with True and returns the full exception text.
            If Not gpUtilities Is Nothing Then
                gpUtilities.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            Return ex.ToString()
        Finally
            If Not fCursor Is Nothing Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            ' The insert cursor is flushed once more before release, so buffered rows reach the
            ' table on every exit path.
            If Not ITableBufferCursor Is Nothing Then
                ITableBufferCursor.Flush()
                Marshal.ReleaseComObject(ITableBufferCursor)
                ITableBufferCursor = Nothing
            End If
            If Not IQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(IQueryFilter)
                IQueryFilter = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the profile of one line. For each vertex in order, it stores the vertex's Z times
    ''' ZFactor, keyed by its station: the vertex M value when useM is set, otherwise its distance
    ''' along the curve from the start. dZMin and dZMax receive the Z range, and any error returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetStnElvCollection(ByVal pGeom3D As IGeometry, ByRef dZMin As Double, ByRef dZMax As Double, Optional ZFactor As Double = 1, Optional useM As Boolean = False) As ApFramework.dCollection
        On Error GoTo ErrHandler
        Dim pCol As New ApFramework.dCollection
        Dim pPtColl3D As IPointCollection = pGeom3D
        Dim dZArray(pPtColl3D.PointCount) As Double
        Dim dX(pPtColl3D.PointCount) As Double
        Dim dY(pPtColl3D.PointCount) As Double
        Dim dZ As Double
        Dim dStn As Double
        Dim pCurve As ICurve = pGeom3D
        For i As Integer = 0 To pPtColl3D.PointCount - 1
            dStn = 0
            dZ = 0
            dZ = pPtColl3D.Point(i).Z
            ' The first vertex seeds both bounds, and each later vertex can lower the minimum or
            ' raise the maximum.
            If i = 0 Then
                dZMin = dZ
                dZMax = dZ
            Else
                If dZ < dZMin Then
                    dZMin = dZ
                ElseIf dZ > dZMax Then
                    dZMax = dZ
                End If
            End If
            Dim lPt As IPoint = pPtColl3D.Point(i)
            If useM Then
                pCol.Add((dZ * ZFactor), lPt.M)
            Else
                Dim dPointDist As Double
                Dim hitPt As IPoint = New ESRI.ArcGIS.Geometry.Point
                Dim dDistBW As Double
                Dim bRightSide As Boolean
                ' With asRatio False and no extension, dPointDist is the distance along the curve
                ' from its start to where the vertex projects.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, lPt, False, hitPt, dPointDist, dDistBW, bRightSide)

                ' A later vertex that projects to distance 0, such as the closing vertex of a line
                ' that ends where it starts, is given the full curve length so it lands at the end
                ' of the profile instead of sharing the first station.
                If dPointDist = 0 And i > 0 Then
                    dPointDist = pCurve.Length
                End If
                pCol.Add((dZ * ZFactor), dPointDist)
            End If

        Next

        ' Scaling after the loop keeps comparisons in raw Z; for example, a raw range of 10 to 40
        ' with ZFactor 0.3048 yields 3.048 and 12.192.
        dZMin = (dZMin * ZFactor)
        dZMax = (dZMax * ZFactor)
        Return pCol
ErrHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Slices a station-elevation profile at dSlcElev and returns a one-based Collection holding
    ''' top width, flow area and wetted perimeter in that order, or Nothing on error. Consecutive
    ''' vertices are joined by straight segments, and bBottom lets flat segments lying exactly at
    ''' the slice count toward width and perimeter. Example: points (0,10), (10,0), (20,10) sliced
    ''' at 5 give width 10, area 25 and perimeter about 14.14.
    ''' </summary>
    Private Shared Function CalcWidthAreaPeri(ByVal dSlcElev As Double, ByVal pCol As ApFramework.dCollection, _
                                       Optional ByVal bBottom As Boolean = False) As Collection
        On Error GoTo ErrHandler
        Dim pColout As New Collection
        Dim sKey As Object
        Dim sStationKey As String
        Dim sTopKey, sBottomKey As Double
        Dim dStn1, dElev1 As Double
        Dim dStn2, dElev2 As Double
        Dim dWidth, dArea As Double
        Dim dTopWidth As Double
        Dim dTemp, dTemp2 As Double
        Dim dPeri As Double
        Dim i As Integer

        dArea = 0
        dTopWidth = 0
        dPeri = 0
        i = 0
        dElev1 = 0
        dElev2 = 0
        dStn1 = 0
        dStn2 = 0

        For Each sKey In pCol.ReturnKeys
            i = i + 1
            If i = 1 Then
                sStationKey = sKey
                dElev1 = pCol.GetValue(sStationKey)
                dStn1 = sStationKey
                ' A first vertex below the slice adds a vertical wall from it up to the slice to
                ' the perimeter; the check after the loop does the same for the last vertex.
                If dElev1 < dSlcElev Then dPeri = dSlcElev - dElev1
            End If

            If i >= 2 Then
                sStationKey = sKey
                dElev2 = pCol.GetValue(sStationKey)
                dStn2 = sStationKey
                sTopKey = GetMax(dElev1, dElev2)
                sBottomKey = GetMin(dElev1, dElev2)

                ' For a segment fully under water, the area is the trapezoid of the two depths;
                ' for example, depths 2 and 12 over width 10 give 70.
                If dSlcElev > sTopKey Then
                    dTemp2 = dSlcElev - dElev2
                    dTemp = dSlcElev - dElev1

                    dWidth = dStn2 - dStn1

                    dArea = dArea + (0.5 * (dTemp2 + dTemp) * dWidth)
                    dTopWidth = dTopWidth + dWidth
                    dPeri = dPeri + Math.Pow(dWidth ^ 2 + (dElev2 - dElev1) ^ 2, 0.5)

                ElseIf dSlcElev < sTopKey Then
                    ' For a segment crossing the slice, only the wet triangle counts, its width
                    ' being the segment's span scaled by depth over rise; for example, span 10,
                    ' rise 10 and depth 5 give width 5 and area 12.5. A segment entirely above the
                    ' slice adds nothing.
                    If dSlcElev >= sBottomKey Then
                        dTemp = dSlcElev - sBottomKey
                        dWidth = dTemp * ((dStn2 - dStn1) / (sTopKey - sBottomKey))

                        dArea = dArea + (0.5 * dTemp * dWidth)

                        dTopWidth = dTopWidth + dWidth
                        dPeri = dPeri + Math.Pow(dWidth ^ 2 + dTemp ^ 2, 0.5)

                    End If
                ElseIf dSlcElev = sTopKey Then
                    ' When the higher end of a sloped segment touches the slice exactly, the whole
                    ' span is one wet triangle.
                    If sTopKey > sBottomKey Then
                        dTemp = dSlcElev - sBottomKey
                        dWidth = dStn2 - dStn1
                        dArea = dArea + (0.5 * dTemp * dWidth)
                        dTopWidth = dTopWidth + dWidth
                        dPeri = dPeri + Math.Pow(dWidth ^ 2 + dTemp ^ 2, 0.5)
                    ElseIf bBottom Then
                        dTemp = 0
                        dWidth = dStn2 - dStn1
                        dTopWidth = dTopWidth + dWidth
                        dPeri = dPeri + Math.Pow(dWidth ^ 2 + dTemp ^ 2, 0.5)
                    End If

                End If
                ' Shifts the pair window so the current vertex starts the next segment.
                dStn1 = dStn2
                dElev1 = dElev2
            End If
        Next

        ' dElev2 holds the last vertex elevation here, or 0 when the profile had fewer than two
        ' vertices.
        If dElev2 < dSlcElev Then
            dPeri = dPeri + (dSlcElev - dElev2)
        End If

        pColout.Add(dTopWidth)
        pColout.Add(dArea)
        pColout.Add(dPeri)
        Return pColout
ErrHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the larger of two doubles; equal values return the first.
    ''' </summary>
    Private Shared Function GetMax(ByVal d1 As Double, ByVal d2 As Double) As Double
        On Error GoTo ErrHandler
        If d1 > d2 Then
            Return d1
        ElseIf d2 > d1 Then
            Return d2
        ElseIf d1 = d2 Then
            Return d1
        End If
        Exit Function
ErrHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the smaller of two doubles; equal values return the first.
    ''' </summary>
    Private Shared Function GetMin(ByVal d1 As Double, ByVal d2 As Double) As Double
        On Error GoTo ErrHandler
        If d1 < d2 Then
            Return d1
        ElseIf d2 < d1 Then
            Return d2
        ElseIf d1 = d2 Then
            Return d1
        End If
        Exit Function
ErrHandler:
        Return Nothing
    End Function

#End Region

#Region "Drainage Boundary Smoothing"
    ''' <summary>
    ''' Writes smoothed lines to the DrainageBoundarySmooth path, interpolates their Z from the
    ''' source polygons by HydroID, and then moves HydroID into FEATUREID. Returns a success text, a
    ''' cancel text or the error text, which also goes to exMessage.
    ''' </summary>
    Public Shared Function DrainageBoundarySmoothing(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                                         ByVal smoothingAlgorithm As String, _
                                         ByVal smoothingTolerance As String, _
                                         ByRef trackcancel As ITrackCancel, _
                                         ByRef messages As IGPMessages, _
                                         ByRef exMessage As String) As String

        '-----------------------------------------------------
        'Applies Accordion Interpolation to a Drainage Boundary Feature Class
        '-----------------------------------------------------
        Dim gpProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = Nothing
        Dim addOutputToMapOldStatus As Boolean
        Dim overwriteOldStatus As Boolean
        Try
            Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass
            gpProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            ' The geoprocessor settings are saved here and restored in Finally, so outputs stay
            ' off the map and existing outputs are overwritten only while this runs.
            addOutputToMapOldStatus = gpProcessor.AddOutputsToMap
            overwriteOldStatus = gpProcessor.OverwriteOutput
            gpProcessor.AddOutputsToMap = False
            gpProcessor.OverwriteOutput = True

            'Get input drainage area feature class
            Dim pApLayerDA As ApFramework.ApLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
            Dim pFLayerDA As IFeatureLayer = pApLayerDA.pLayer
            Dim pFeatureClassDA As IFeatureClass = pFLayerDA.FeatureClass
            ' Refreshes the ApField indexes against the actual feature class before its fields are
            ' used.
            pApLayerDA.Fields.UpdateFieldsIndex(pFeatureClassDA)

            'define selection set to be converted
            Dim selectionSet As ISelectionSet = CType(pFLayerDA, IFeatureSelection).SelectionSet
            If selectionSet.Count = 0 Then
                'Use the entire dataset if no selection
                pFeatureClassDA.Select(Nothing, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If

            Dim pApLayerDrainageBoundarySmooth As ApFramework.ApLayer
            Dim pCatFieldHydroID As ApFramework.ApField = pApLayerDA.Fields.GetApFieldByTagName("HYDROID")

            pApLayerDrainageBoundarySmooth = apLayers.GetApLayerByTagName("DrainageBoundarySmooth")
            Dim pCatFieldFEATUREID As ApFramework.ApField = pApLayerDrainageBoundarySmooth.Fields.GetApFieldByTagName("FEATUREID")

            '----------------------
            'Smooth the boundary drainage area polygon to boundary lines
            '----------------------
            Dim inWorkspaceObject As IWorkspace = CType(pFeatureClassDA, IDataset).Workspace
            Dim pLineFCSmth As IFeatureClass
            Dim pVariantArray As IVariantArray
            Dim gpResult As IGeoProcessorResult

            Dim bTEMPgeoDB As Boolean = False
            Dim smpTempRasterWS As String
            Dim smpTempNameGDB As String
            Dim smpTempWorkGDB As String

            ' When the source lives in a file geodatabase, its features are first copied to
            ' "<layer name>copy" in a uniquely named AHSmooth geodatabase under the temporary
            ' raster workspace. That copy becomes the smoothing input; other workspaces feed the
            ' layer directly.
            If inWorkspaceObject.PathName.ToLower.EndsWith(".gdb") Then
                bTEMPgeoDB = True
                Dim pApUtils As New ApFramework.ApUtilsGen
                smpTempRasterWS = RasterHelper.GetTempRasterWorkspace("")
                smpTempNameGDB = "AHSmooth"
                smpTempNameGDB = ApConfig.GetUniqueDirName(smpTempRasterWS, smpTempNameGDB, smpTempWorkGDB, ".gdb", False, 10000)
                Dim tempWSO As ESRI.ArcGIS.Geodatabase.IWorkspace = pApUtils.Try2OpenOrCreateFileGDB(smpTempRasterWS, smpTempNameGDB, 0, False, Nothing, True)
                smpTempWorkGDB = tempWSO.PathName
                ' A trailing backslash lets the feature class name be appended straight to the
                ' geodatabase path.
                If Not smpTempWorkGDB.EndsWith("\") Then
                    smpTempWorkGDB &= "\"
                End If
                pVariantArray = New VarArrayClass
                pVariantArray.Add(pFLayerDA)
                pVariantArray.Add(smpTempWorkGDB & pApLayerDA.Name & "copy")
                gpProcessor.Execute("CopyFeatures_management", pVariantArray, trackcancel)
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Creating boundary line features from drainage area features")
            End If

            pVariantArray = New VarArrayClass
            If bTEMPgeoDB = False Then
                pVariantArray.Add(pFLayerDA)
            Else
                pVariantArray.Add(smpTempWorkGDB & pApLayerDA.Name & "copy")
            End If
            pVariantArray.Add(pApLayerDrainageBoundarySmooth.FullDataPathFC)
            pVariantArray.Add(smoothingAlgorithm)
            pVariantArray.Add(smoothingTolerance)
            ' SmoothLine takes the input, the output path, the algorithm and the tolerance, in
            ' that order, as the strings the caller passed.
            gpResult = gpProcessor.Execute("SmoothLine_management", pVariantArray, trackcancel)

            'The resulting feature class
            pLineFCSmth = gpUtilities.OpenFeatureClassFromString(pApLayerDrainageBoundarySmooth.FullDataPathFC)

            ' Adds a LONG FEATUREID field to the smoothed output; any message it leaves in
            ' exMessage is replaced by the severity check below.
            GDBHelper.AddFieldToObjectClass(pApLayerDrainageBoundarySmooth.FullDataPathFC, pCatFieldFEATUREID.Name, _
                                            "LONG", exMessage, False)

            'Check the outcomes of the tool and if successful continue with the execution
            If gpResult.MaxSeverity < 2 Then
                exMessage = ""
            Else
                ' A maximum severity of 2 or more means the tool reported an error, so its
                ' messages are returned and passed on as an error.
                exMessage = GDBHelper.ReturnGPMessages(gpResult)
                If Not messages Is Nothing Then messages.AddError(2, exMessage)
                Return exMessage
            End If

            '--------------------------------------------------------------------------
            If Not trackcancel Is Nothing Then
                If (Not trackcancel.Continue()) Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If
            ' Matches smoothed lines to source polygons on the HydroID field name in both classes;
            ' failure shows only as a non-empty exMessage, checked next.
            GDBHelper.AccordionInterpolateZ(pFeatureClassDA, pLineFCSmth, pCatFieldHydroID.Name, pCatFieldHydroID.Name, trackcancel, exMessage)

            If exMessage <> "" Then
                If Not messages Is Nothing Then messages.AddError(2, exMessage)
                Return exMessage
            End If

            '_________________________________________________________________________
            pVariantArray = New VarArrayClass
            pVariantArray.Add(pApLayerDrainageBoundarySmooth.FullDataPathFC)
            pVariantArray.Add(pCatFieldFEATUREID.Name)
            ' The Python expression copies each line's HydroID into FEATUREID, after which HydroID
            ' and the IsIncluded and IsDone fields are dropped from the output.
            pVariantArray.Add("!" & pCatFieldHydroID.Name & "!")
            pVariantArray.Add("PYTHON")
            gpProcessor.Execute("CalculateField_management", pVariantArray, trackcancel)

            pVariantArray = New VarArrayClass
            pVariantArray.Add(pApLayerDrainageBoundarySmooth.FullDataPathFC)
            ' Field names are joined with semicolons, the list form DeleteField accepts.
            pVariantArray.Add(pCatFieldHydroID.Name & ";IsIncluded;IsDone")
            gpProcessor.Execute("DeleteField_management", pVariantArray, trackcancel)

            Return "Drainage Boundary Smoothing completed successfully!"

        Catch ex As Exception
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' Restores the saved geoprocessor flags on every exit path.
            If Not gpProcessor Is Nothing Then
                gpProcessor.AddOutputsToMap = addOutputToMapOldStatus
                gpProcessor.OverwriteOutput = overwriteOldStatus
            End If
            ' Pumps pending UI messages and forces a collection with finalizers, so COM references
            ' left by the geoprocessing run are let go.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Function

#End Region

End Class
