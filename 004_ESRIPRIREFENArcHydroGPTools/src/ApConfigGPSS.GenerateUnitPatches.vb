Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApFramework


Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

#Region "GenerateUintPatches"
    ''' <summary>
    ''' Create patch feature layer with uniform gridded elevation values (based on patch layer and patch grid).
    ''' </summary>
    ''' <param name="pFLPatch">Patch feature layer whose (selected) features are processed one by one</param>
    ''' <param name="pFLPatchMR">Patch feature layer, which will be generalized to a unit patch layer</param>
    ''' <param name="pFLConnPoints">Point feature layer, which contains the connection points of the patches</param>
    ''' <param name="pRLFitGrid">Fitting grid (raster) layer which contains uniformly spaced elevation values, which are used as the lowest elevation of associated unit patch.</param>
    ''' <param name="pApApLayerUnitPatchPlaceholder">Unit patch layer. The unit patch will be created by iteratively union and merge</param>
    ''' <param name="dMinPatchVolume">Minimum patch volume in unit</param>
    ''' <param name="nRings">Integer number of Regularly spaced concentric rings or discs</param>
    ''' <param name="nBuffR">Radius in maximum cell size unit at the pour point to extend and densify the immediate drainage neighborhood.
    ''' This distance is necessary to accommodate extending the drainage lines to the nearest cell center from the point.</param>
    ''' <param name="nMaxLoops">Maximum allowed loops that will be used to fix patch clear voids.</param>
    ''' <param name="trackCancel">ITrackCancel object</param>
    ''' <param name="messages">IGPMessages object</param>
    ''' <param name="debugLevel">Integer number</param>
    Public Shared Function CreateUnitPatchByNNMethodR_ORG(ByVal pFLPatch As IFeatureLayer, _
                                             ByVal pFLPatchMR As IFeatureLayer, _
                                             ByVal pFLConnPoints As IFeatureLayer, _
                                            ByVal pRLFitGrid As IRasterLayer, _
                                            ByVal pApLayerUnitPatch As ApFramework.ApLayer, _
                                            ByVal dMinPatchVolume As Double, Optional ByVal nRings As Integer = 100, _
                                            Optional ByVal nBuffR As Integer = 1, Optional ByVal nMaxLoops As Integer = 600, _
                                            Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                            Optional ByRef messages As IGPMessages = Nothing, _
                                                   Optional ByVal debugLevel As Integer = 0) As IFeatureLayer

        ' ----------- Local Variables -----------------
        Dim pFLUnitPatch As IFeatureLayer

        Dim pFCUnitPatch As IFeatureClass
        Dim pFCPatchMR As IFeatureClass
        Dim pFCConnPoints As IFeatureClass
        Dim pFtCFPatch As IFeatureCursor
        Dim pFCurPatchMR As IFeatureCursor
        Dim pFCurConnPnts As IFeatureCursor
        Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor

        Dim bOldOverwrite As Boolean
        Dim bOldAddOutput2Map As Boolean
        Dim strOldSnapRaster As String
        Dim messageFN_checkIsValid As String
        Dim pApFPatchParent As ApFPatch

        ' ticks0 is reset before each step, so every dt message times one step. Ticks are 100 ns,
        ' so dividing by 10000000 gives seconds; 25000000 ticks show as 2.50 s.
        Dim ticks0 As Long = DateTime.Now.Ticks
        Dim strSUM As String = "SUM"
        Dim strFitGridTT As String = ""
        Dim strZoneTblName As String = pFLPatchMR.Name & "_ZoneTbl"
        ' IsValid is computed in Python as ValueSum // dMinPatchVolume, a floor division. With a
        ' minimum of 100, a sum of 250 gives 2 and a sum of 99 gives 0, so a nonzero value means
        ' the minimum volume is reached. A dMinPatchVolume of zero makes this Python division fail
        ' inside CalculateField.
        messageFN_checkIsValid = "def IsOK(val, level):"
        messageFN_checkIsValid &= vbCrLf & Space(4) & "return (val // level)"
        Try
            If Not trackCancel Is Nothing Then
                If Not trackCancel.Continue Then Return Nothing
            End If

            ' ------------------ Initiation  ------------------
            '
            Dim pGPUtil As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            '  Use the IGpProcess2::Execute operation to run a tool and set the output as a drive location.
            Dim pVarArr As IVariantArray
            pVarArr = New VarArray

            ' ------------- Save the current setting, override them and to be safe ---------------
            bOldOverwrite = pGP.OverwriteOutput
            bOldAddOutput2Map = pGP.AddOutputsToMap
            strOldSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            ' The fit grid becomes the snap raster for the tools run here. The old value is
            ' restored in Finally.
            pGP.SetEnvironmentValue("SnapRaster", pRLFitGrid.Name)

            Dim pRasterFitGrid As IRaster = pRLFitGrid.Raster

            Dim strPath As String = IIf(pApLayerUnitPatch.TargetLocation.EndsWith("\"), pApLayerUnitPatch.TargetLocation, _
                                        pApLayerUnitPatch.TargetLocation & "\")
            Dim strPathScratch As String = IIf(pApLayerUnitPatch.FullDataPath.EndsWith("\"), pApLayerUnitPatch.FullDataPath, _
                                               pApLayerUnitPatch.FullDataPath & "\")

            pFCConnPoints = pFLConnPoints.FeatureClass


            pFCPatchMR = pFLPatchMR.FeatureClass
            Dim pDSFPatchMR As IDataset = pFCPatchMR
            Dim pWS As IWorkspace = pDSFPatchMR.Workspace
            Dim pSRef As ISpatialReference = DirectCast(pFCPatchMR, IGeoDataset).SpatialReference

            pFLUnitPatch = pApLayerUnitPatch.pLayer

            pFCUnitPatch = pFLUnitPatch.FeatureClass
            ' Empties the unit patch class before the run. A failing delete is passed on and ends
            ' the run.
            DirectCast(pFCUnitPatch, ITable).DeleteSearchedRows(Nothing)
            pFLUnitPatch.Name = pFCUnitPatch.AliasName

            Dim strFitGrid As String = pRLFitGrid.Name
            ' The table name must stay equal to strZoneTblName, because that name is the qualifier
            ' of the SUM field in the CalculateField expression after the join.
            strFitGridTT = strPath & strZoneTblName


            ' --------------
            ' 2nd, Zonal Statistics as Table
            '--------------
            pVarArr = New VarArray
            pVarArr.Add(pFLPatchMR.Name)
            pVarArr.Add(pFCPatchMR.OIDFieldName)
            pVarArr.Add(strFitGrid)
            pVarArr.Add(strFitGridTT)
            ' "DATA" makes the statistics skip NoData cells of the fit grid.
            pVarArr.Add("DATA")
            pGP.AddOutputsToMap = False
            pGP.Execute("ZonalStatisticsAsTable_sa", pVarArr, Nothing)
            Dim msg As String = "Computing Volume on " & pFLPatchMR.Name & " layer using " & pRLFitGrid.Name & ". Result table: " & strFitGridTT & " . dt=" & ApConfigBasic.GetDSMsg(ticks0, -1, 10000000, "0.00", "s")
            ShowMsgGP(messages, msg, True, False, Nothing, debugLevel)

            ' --------------------
            ' 3rd,Join S table
            '----------------
            ' join this tbl to layer
            ticks0 = DateTime.Now.Ticks
            Dim pTable As ITable = TryToOpenTableFromString(strFitGridTT, pGPUtil)
            ' Falls back to "SUM_" when the zonal table has no field named "SUM". The chosen name
            ' is the one the ValueSum expression reads.
            If pTable.Fields.FindField(strSUM) < 0 Then strSUM = "SUM_"
            ' While this join is active, the joined fields are qualified by table name, which is
            ' why the expressions below use "ZoneTbl.SUM" and "alias.ValueSum". Both
            ' CalculateField calls must stay before RemoveJoin. The table key is the OID field
            ' name with "_1" appended.
            JoinTableToLayer(pFLPatchMR, pTable, pFCPatchMR.OIDFieldName, pFCPatchMR.OIDFieldName & "_1", Nothing)

            ' ----------------------
            ' talley stats value and count of grids within patch polygons

            Dim ApFld1 As String = "!" & strZoneTblName & "." & strSUM & "!"
            Dim strShortFldName As String = pFCPatchMR.AliasName & "." & "ValueSum"
            pVarArr = New VarArray
            pVarArr.Add(pFLPatchMR.Name)
            pVarArr.Add(strShortFldName)
            pVarArr.Add(ApFld1)
            pVarArr.Add("PYTHON")
            pGP.Execute("CalculateField_management", pVarArr, Nothing)
            msg = "Computing Volume on " & pFLPatchMR.Name & " layer using " & pRLFitGrid.Name & ". Result table: " & strFitGridTT & " . dt=" & ApConfigBasic.GetDSMsg(ticks0, -1, 10000000, "0.00", "s")
            ShowMsgGP(messages, msg, False, False, Nothing, debugLevel)

            ' calculate isValid


            ' -------------------------
            ' filter polygon layer by the value of field='ValueSum' from patch layer
            ' ------------------------
            ticks0 = DateTime.Now.Ticks
            ApFld1 = strShortFldName
            strShortFldName = pFCPatchMR.AliasName & "." & "IsValid"
            pVarArr = New VarArray
            pVarArr.Add(pFLPatchMR.Name)
            pVarArr.Add(strShortFldName)
            pVarArr.Add("IsOK(!" & ApFld1 & "!," & dMinPatchVolume.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
            pVarArr.Add("Python")
            pVarArr.Add(messageFN_checkIsValid)
            pGP.Execute("CalculateField_management", pVarArr, Nothing)
            msg = "IsValid field values are calculated. dt=" & ApConfigBasic.GetDSMsg(ticks0, -1, 10000000, "0.00", "s")
            ShowMsgGP(messages, msg, False, False, Nothing, debugLevel)

            ticks0 = DateTime.Now.Ticks

            ' Removing the join and deleting the zonal table are not required for the rest of the
            ' run. Any failure is only reported and processing continues.
            Try
                pDSFPatchMR = pTable
                pVarArr = New VarArray
                pVarArr.Add(pFLPatchMR.Name)
                pVarArr.Add(pDSFPatchMR.Name)
                pGP.Execute("RemoveJoin_Management", pVarArr, Nothing)
                If pDSFPatchMR.CanDelete Then
                    pDSFPatchMR.Delete()
                End If
                msg = "RemoveJoin_Management(" & pFLPatchMR.Name & "," & pDSFPatchMR.Name & ") . dt=" & ApConfigBasic.GetDSMsg(ticks0, -1, 10000000, "0.00", "s")
                ShowMsgGP(messages, msg, False, False, Nothing, debugLevel)
                ticks0 = DateTime.Now.Ticks
            Catch ex As Exception
                ShowMsgGP(messages, "CreateUnitPatchByNNMethod: -555 " & ex.ToString, False, False, Nothing, 15)
            End Try


            ' Loop through the selected patch features and create a new patch
            Dim pFSlctSet As ISelectionSet = DirectCast(pFLPatch, IFeatureSelection).SelectionSet

            ' --------------------------
            ' LOOP Start for each source patch 
            '   -- Loop Start for each related patch
            '      -- UNION each relatedPatch ( Rebuild a new POLYGON )
            ' ----------------------------------
            ' ----------------------------------
            If pFSlctSet.Count > 0 Then
                ' With a selection only the selected patches are processed; otherwise every
                ' feature of pFLPatch is.
                pFSlctSet.Search(Nothing, False, pFtCFPatch)
            Else
                pFtCFPatch = pFLPatch.Search(Nothing, False)
            End If

            Dim pFPatch As IFeature = pFtCFPatch.NextFeature
            Dim pPolyParent As IPolygon
            Dim pFPatchMR As IFeature
            Dim pFConnPoint As IFeature

            While Not pFPatch Is Nothing
                pPolyParent = pFPatch.ShapeCopy
                pApFPatchParent = New ApFPatch(pFPatch, dMinPatchVolume)

                Try
                    Dim pSpFlt As ISpatialFilter = New SpatialFilter
                    pSpFlt.GeometryField = pFCPatchMR.ShapeFieldName
                    ' Exact intersection is used, as in the connection point search below.
                    pSpFlt.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpFlt.Geometry = pPolyParent
                    pFCurPatchMR = pFCPatchMR.Search(pSpFlt, False)
                    pFPatchMR = pFCurPatchMR.NextFeature
                    While Not pFPatchMR Is Nothing

                        If Not trackCancel Is Nothing Then
                            ' Exit Function returns Nothing here, as the cancel check at the start
                            ' does. The Finally blocks still release the cursors and restore the
                            ' geoprocessor settings.
                            If Not trackCancel.Continue Then Exit Function
                        End If

                        Dim pPolyMR As IPolygon = pFPatchMR.ShapeCopy
                        Dim pApFPatchChild As New ApFPatch(pFPatchMR, pApFPatchParent.ZoneID, dMinPatchVolume)
                        pApFPatchParent.ValueSum += pApFPatchChild.ValueSum
                        pApFPatchParent.ValidCount += pApFPatchChild.ValidCount
                        pApFPatchParent.lPatches.Add(pApFPatchChild)
                        pFPatchMR = pFCurPatchMR.NextFeature
                    End While
                Catch ex As Exception
                    ' An error while collecting sub-patches is reported, and the parent is
                    ' processed with the sub-patches gathered so far.
                    msg = "CreateUnitPatchByNNMethod: -585 " & ex.ToString
                    ShowMsgGP(messages, msg, False, False, Nothing, 15)
                Finally
                    If Not pFCurPatchMR Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurPatchMR)
                        pFCurPatchMR = Nothing
                    End If
                End Try

                Try
                    Dim pSpFlt As ISpatialFilter = New SpatialFilter
                    pSpFlt.GeometryField = pFCConnPoints.ShapeFieldName
                    pSpFlt.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpFlt.Geometry = pPolyParent
                    ' Exceptions while reading connection points are caught without a message, so
                    ' the parent continues with the points read up to that moment.
                    pFCurConnPnts = pFCConnPoints.Search(pSpFlt, False)
                    pFConnPoint = pFCurConnPnts.NextFeature
                    While Not pFConnPoint Is Nothing
                        Dim pApConnPoint As New ApFPatch.ApConnPoint(pFConnPoint)
                        pApFPatchParent.lConnPoints.Add(pApConnPoint)
                        pFConnPoint = pFCurConnPnts.NextFeature
                    End While
                Catch ex As Exception

                Finally
                    If Not pFCurConnPnts Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurConnPnts)
                        pFCurConnPnts = Nothing
                    End If
                End Try

                ' These updates must run after both searches, because they work on the filled
                ' lPatches and lConnPoints.
                pApFPatchParent.UpdateRelatedPatchIDs()
                pApFPatchParent.UpdateRelatedPoint()
                pApFPatchParent.UpdateSubPatchRelatedPoints()

                GenerateUnitPatches(pApFPatchParent, pFCPatchMR, pFCConnPoints, pRLFitGrid, pFCUnitPatch, _
                                    dMinPatchVolume, nRings, nBuffR, nMaxLoops, trackCancel, messages, debugLevel)
                pFPatch = pFtCFPatch.NextFeature

            End While
            ' Only the last parent processed is dumped. With no patch features pApFPatchParent is
            ' still Nothing.
            If debugLevel > 0 Then
                Dim str2 As String = ESRI.PRIREFEN.ApFramework.ApConfigBasic.ObjectToDescString(pApFPatchParent, 2, 0, -1)
                ShowMsgGP(messages, str2, False, False, Nothing, debugLevel)
            End If
            ' ---------------------
            ' OUTPU 
            Return pFLUnitPatch
        Catch ex As Exception
            ' After an exception the function returns Nothing.
            If Not messages Is Nothing Then messages.AddWarning("CreateUnitPatchByNNMethodR: " & ex.ToString)
            ApConfig.Write2Log("CreateUnitPatchByNNMethodR: " & ex.ToString, False, -1, True, "", Nothing)
            Return Nothing
        Finally
            If Not pFCurConnPnts Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurConnPnts)
                pFCurConnPnts = Nothing
            End If
            If Not pFtCFPatch Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtCFPatch)
                pFCurConnPnts = Nothing
            End If
            If Not pFCurPatchMR Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurPatchMR)
                pFCurPatchMR = Nothing
            End If
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bOldAddOutput2Map
                pGP.OverwriteOutput = bOldOverwrite
                pGP.SetEnvironmentValue("SnapRaster", strOldSnapRaster)
            End If

        End Try

        Return pFLUnitPatch
    End Function

    ''' <summary>
    ''' create unit patch feature class(which is based on patch feature class and patch grid)
    ''' </summary>
    ''' <param name="pFPPatch">ApFPatch object, which contains the information about unit patch</param>
    ''' <param name="pFCPatchMR">Patch feature class, which will be generalized</param>
    ''' <param name="pFCConnPnt">Point feature class, which contains the connection points of the patches</param>
    ''' <param name="pRLFitGrid">Fitting grid (raster) layer which contains uniformly spaced elevation values, which are used as the lowest elevation of associated unit patch.</param>
    ''' <param name="pFCUnitPatch">Unit patch feature class. The unit patch will be created by iteratively union and merge</param>
    ''' <param name="dMinPatchVolume">Minimum patch volume in unit. </param>
    ''' <param name="nRings">Integer number of Regularly spaced concentric rings or discs.</param>
    ''' <param name="nBuffR">Radius in maximum cell size unit at the pour point to extend and densify the immediate drainage neighborhood.
    ''' This distance is necessary to accommodate extending the drainage lines to the nearest cell center from the point.</param>
    ''' <param name="nMaxLoops">Maximum allowed loops that will be used to fix patch clear voids.</param>
    ''' <param name="trackCancel">ITrackCancel object</param>
    ''' <param name="messages">IGPMessages object</param>
    ''' <param name="debugLevel">Integer number</param>
    ''' <returns>Integer value as status code</returns>
    Public Shared Function GenerateUnitPatches(ByVal pFPPatch As ApFPatch, ByVal pFCPatchMR As IFeatureClass, _
                                             ByVal pFCConnPnt As IFeatureClass, _
                                            ByVal pRLFitGrid As IRasterLayer, _
                                            ByVal pFCUnitPatch As IFeatureClass, _
                                            ByVal dMinPatchVolume As Double, Optional ByVal nRings As Integer = 50, _
                                            Optional ByVal nBuffR As Integer = 1, Optional ByVal nMaxLoops As Integer = 600, _
                                            Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                            Optional ByRef messages As IGPMessages = Nothing, _
                                                   Optional ByVal debugLevel As Integer = 0) As Integer

        ' ----------- Local Variables -----------------
        Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim bOldOverwrite As Boolean
        Dim bOldAddOutput2Map As Boolean
        Dim strOldSnapRaster As String
        Dim pApFPatchSub As ApFPatch
        Dim msgAll As String

        Dim ticks0 As Long = DateTime.Now.Ticks

        Dim ippSeq As Integer = 0
        Dim patchAverageZ As Double
        Dim msg As String
        Dim ApStatus As Integer = 0
        Try

            ' ------------------ Initiation  ------------------
            '
            Dim pGPUtil As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            '  Use the IGpProcess2::Execute operation to run a tool and set the output as a drive location.
            Dim pVarArr As IVariantArray
            pVarArr = New VarArray

            ' ------------- Save the current setting, override them and to be safe ---------------
            bOldOverwrite = pGP.OverwriteOutput
            bOldAddOutput2Map = pGP.AddOutputsToMap
            strOldSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            ' Get AVERGE z variable
            Dim pRasterProp As IRasterStatistics
            Dim pRasterPropEnv As IEnvelope

            ' Get RasterProp and average the patchAverageZ
            ApConfig.GetGridProp(pRLFitGrid.Raster, ippSeq, pRasterPropEnv, pRasterProp)
            patchAverageZ = pRasterProp.Mean
            ' patchAverageZ is the mean from the fit grid statistics and is the same for every
            ' sub-patch of this parent.
            Dim iSubPatchBenefit As Integer = -1
            Dim flagSubPatchBenefitOK As Boolean = False
            Dim ippZ As Integer = 0
            Dim flagPatchIsDone As Boolean = False
            Dim ipMaxZ As Integer = 400

            msgAll = "ParentFP.oid:" & CStr(pFPPatch.OID) & vbCrLf & "SubFPOIDs "

            ' ---------------- Step 0, sub patches with a volume ratio up to 1 are taken as they are ------------------
            Dim pConnPoint As ApFPatch.ApConnPoint
            For Each pApFPatchSub In pFPPatch.lPatchesSortedByVolumeRatio
                msgAll = msgAll & "-" & CStr(pApFPatchSub.OID)
                If pApFPatchSub.VolumeRatio <= 1 Then
                    If pApFPatchSub.lConnPoints.Count = 1 Then
                        pConnPoint = pApFPatchSub.lConnPoints(0)
                        pConnPoint.ValueSum = pApFPatchSub.ValueSum
                        pConnPoint.IsDone = True
                        ' With a single connection point, the sub-patch polygon is taken unchanged
                        ' and assigned to that point. A row is stored only when the related point
                        ' is already done, so of two related sub-patches only the one reached
                        ' second writes the merged polygon.
                        pConnPoint.pPoly = pApFPatchSub.pPoly
                        If pConnPoint.RelatedPoint.IsDone Then
                            Try
                                Dim pPolyRelated As IPolygon = pConnPoint.RelatedPoint.pPoly
                                Dim pPolyUnion As IPolygon = pApFPatchSub.pPoly
                                If Not pPolyUnion Is Nothing AndAlso Not pPolyRelated Is Nothing Then
                                    Dim pTopoOp As ITopologicalOperator = pPolyUnion
                                    ' Simplify acts on the same polygon object held by the
                                    ' sub-patch and its connection point, so their stored geometry
                                    ' is simplified too. If both polygons are Nothing, the row
                                    ' gets a Nothing shape.
                                    pTopoOp.Simplify()
                                    pPolyUnion = pTopoOp.Union(pPolyRelated)
                                ElseIf Not pPolyRelated Is Nothing Then
                                    pPolyUnion = pPolyRelated
                                End If
                                ' Attributes come from the source sub-patch feature by OID. Only
                                ' the shape and, when the field exists, FEATUREID are replaced,
                                ' with FEATUREID set to the parent's zone.
                                Dim pFeatSrc As IFeature = pFCPatchMR.GetFeature(pApFPatchSub.OID)
                                Dim pFeatNew As IFeature = ApConfig.CopyRow2Table(pFCUnitPatch, pFeatSrc, Nothing, Nothing)
                                If Not pFeatNew Is Nothing Then
                                    pFeatNew.Shape = pPolyUnion
                                    ApConfigWork.i = pFeatNew.Fields.FindField("FEATUREID")
                                    If ApConfigWork.i >= 0 Then
                                        pFeatNew.Value(ApConfigWork.i) = pApFPatchSub.ZoneID
                                    End If
                                    pFeatNew.Store()
                                End If
                            Catch ex As Exception
                                ShowMsgGP(messages, ex.ToString, False, False, Nothing, 15)
                            End Try
                        End If
                    Else
                        ' Each multi-point sub-patch is copied to its own scratch feature class
                        ' named alias plus OID. OverwriteOutput is True, so a rerun replaces the
                        ' earlier copy.
                        Dim strCopyFC As String = "%scratchworkspace%\" & pFCPatchMR.AliasName & CStr(pApFPatchSub.OID)
                        Dim strWhere As String = pFCPatchMR.OIDFieldName & "=" & CStr(pApFPatchSub.OID)
                        Dim strLayerName As String = "FCMRCP" & CStr(pApFPatchSub.OID)
                        pVarArr = New VarArray
                        pVarArr.Add(pFCPatchMR)
                        pVarArr.Add(strLayerName)
                        pVarArr.Add(strWhere)
                        pGP.Execute("MakeFeatureLayer_management", pVarArr, trackCancel)
                        msg = "Make a copy of functional patch: " & pFCPatchMR.AliasName & "(Where=" & strWhere & ")->" & strCopyFC
                        ShowMsgGP(messages, msg, False, False, Nothing, debugLevel)
                        ticks0 = DateTime.Now.Ticks
                        ' Debug bit 4 (debugLevel And 4) keeps AddOutputsToMap True for the rest
                        ' of this call, until Finally restores it.
                        If (debugLevel And 4) = 4 Then
                            pGP.AddOutputsToMap = True
                        End If
                        pVarArr = New VarArray
                        pVarArr.Add(strLayerName)
                        pVarArr.Add(strCopyFC)
                        pGP.Execute("CopyFeatures_management", pVarArr, Nothing)
                        Dim pFCCopy As IFeatureClass = TryToOpenFeatureClassFromString(strCopyFC, pGPUtil)
                        ' A negative result is written to the log only when debugLevel > 0.
                        ' Neither this call site nor the IsDone flag records the failure, so the
                        ' sub-patch goes on to the loop below.
                        ApConfigWork.i = ProcessUnitPatchWithThiessen(pApFPatchSub, pFCCopy, pFCConnPnt, pRLFitGrid, pFCUnitPatch, dMinPatchVolume, _
                                       ippSeq, patchAverageZ, trackCancel, messages, debugLevel)
                        If ApConfigWork.i < 0 AndAlso debugLevel > 0 Then
                            ApConfig.Write2Log("ProcessUintPatchWithTiessen failled " & CStr(ApConfigWork.i) & " for oid=" & CStr(pApFPatchSub.OID), False, -1, True, "", Nothing)
                        End If
                    End If
                End If
            Next

            ' ---------------- Step 1, use the whole patch's relatedpatch to generate subPatchs and calculate their patch benefit ------------------
            ' LOOP1 WHILE not all sub patches are done and Z <= MAX Z
            ' LOOP2 FOR EACH SUBPATCH not done, sorted by the count of related nodes not done
            While Not flagPatchIsDone AndAlso ippZ <= ipMaxZ
                ' ippZ is raised before the work, so with ipMaxZ = 400 at most 401 passes run.
                ' When the cap is hit, the remaining sub-patches stay unprocessed and no error
                ' status is set.
                ippZ += 1
                For Each pApFPatchSub In pFPPatch.lPatchesSortedByRelatedNodeNotDone
                    If Not pApFPatchSub.IsDone Then
                        ' The first not-done sub-patch in sorted order fixes the
                        ' RelatedNodeNotDoneCount for this pass. Only sub-patches with that same
                        ' count are processed before the value is reset after the loop.
                        If iSubPatchBenefit = -1 Then
                            iSubPatchBenefit = pApFPatchSub.RelatedNodeNotDoneCount
                        End If
                        If iSubPatchBenefit = pApFPatchSub.RelatedNodeNotDoneCount Then
                            msg = "iPass=" & CStr(ippZ) & ", CurrentPatch's RelatedNodeNotDoneCount=" & iSubPatchBenefit & ". " & _
                                  "pFPatchSub.OID=" & pApFPatchSub.OID
                            ShowMsgGP(messages, msg, False, False, Nothing, debugLevel)

                            '  currentpatchnotdone
                            ApStatus = ProcessUnitPatch(pApFPatchSub, pFCPatchMR, pFCConnPnt, pRLFitGrid, pFCUnitPatch, dMinPatchVolume, _
                                   ippSeq, patchAverageZ, nRings, nBuffR, nMaxLoops, trackCancel, messages, debugLevel)

                            ' A sub-patch is done only when every one of its connection points is
                            ' done. A sub-patch without connection points becomes done at once.
                            flagSubPatchBenefitOK = True

                            For Each pPoint As ApFPatch.ApConnPoint In pApFPatchSub.lConnPoints
                                If Not pPoint.IsDone Then
                                    flagSubPatchBenefitOK = False
                                    Exit For
                                End If
                            Next
                            If flagSubPatchBenefitOK Then
                                pApFPatchSub.IsDone = True
                            End If
                        End If
                    End If
                Next
                ' 
                iSubPatchBenefit = -1 'reset iPatchBenefit
                ' The parent counts as finished when every not-done sub-patch has all its points
                ' done, even if its own IsDone flag was never set. An empty lPatches ends the loop
                ' after one pass.
                flagPatchIsDone = True
                For Each pApFPatchSub In pFPPatch.lPatches
                    If Not pApFPatchSub.IsDone Then

                        For Each pPoint As ApFPatch.ApConnPoint In pApFPatchSub.lConnPoints

                            If Not pPoint.IsDone Then
                                flagPatchIsDone = False
                                Exit For
                            End If
                        Next
                        If Not flagPatchIsDone Then
                            Exit For
                        End If
                    End If
                Next
            End While ' while ipMaxZ>=ipZ and flagPatchIsDone=false
            ' -----------------,PROCESS LEFTOVERS

            Dim strValueSum As String = "ValueSum"

            ' --------------
            '
            Dim strShortFldName As String = FN_IsValid
            Dim messageFN_checkIsValid As String
            messageFN_checkIsValid = "def IsOK(val, level):"
            messageFN_checkIsValid &= vbCrLf & Space(4) & "return (val // level)"
            ' Recomputes IsValid over every row of the unit patch class, not only the rows of this
            ' parent, so rows from earlier parents are recalculated on each call.
            pVarArr = New VarArray
            pVarArr.Add(pFCUnitPatch)
            pVarArr.Add(strShortFldName)
            pVarArr.Add("IsOK(!" & strValueSum & "!," & dMinPatchVolume.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
            pVarArr.Add("Python")
            pVarArr.Add(messageFN_checkIsValid)
            pGP.Execute("CalculateField_management", pVarArr, Nothing)

        Catch ex As Exception
            If Not messages Is Nothing Then
                ShowMsgGP(messages, ex.Message, False, False, Nothing, 15)
            Else
                MsgBox(ex.ToString)
            End If
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ApStatus = -4543
        Finally
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = bOldAddOutput2Map
                pGP.OverwriteOutput = bOldOverwrite
                If strOldSnapRaster <> "" Then pGP.SetEnvironmentValue("SnapRaster", strOldSnapRaster)
            End If
            ' A forced collection runs after every parent, so unreferenced COM wrappers from this
            ' call are reclaimed before the next parent.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            ' The log always receives the parent OID and the sub-patch OIDs visited in step 0,
            ' even after a failure.
            ApConfig.Write2Log(msgAll, False, -1, True, "", Nothing)
        End Try

        Return ApStatus
    End Function

#End Region

End Class
