' Builds the analysis line feature class from the stream lines, then reshapes it at the action
' points. CreateAnalysisLine copies the stream class to the analysis line layer's path. It makes
' sure the point class has ActionType, COMPSTATUS and DISTAWAY fields, then makes three passes
' over the points, chosen by ActionType. Trim cuts the nearest line at the point and deletes the
' rows whose ids GetUpstreamIds collects for it; Extend traces a cost path from the point over the
' flow direction grid and joins it to the lines it meets; Split cuts the nearest line in two. Each
' pass reads the output as the previous pass left it. After the passes, geoprocessing tools
' recompute node, HydroID and next-downstream attributes, and the Finally block restores the
' geoprocessor settings and ends the edit sessions.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Returns how many action points the three passes visited, counted whether or not each
    ''' succeeded. On an unexpected exception it returns that count negated. When the user cancels
    ''' it returns -755, -870 or -960, one code per pass. It returns 0 when the output class cannot
    ''' be opened. dSearchTol of 0 means a tolerance is derived from the data. nMaxLoops is only
    ''' passed on to GetUpstreamIds. Bit 2 of debugLevel turns on progress messages and bit 4 draws
    ''' graphics on the map.
    ''' </summary>
    Public Shared Function CreateAnalysisLine(ByRef cApLayers As ApLayers, _
                                              ByRef pTrackcancel As ITrackCancel, _
                                              ByRef messages As IGPMessages, _
                                              ByRef exMessage As String, _
                                              Optional ByVal dSearchTol As Double = 0, _
                                              Optional ByVal nMaxLoops As Integer = 5000, _
                                              Optional ByVal debugLevel As Integer = 0) As Integer
        ' nRet is returned only through the ConstructLineEnd label, so it keeps 0 or a cancel code
        ' when a GoTo jumps there. On a normal finish it is overwritten with numLines.
        Dim nRet As Integer = 0
        ' Counts points across all three passes, so the progress interval test and the "Processing
        ' n of m" text keep running from one pass to the next.
        Dim numLines As Integer = 0
        Dim pGPUtilities As IGPUtilities2
        Dim pGP As IGeoProcessor
        Dim bSAOut As Boolean
        Dim bOW As Boolean
        Dim pStepProgressor As IStepProgressor = Nothing

        Try
            Dim aUtils As ApUtilsGen = pApProgMgr.pUtils
            pGPUtilities = New GPUtilities
            pGP = New GeoProcessor

            ' The caller's AddOutputsToMap and OverwriteOutput values are saved here and put back
            ' in the outer Finally. Overwrite must be on so the CopyFeatures step can replace an
            ' existing analysis line class.
            bSAOut = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False
            bOW = pGP.OverwriteOutput
            pGP.OverwriteOutput = True

            ' A track-cancel object is used as a step progressor only if it also implements that
            ' interface. A failed cast is swallowed, so cancel checks still work without a
            ' progress bar.
            If Not pTrackcancel Is Nothing Then
                Try
                    pStepProgressor = pTrackcancel
                Catch
                End Try
            End If

            Dim pApLayer As ApLayer
            ' The analysis line layer is looked up here only for its name in the progress message.
            ' It is fetched again just before the output is created.
            pApLayer = cApLayers.GetApLayerByTagName(LN_AnalysisLine)

            Dim pApLayerXPoint As ApLayer
            pApLayerXPoint = cApLayers.GetApLayerByTagName(LN_ACTIONPOINT)
            Dim pFeatureClassXOrg As IFeatureClass
            pFeatureClassXOrg = CType(pApLayerXPoint.pLayer, IFeatureLayer).FeatureClass
            pApLayerXPoint.Fields.UpdateFieldsIndex(pFeatureClassXOrg)
            Dim nActionTypeFieldIndex As Integer
            ' An index of -1 means the point class has no ActionType column. The column is then
            ' added as a nullable SHORT, and every point is given the value 3 with a Python field
            ' calculation.
            If pApLayerXPoint.Fields.GetApFieldByTagName(FN_ActionType).index = -1 Then
                Try
                    Dim pVariantArray As IVariantArray = New VarArrayClass
                    pVariantArray.Add(pApLayerXPoint.FullDataPathFC)
                    pVariantArray.Add(FN_ActionType)
                    pVariantArray.Add("SHORT")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add(FN_ActionType)
                    pVariantArray.Add("NULLABLE")
                    pVariantArray.Add("")
                    pGP.Execute("AddField_management", pVariantArray, Nothing)
                    nActionTypeFieldIndex = pFeatureClassXOrg.Fields.FindField(FN_ActionType)
                Catch ex1 As Exception
                    If messages IsNot Nothing Then
                        messages.AddWarning("Failed to add ActionType field in " + pApLayerXPoint.FullDataPathFC + ".")
                    End If
                End Try
                ' nActionTypeFieldIndex is re-read from the class after AddField, so the
                ' calculation runs only when the new column can be found.
                If nActionTypeFieldIndex > -1 Then
                    Try
                        Dim cargv As IVariantArray = New VarArrayClass
                        cargv.Add(pApLayerXPoint.FullDataPathFC)
                        cargv.Add(FN_ActionType)
                        cargv.Add("3")
                        cargv.Add("PYTHON")
                        pGP.Execute("CalculateField_management", cargv, pTrackcancel)
                    Catch ximportfc As Exception
                        If messages IsNot Nothing Then
                            messages.AddWarning("Failed to update ActionType field on " + pApLayer.FullDataPathFC)
                        End If
                    End Try
                End If
            End If
            ' The point total sets the progressor scale. nPrevProgress is how many points pass
            ' between updates, and nTotalToProgress is the bar's maximum. For 2500 points CInt(25)
            ' gives an update every 25 points on a 100-step bar. For 500 points it gives every 50
            ' points on a 10-step bar. For 80 points it steps once per point up to 80.
            Dim nNumberOfPoints As Integer = pFeatureClassXOrg.FeatureCount(Nothing)
            Dim nPrevProgress As Integer = 1
            Dim nTotalToProgress As Integer = 100
            ' When there is no progressor, nPrevProgress stays 1, so cancellation is checked after
            ' every point.
            If pStepProgressor IsNot Nothing Then
                If nNumberOfPoints > 1000 Then
                    nPrevProgress = CInt(nNumberOfPoints / 100)
                    nTotalToProgress = 100
                ElseIf nNumberOfPoints > 100 Then
                    nPrevProgress = CInt(nNumberOfPoints / 10)
                    nTotalToProgress = 10
                Else
                    nTotalToProgress = nNumberOfPoints
                    nPrevProgress = 1
                End If
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = nTotalToProgress
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Create Analysis Line: " & pApLayer.Name & " by applying " & nNumberOfPoints & " control points."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If
            'check compstatus
            Dim nCompStatusFN As Integer = pFeatureClassXOrg.Fields.FindField(FN_COMPSTATUS)
            ' COMPSTATUS stores a per-point result code: 1 for success or a negative code naming
            ' the failure. Every later write to it is skipped when its index is still below 0.
            If nCompStatusFN < 0 Then
                Try
                    Dim pVariantArray As IVariantArray = New VarArrayClass
                    pVariantArray.Add(pApLayerXPoint.FullDataPathFC)
                    pVariantArray.Add(FN_COMPSTATUS)
                    pVariantArray.Add("SHORT")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add(FN_COMPSTATUS)
                    pVariantArray.Add("NULLABLE")
                    pVariantArray.Add("")
                    pGP.Execute("AddField_management", pVariantArray, Nothing)
                    nCompStatusFN = pFeatureClassXOrg.Fields.FindField(FN_COMPSTATUS)
                Catch
                    If messages IsNot Nothing Then
                        messages.AddWarning("Failed to add COMPSTATUS field in " + pApLayerXPoint.FullDataPathFC + ".")
                    End If
                End Try
            End If
            'check DistAway
            Dim nDistAwayFN As Integer = pFeatureClassXOrg.Fields.FindField(FN_DISTAWAY)
            ' DISTAWAY receives the upstreamLength that SplitPolylineAtPoint reports. It is
            ' written only for Trim and Split points that end with status 1.
            If nDistAwayFN < 0 Then
                Try
                    Dim pVariantArray As IVariantArray = New VarArrayClass
                    pVariantArray.Add(pApLayerXPoint.FullDataPathFC)
                    pVariantArray.Add(FN_DISTAWAY)
                    pVariantArray.Add("DOUBLE")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add(FN_DISTAWAY)
                    pVariantArray.Add("NULLABLE")
                    pVariantArray.Add("")
                    pGP.Execute("AddField_management", pVariantArray, Nothing)
                    nDistAwayFN = pFeatureClassXOrg.Fields.FindField(FN_DISTAWAY)
                Catch
                    If messages IsNot Nothing Then
                        messages.AddWarning("Failed to add DISTAWAY field in " + pApLayerXPoint.FullDataPathFC + ".")
                    End If
                End Try
            End If
            ' An edit session on the point class is needed only because each pass stores
            ' COMPSTATUS, and later DISTAWAY, back into the points.
            If nCompStatusFN >= 0 Then
                pGPUtilities.SetupEditSession(pFeatureClassXOrg)
            End If

            ' The flow direction grid is optional. Without it, Extend points fail with status
            ' -899, and the search tolerance fallback cannot use a cell size.
            Dim oFlowDirGrid As IRaster = Nothing
            Dim cellSize As Double
            pApLayerXPoint = cApLayers.GetApLayerByTagName(LN_FLOWDIRGRID)
            If pApLayerXPoint IsNot Nothing Then
                Dim pRasterLayer As IRasterLayer = pApLayerXPoint.pLayer
                If pRasterLayer IsNot Nothing Then
                    oFlowDirGrid = pRasterLayer.Raster
                End If
            End If
            Dim pStreamFC As IFeatureClass
            pApLayerXPoint = cApLayers.GetApLayerByTagName(LN_STREAM)
            If pApLayerXPoint IsNot Nothing Then
                pStreamFC = CType(pApLayerXPoint.pLayer, IFeatureLayer).FeatureClass
            End If
            ' AddOutputsToMap is turned on only around CopyFeatures, so the new analysis line
            ' class appears in the map. It is turned off again before any later tool runs.
            pGP.AddOutputsToMap = True
            pApLayer = cApLayers.GetApLayerByTagName(LN_AnalysisLine)
            Dim pVarArray = New VarArrayClass
            pVarArray.Add(pStreamFC)
            pVarArray.Add(pApLayer.FullDataPathFC)
            pGP.Execute("CopyFeatures_management", pVarArray, pTrackcancel)
            Dim pFeatureClass As IFeatureClass
            ' The copied class is reopened from its path because the geoprocessor call returns no
            ' object. All edits below work on this reopened class, not on the stream class.
            pFeatureClass = TryToOpenFeatureClassFromString(pApLayer.FullDataPathFC, pGPUtilities)
            pGP.AddOutputsToMap = False

            ' Jumping to ConstructLineEnd from inside the Try still runs the outer Finally. The
            ' geoprocessor settings are therefore restored, and the function returns 0.
            If pFeatureClass Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddError(-547, "Failled to create/open output feature class.")
                End If
                GoTo ConstructLineEnd
            End If

            ' OMITUP is optional in the output. An index of -1 makes the Split pass skip resetting
            ' it.
            Dim nOmitUpFN As Integer = pFeatureClass.Fields.FindField(FN_OMITUP)
            ' FEATUREID links each line back to a source. Copied stream lines get their own
            ' HYDROID, and each Extend path gets the OID of the point that produced it.
            Dim nFeatureIDFN As Integer = pFeatureClass.Fields.FindField("FEATUREID")
            If nFeatureIDFN < 0 Then
                Try
                    Dim pVariantArray As IVariantArray = New VarArrayClass
                    pVariantArray.Add(pFeatureClass)
                    pVariantArray.Add("FEATUREID")
                    pVariantArray.Add("LONG")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add("")
                    pVariantArray.Add("FEATUREID")
                    pVariantArray.Add("NULLABLE")
                    pVariantArray.Add("")
                    pGP.Execute("AddField_management", pVariantArray, Nothing)
                    nFeatureIDFN = pFeatureClass.Fields.FindField("FEATUREID")
                Catch
                    If messages IsNot Nothing Then
                        messages.AddWarning("Failed to add FEATUREID field in " + pApLayer.FullDataPathFC + ".")
                    End If
                End Try
            End If
            ' The Python expression !HYDROID! copies each row's HYDROID into FEATUREID. This runs
            ' before any pass changes the geometry, so split pieces later inherit the original id
            ' through CopyAttributes.
            If nFeatureIDFN >= 0 Then
                Try
                    Dim pVariantArray As IVariantArray = New VarArrayClass
                    pVariantArray.Add(pFeatureClass)
                    pVariantArray.Add("FEATUREID")
                    pVariantArray.Add("!HYDROID!")
                    pVariantArray.Add("PYTHON")
                    pGP.Execute("CalculateField_management", pVariantArray, pTrackcancel)
                Catch
                    If messages IsNot Nothing Then
                        messages.AddWarning("Failed to update FeatureID field on " + pApLayer.FullDataPathFC)
                    End If
                End Try
            End If
            ' This edit session covers every Store, CreateFeature and DeleteSearchedRows on the
            ' output in the three passes. CleanupEditSession in the outer Finally closes it.
            pGPUtilities.SetupEditSession(pFeatureClass)

            If Not oFlowDirGrid Is Nothing Then
                cellSize = GetCellSize(oFlowDirGrid)
            End If

            ' A tolerance of 0 means derive one. The first choice is 10 times the point
            ' class XY tolerance, so 0.01 gives 0.1. If that tolerance isn't positive, half
            ' the flow direction cell size is used, so 30 gives 15. With no grid either, 0.5
            ' is used.
            If dSearchTol = 0 Then
                Dim errMsg As String = Nothing
                Dim GeodatabaseXYTol As Double
                GeodatabaseXYTol = GDBHelper.ReturnXYTolerance(CType(pFeatureClassXOrg, IGeoDataset), errMsg)
                If GeodatabaseXYTol > 0 Then
                    dSearchTol = 10.0# * GeodatabaseXYTol
                Else
                    If cellSize > 0 Then
                        dSearchTol = cellSize / 2
                    Else
                        dSearchTol = 0.5
                    End If
                End If
            End If

            Dim values As System.Array
            Dim names As System.Array
            ApConfigBasic.EnumsGet(GetType(XPointActionType), names, values)

            ' These two ApField objects only carry a name and an index into the output class. The
            ' Trim pass uses them to read HYDROID from the chosen line and to let GetUpstreamIds
            ' follow NEXTDOWNID.
            Dim pOIDField As New ApField
            pOIDField.Name = "HYDROID"
            pOIDField.FieldType = esriFieldType.esriFieldTypeInteger
            Dim pNextDownId As New ApField
            pNextDownId.Name = FN_NEXTDOWNID
            pNextDownId.FieldType = esriFieldType.esriFieldTypeInteger

            pOIDField.index = pFeatureClass.Fields.FindField(pOIDField.Name)
            pNextDownId.index = pFeatureClass.Fields.FindField(pNextDownId.Name)
            Dim pFeatureXCursor As IFeatureCursor
            Dim pFeatureCursor As IFeatureCursor
            Dim pFeature As IFeature
            Dim pFeatureX As IFeature
            Dim pSFilter As ISpatialFilter
            Dim pQFilter As IQueryFilter
            Dim pInPoint As IPoint
            Dim pLine As IPolyline
            Dim pLine1 As IPolyline
            Dim pLine2 As IPolyline
            Dim oidUp As Integer
            Dim newReturnStatus As Integer
            Dim isZAware As Boolean
            Dim aType As Integer

            Dim strHelp As String = ""
            Dim aGeometry As IGeometry
            Dim cRowsIds As List(Of Integer)

            Dim pInFeature As IFeature
            Dim pRiverPoint As IPoint
            Dim pFeatureBuffer As IFeature

            Dim pStreamLine As IPolyline
            Dim upstreamLength As Double

            ' Trim pass: each point whose ACTIONTYPE equals the Trim enum value is matched to one
            ' analysis line. That line keeps only the part left by the split. The rows whose ids
            ' GetUpstreamIds collects are deleted.
            Try
                If (debugLevel And 2) = 2 AndAlso messages IsNot Nothing Then messages.AddMessage("Processing XPoint(s) with ActionType Trim...")
                cRowsIds = New List(Of Integer)
                aType = ApConfig.XPointActionType.Trim
                pQFilter = New QueryFilterClass With {.WhereClause = "ACTIONTYPE=" + aType.ToString}
                pFeatureCursor = pFeatureClassXOrg.Search(pQFilter, False)
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    numLines = numLines + 1
                    ' ShapeCopy gives a point that can be buffered and passed around without
                    ' touching the stored feature.
                    pInPoint = pFeature.ShapeCopy

                    cRowsIds = New List(Of Integer)
                    Dim strUpIDs As Text.StringBuilder = New Text.StringBuilder
                    Try
                        ' The point is grown into a circle of radius dSearchTol, so a point that
                        ' sits slightly off a line still intersects it. With a tolerance of 0.1
                        ' the point must lie within 0.1 map units of a line.
                        aGeometry = CType(pInPoint, ITopologicalOperator).Buffer(dSearchTol)
                        pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                        ' The geometry field name comes from the stream class, and the analysis
                        ' line class was copied from it. The count is taken first, so a miss can
                        ' be recorded as -719 without opening a cursor.
                        pSFilter.GeometryField = pStreamFC.ShapeFieldName
                        pSFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                        pSFilter.Geometry = aGeometry
                        Dim nFeatureCountFound As Integer = pFeatureClass.FeatureCount(pSFilter)
                        If nFeatureCountFound = 0 Then
                            newReturnStatus = -719
                        Else
                            pFeatureXCursor = pFeatureClass.Search(pSFilter, False)
                            pFeatureX = pFeatureXCursor.NextFeature()
                            ' When the buffer hits several lines, the nearest one is kept,
                            ' measured by QueryPointAndDistance without extending segments. With
                            ' distances 4.2 then 1.7, the second line wins. On equal distances the
                            ' first line found stays chosen. With exactly one hit, the first
                            ' cursor row is used as is.
                            If nFeatureCountFound > 1 Then
                                ' Get The ONE closes feat...
                                Dim tmpAlong As Double
                                Dim tmpDist As Double
                                Dim bRightSide As Boolean
                                Dim minSide As Double = Double.MaxValue
                                Dim pTempL As IPolyline
                                Dim pTempP As IPoint
                                Dim pFeat As IFeature
                                While Not pFeatureX Is Nothing
                                    pTempL = pFeatureX.ShapeCopy
                                    pTempP = New PointClass
                                    pTempL.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pInPoint, False, pTempP, tmpAlong, tmpDist, bRightSide)
                                    If tmpDist < minSide Then
                                        minSide = tmpDist
                                        pFeat = pFeatureX
                                    End If
                                    pFeatureX = pFeatureXCursor.NextFeature()
                                End While
                                pFeatureX = pFeat
                            End If

                            ' Begin to Process Line....
                            pLine = pFeatureX.Shape
                            ' The chosen line's HYDROID, not its object ID, is the starting value
                            ' handed to GetUpstreamIds.
                            oidUp = pFeatureX.Value(pOIDField.index)
                            isZAware = False
                            ' The Z awareness of the original line is remembered so that the piece
                            ' created by the split can be given the same setting before it is
                            ' stored back.
                            Dim pZA As IZAware = pLine
                            If Not pZA Is Nothing Then
                                If pZA.ZAware Then
                                    isZAware = True
                                End If
                            End If
                            'get the upstream lines
                            GetUpstreamIds(cRowsIds, oidUp, pFeatureClass, pOIDField, pNextDownId, nMaxLoops)
                            'delete the lines from cRowsIds from the AnalysisLine
                            If cRowsIds.Count > 0 Then
                                ' The collected ids are joined into one comma list and matched
                                ' against the OID field, so all the rows are removed in a single
                                ' DeleteSearchedRows call. For ids 12, 15 and 20 the clause reads
                                ' "<OID field> in (12,15,20)".
                                Dim pITable As ITable
                                pITable = pFeatureClass
                                pQFilter = New QueryFilterClass
                                Dim nID As Integer
                                Dim i As Integer = 0
                                For Each nID In cRowsIds
                                    If i = 0 Then
                                        strUpIDs.Append(nID)
                                        i = i + 1
                                    Else
                                        strUpIDs.Append("," & nID)
                                    End If
                                Next
                                pQFilter.WhereClause = pFeatureClass.OIDFieldName & " in (" & strUpIDs.ToString & ")"
                                pITable.DeleteSearchedRows(pQFilter)
                            End If

                            ' A positive return means the line was cut at the point. pLine2
                            ' replaces the feature's shape and pLine1 is not stored, so the line
                            ' is shortened to one side of the point. On a result of 0 or less, the
                            ' line is left unchanged.
                            If SplitPolylineAtPoint(pLine, pInPoint, pLine1, pLine2, upstreamLength) > 0 Then
                                If (debugLevel And 4) = 4 AndAlso pApProgMgr.pMap IsNot Nothing Then
                                    pApProgMgr.pUtils.AddGraphicLine(pLine1, pApProgMgr.pMap, 2, New RgbColorClass With {.Blue = 255})
                                    pApProgMgr.pUtils.AddGraphicLine(pLine2, pApProgMgr.pMap, 2, New RgbColorClass With {.Red = 255})
                                End If
                                pZA = pLine2
                                pZA.ZAware = isZAware
                                pFeatureX.Shape = pLine2
                                pFeatureX.Store()
                            End If
                            ' Status 1 is set whenever a line was found, whether or not the split
                            ' happened.
                            newReturnStatus = 1
                        End If
                    Catch ex As Exception
                        ' A failure on one point is logged with that point's OID and given status
                        ' -756. The loop then moves on to the next point instead of ending the
                        ' pass.
                        newReturnStatus = -756
                        If messages IsNot Nothing Then
                            messages.AddWarning("Processing XPoint(s) with ActionType Trim: " & "pFeatureX.oid=" & pFeature.OID & ", " & ex.Message)
                        End If
                    Finally
                        ' The inner cursor is released in Finally, so a COM cursor is not left
                        ' open for each point, even on failure.
                        If Not pFeatureXCursor Is Nothing Then
                            Marshal.ReleaseComObject(pFeatureXCursor)
                            pFeatureXCursor = Nothing
                        End If
                    End Try

                    ' The status, and on success DISTAWAY, are stored on the point feature that
                    ' the outer cursor returned. This is why the point class edit session opened
                    ' earlier depends on COMPSTATUS existing.
                    If nCompStatusFN >= 0 Then
                        pFeature.Value(nCompStatusFN) = newReturnStatus
                        If newReturnStatus = 1 AndAlso nDistAwayFN >= 0 Then
                            pFeature.Value(nDistAwayFN) = upstreamLength
                        End If
                        pFeature.Store()
                    End If

                    ' The test passes on the 1st point and then every nPrevProgress points. Only
                    ' then is cancellation polled and the bar stepped. A cancel jumps past the
                    ' geoprocessing steps at the end and returns -755.
                    If ((numLines - 1) Mod nPrevProgress) = 0 Then
                        strHelp = "Processing " & numLines & " of " & nNumberOfPoints & " XPoints."
                        If Not pTrackcancel Is Nothing Then
                            If Not pTrackcancel.Continue() Then
                                exMessage = "Operation cancelled by the user!"
                                nRet = -755
                                GoTo ConstructLineEnd
                            End If
                            If pStepProgressor IsNot Nothing Then
                                pStepProgressor.Message = strHelp
                                pStepProgressor.Step()
                                ' Forcing a collection here frees the COM wrappers for the
                                ' features and geometries piled up since the last update.
                                System.GC.Collect()
                                System.GC.WaitForPendingFinalizers()
                            End If
                        End If
                    End If
                    pFeature = pFeatureCursor.NextFeature()
                End While
            Catch ex As Exception
                If Not messages Is Nothing Then
                    newReturnStatus = -789
                    messages.AddWarning("Problem processing XPoint with ActionType Trim, " + ex.Message)
                End If
            Finally
                ' Each pass releases its point cursor before the next pass opens a new one.
                If pFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
            End Try

            ' cFilter holds only the length field name in upper case. It is handed to
            ' CopyAttributes for every new piece created by the Extend and Split passes.
            Dim cFilter As New List(Of String)
            cFilter.Add(pFeatureClass.LengthField.Name.ToUpper)
            Dim nExtendcount As Integer = 0
            Dim rasterAnalysisEnvironment As IRasterAnalysisEnvironment
            ' Extend pass: from each Extend point a cost path is traced over the flow direction
            ' grid. The line it meets is cut where the path joins it, and the path is added as a
            ' new line.
            Try
                If (debugLevel And 2) = 2 AndAlso messages IsNot Nothing Then messages.AddMessage("Processing XPoint With ActionType Extend...")

                'CostPathAsPolyline
                aType = ApConfig.XPointActionType.Extend
                pQFilter = New QueryFilterClass With {.WhereClause = "ACTIONTYPE=" + aType.ToString}
                pFeatureCursor = pFeatureClassXOrg.Search(pQFilter, False)
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    numLines += 1
                    nExtendcount += 1
                    ' Every Extend point gets status -899 when there is no grid. The warning is
                    ' written only for the first one, so the log is not flooded.
                    If oFlowDirGrid Is Nothing Then
                        newReturnStatus = -899
                        If nExtendcount = 1 Then
                            If messages IsNot Nothing Then
                                messages.AddWarning("Input FlowDirGrid is required to process points with ActionType = 2 (Extend).")
                            End If
                        End If
                    Else
                        pInPoint = pFeature.ShapeCopy
                        ' The raster analysis environment is reset from the grid for each point,
                        ' and the Finally block resets it once the pass ends.
                        rasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(oFlowDirGrid, exMessage, Nothing)
                        Dim mPoint As IPointCollection = New MultipointClass
                        mPoint.AddPoint(pInPoint)
                        ' The same flow direction grid is passed as both the cost raster and the
                        ' back-direction raster, and the single point is the destination. The
                        ' result is the path that flows down the grid from that point.
                        Dim pDistanceOp As IDistanceOp = New RasterDistanceOpClass
                        'variant costSurfaceRaster, [variant sourceRaster], [variant backDirectionRaster], [variant maxDistance91)
                        Dim pGeoCol As IGeometryCollection = pDistanceOp.CostPathAsPolyline(mPoint, oFlowDirGrid, oFlowDirGrid)

                        ' An empty geometry collection means no path was found (status -802).
                        ' Otherwise only the first polyline is used.
                        If pGeoCol.GeometryCount > 0 Then
                            Dim pTempLine As IPolyline = pGeoCol.Geometry(0)
                            If debugLevel <> 0 Then
                                If (debugLevel And 4) = 4 AndAlso pApProgMgr.pMap IsNot Nothing Then
                                    pApProgMgr.pUtils.AddGraphicLine(pTempLine, pApProgMgr.pMap, 2, New RgbColorClass With {.Red = 255})
                                End If
                            End If

                            ' Every analysis line the path touches is gathered into a list before
                            ' the cursor is released. Line2River then works on plain features
                            ' rather than on a live cursor.
                            Dim cFeatures As List(Of IFeature) = New List(Of IFeature)
                            pSFilter = New SpatialFilterClass
                            pSFilter.Geometry = pTempLine
                            pSFilter.GeometryField = pFeatureClass.ShapeFieldName
                            pSFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                            pFeatureXCursor = pFeatureClass.Search(pSFilter, False)
                            pFeatureX = pFeatureXCursor.NextFeature()
                            While Not pFeatureX Is Nothing
                                cFeatures.Add(pFeatureX)
                                pFeatureX = pFeatureXCursor.NextFeature()
                            End While
                            Marshal.ReleaseComObject(pFeatureXCursor)
                            pFeatureXCursor = Nothing
                            If cFeatures.Count > 0 Then
                                ' Line2River returns the part of the path that becomes the new
                                ' line. Through its ByRef arguments it also sets the point where
                                ' that part meets the network and the feature it meets. Both are
                                ' used in the split below.
                                pStreamLine = Line2River(cFeatures, pTempLine, pRiverPoint, pInFeature)
                                ' Division of river is a 2-step process
                                'Step 1. Divide original line
                                'Step 2. Redefine line that is now coinciding with stream centerline

                                If (debugLevel And 4) = 4 AndAlso pApProgMgr.pMap IsNot Nothing Then
                                    pApProgMgr.pUtils.AddGraphicLine(pStreamLine, pApProgMgr.pMap, 2, New RgbColorClass With {.Blue = 255})
                                    pApProgMgr.pUtils.AddGraphicPoint(pRiverPoint, pApProgMgr.pMap, 8, New RgbColorClass With {.Red = 255})
                                End If

                                ' Z awareness is read from the line being cut, and the same
                                ' setting is applied to both split pieces and to the new path
                                ' line.
                                Dim pLineOrginal As IPolyline
                                pLineOrginal = pInFeature.Shape
                                isZAware = False
                                Dim pZA As IZAware = pLineOrginal
                                If Not pZA Is Nothing Then
                                    If pZA.ZAware Then
                                        isZAware = True
                                    End If
                                End If

                                'split the line at the point
                                SplitPolylineAtPoint(pLineOrginal, pRiverPoint, pLine1, pLine2)
                                ' The met line is cut in two: pLine2 stays on the existing
                                ' feature, and pLine1 becomes a new feature with attributes copied
                                ' from it. The network then has a node where the path joins.
                                pZA = pLine2
                                pZA.ZAware = isZAware
                                pInFeature.Shape = pLine2
                                pInFeature.Store()

                                pFeatureBuffer = pFeatureClass.CreateFeature
                                pZA = pLine1
                                pZA.ZAware = isZAware
                                pFeatureBuffer.Shape = pLine1
                                CopyAttributes(pFeatureBuffer, pInFeature, cFilter)
                                pFeatureBuffer.Store()

                                ' A third feature is created for the path itself. Its FEATUREID is
                                ' set to the OID of the action point that produced it.
                                pFeatureBuffer = pFeatureClass.CreateFeature
                                pZA = pStreamLine
                                pZA.ZAware = isZAware
                                ' The path traced from the raster carries no usable Z values. When
                                ' the output is Z-aware, its vertices are copied into a new
                                ' Z-aware polyline with Z set to 0 so that each vertex has a
                                ' defined Z.
                                If isZAware Then
                                    Dim pPointC As IPointCollection
                                    Dim pPointOut As IPointCollection = New PolylineClass
                                    pZA = pPointOut
                                    pZA.ZAware = isZAware
                                    Dim pPointT As IPoint = New PointClass
                                    pPointC = pStreamLine
                                    For k = 0 To pPointC.PointCount - 1 Step 1
                                        pPointC.QueryPoint(k, pPointT)
                                        pPointT.Z = 0
                                        pPointOut.AddPoint(pPointT)
                                    Next
                                    pFeatureBuffer.Shape = pPointOut
                                Else
                                    pFeatureBuffer.Shape = pStreamLine
                                End If

                                pFeatureBuffer.Value(nFeatureIDFN) = pFeature.OID
                                pFeatureBuffer.Store()
                                newReturnStatus = 1
                            Else
                                ' A path that touches no analysis line gets status -819, and
                                ' nothing is cut or created for that point.
                                newReturnStatus = -819
                            End If
                        Else
                            newReturnStatus = -802
                        End If
                    End If

                    ' Extend points get only COMPSTATUS. DISTAWAY is never written in this pass.
                    If nCompStatusFN >= 0 Then
                        pFeature.Value(nCompStatusFN) = newReturnStatus
                        pFeature.Store()
                    End If

                    If ((numLines - 1) Mod nPrevProgress) = 0 Then
                        strHelp = "Processing " & numLines & " of " & nNumberOfPoints & " XPoints."
                        If Not pTrackcancel Is Nothing Then
                            If Not pTrackcancel.Continue() Then
                                exMessage = "Operation cancelled by the user!"
                                nRet = -870
                                GoTo ConstructLineEnd
                            End If
                            If pStepProgressor IsNot Nothing Then
                                pStepProgressor.Message = strHelp
                                pStepProgressor.Step()
                                System.GC.Collect()
                                System.GC.WaitForPendingFinalizers()
                            End If
                        End If
                    End If
                    pFeature = pFeatureCursor.NextFeature()
                End While
            Catch ex As Exception
                If Not messages Is Nothing Then
                    messages.AddWarning("Problem processing XPoint of extend type, " + ex.Message)
                End If

            Finally
                If pFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
                ' The environment variable is set only on points that have a grid, so the reset is
                ' skipped when every Extend point failed early.
                If Not rasterAnalysisEnvironment Is Nothing Then
                    rasterAnalysisEnvironment.Reset()
                End If
            End Try

            ' Split pass: the nearest line is found as in Trim and cut at the point. Both halves
            ' are kept, and no rows are deleted.
            Try
                If (debugLevel And 2) = 2 AndAlso messages IsNot Nothing Then messages.AddMessage("Processing XPoint(s) with ActionType Split.")
                cRowsIds = New List(Of Integer)
                aType = ApConfig.XPointActionType.Split
                pQFilter = New QueryFilterClass With {.WhereClause = "ACTIONTYPE=" + aType.ToString}
                pFeatureCursor = pFeatureClassXOrg.Search(pQFilter, False)
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    numLines = numLines + 1
                    pInPoint = pFeature.ShapeCopy

                    Try
                        aGeometry = CType(pInPoint, ITopologicalOperator).Buffer(dSearchTol)
                        pSFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                        pSFilter.GeometryField = pStreamFC.ShapeFieldName
                        pSFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

                        pSFilter.Geometry = aGeometry
                        ' A point whose buffer meets no line gets status -919. An exception while
                        ' handling a point gives -939, and a cancel during this pass returns -960.
                        Dim nFeatureCountFound As Integer = pFeatureClass.FeatureCount(pSFilter)
                        If nFeatureCountFound = 0 Then
                            newReturnStatus = -919
                        Else
                            pFeatureXCursor = pFeatureClass.Search(pSFilter, False)
                            pFeatureX = pFeatureXCursor.NextFeature()

                            ' The nearest line is chosen by the same rule as in Trim; with equal
                            ' distances the first one found is kept.
                            If nFeatureCountFound > 1 Then
                                ' Get The ONE closes feat...
                                Dim tmpAlong As Double
                                Dim tmpDist As Double
                                Dim bRightSide As Boolean
                                Dim minSide As Double = Double.MaxValue
                                Dim pTempL As IPolyline
                                Dim pTempP As IPoint
                                Dim pFeat As IFeature
                                While Not pFeatureX Is Nothing
                                    pTempL = pFeatureX.ShapeCopy
                                    pTempP = New PointClass
                                    pTempL.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pInPoint, False, pTempP, tmpAlong, tmpDist, bRightSide)
                                    If tmpDist < minSide Then
                                        minSide = tmpDist
                                        pFeat = pFeatureX
                                    End If
                                    pFeatureX = pFeatureXCursor.NextFeature()
                                End While
                                pFeatureX = pFeat
                            End If

                            ' Begin to Process Line....
                            pLine = pFeatureX.Shape
                            oidUp = pFeatureX.Value(pOIDField.index)

                            isZAware = False
                            Dim pZA As IZAware = pLine
                            If Not pZA Is Nothing Then
                                If pZA.ZAware Then
                                    isZAware = True
                                End If
                            End If
                            ' The existing feature keeps pLine2, and a new feature is created for
                            ' pLine1 with attributes copied from it. If the split returns 0 or
                            ' less, no new feature is made.
                            If SplitPolylineAtPoint(pLine, pInPoint, pLine1, pLine2, upstreamLength) > 0 Then
                                If (debugLevel And 4) = 4 AndAlso pApProgMgr.pMap IsNot Nothing Then
                                    pApProgMgr.pUtils.AddGraphicLine(pLine1, pApProgMgr.pMap, 2, New RgbColorClass With {.Blue = 255})
                                    pApProgMgr.pUtils.AddGraphicLine(pLine2, pApProgMgr.pMap, 2, New RgbColorClass With {.Red = 255})
                                End If
                                pZA = pLine2
                                pZA.ZAware = isZAware
                                pFeatureX.Shape = pLine2
                                pFeatureX.Store()

                                pFeatureBuffer = pFeatureClass.CreateFeature
                                pZA = pLine1
                                pZA.ZAware = isZAware
                                pFeatureBuffer.Shape = pLine1
                                CopyAttributes(pFeatureBuffer, pFeatureX, cFilter)
                                pFeatureBuffer.Store()
                                ' OMITUP is set to 0 on the kept half only, and only when the
                                ' output has that field.
                                If nOmitUpFN > -1 Then
                                    pFeatureX.Value(nOmitUpFN) = 0
                                    pFeatureX.Store()
                                End If
                            End If
                            ' As in Trim, status 1 is recorded once a line was found, even when no
                            ' split took place.
                            newReturnStatus = 1
                        End If
                    Catch ex As Exception
                        newReturnStatus = -939
                        If messages IsNot Nothing Then
                            messages.AddWarning("Processing XPoint with ActionType Split: " & "pFeatureX.oid=" & pFeature.OID & ", " & ex.Message)
                        End If
                    Finally
                        If pFeatureXCursor IsNot Nothing Then
                            Marshal.ReleaseComObject(pFeatureXCursor)
                            pFeatureXCursor = Nothing
                        End If
                    End Try

                    If nCompStatusFN >= 0 Then
                        pFeature.Value(nCompStatusFN) = newReturnStatus
                        If newReturnStatus = 1 AndAlso nDistAwayFN >= 0 Then
                            pFeature.Value(nDistAwayFN) = upstreamLength
                        End If
                        pFeature.Store()
                    End If

                    If ((numLines - 1) Mod nPrevProgress) = 0 Then
                        strHelp = "Processing " & numLines & " of " & nNumberOfPoints & " XPoints."
                        If Not pTrackcancel Is Nothing Then
                            If Not pTrackcancel.Continue() Then
                                exMessage = "Operation cancelled by the user!"
                                nRet = -960
                                GoTo ConstructLineEnd
                            End If
                            If pStepProgressor IsNot Nothing Then
                                pStepProgressor.Message = strHelp
                                pStepProgressor.Step()
                                System.GC.Collect()
                                System.GC.WaitForPendingFinalizers()
                            End If
                        End If
                    End If
                    pFeature = pFeatureCursor.NextFeature()
                End While
            Catch ex As Exception
                If Not messages Is Nothing Then
                    messages.AddWarning("Problem processing XPoint with ActionType Split, " + ex.Message)
                End If
            Finally
                If pFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
            End Try
            'Now calculate FNODE TNODE and HydroIDs
            Try
                ' The passes changed lines without updating node ids, HydroIDs or downstream
                ' links. These three archydro tools rebuild them in order: from/to nodes first,
                ' then fresh HydroIDs (overwriting the old ones), then each line's next downstream
                ' line from those nodes.
                Dim cargvLine As IVariantArray = New VarArrayClass
                cargvLine.Add(pApLayer.FullDataPathFC)
                pGP.Execute("GenerateFNodeTNode_archydro", cargvLine, pTrackcancel)

                cargvLine = New VarArrayClass
                cargvLine.Add(pApLayer.FullDataPathFC)
                cargvLine.Add("OVERWRITE_YES")
                pGP.Execute("AssignHydroID_archydro", cargvLine, pTrackcancel)

                cargvLine = New VarArrayClass
                cargvLine.Add(pApLayer.FullDataPathFC)
                pGP.Execute("FindNextDownstreamLine_archydro", cargvLine, pTrackcancel)
            Catch exgl As Exception
                ' With a message sink, a failure here is reported as error -623 and the function
                ' returns 0. Without one, it falls through and still returns the point count.
                If Not messages Is Nothing Then
                    messages.AddError(-623, exgl.ToString)
                    GoTo ConstructLineEnd
                End If
                Exit Try
            End Try

        Catch e As Exception
            ' Negating the count makes the return value negative, so callers can tell that an
            ' unexpected exception cut the run short.
            numLines = numLines * -1
            If Not messages Is Nothing Then
                messages.AddError(-568, K_GPCreateAnalysisLine_NAME + e.ToString)
            End If
            Exit Try
        Finally
            ' This cleanup runs on every exit, including the GoTo jumps for cancellation and for a
            ' missing output.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            ' The caller's AddOutputsToMap and OverwriteOutput values are put back, so this tool
            ' leaves no change in how the shared geoprocessor behaves.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bSAOut
                pGP.OverwriteOutput = bOW
            End If
            ' The edit sessions opened on the point class and on the output class are closed
            ' through the same utilities object that opened them.
            If Not pGPUtilities Is Nothing Then
                pGPUtilities.CleanupEditSession(False)
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
        ' This line is reached only when no GoTo was taken, so the normal result is the number of
        ' points visited in all three passes.
        nRet = numLines
' All early exits land here with nRet still holding 0 or a cancel code.
ConstructLineEnd:
        Return nRet
    End Function


End Class
