' Builds a leveled DEM in which the cells of each lake polygon take one fill elevation, and fills
' in the from/to node fields of a line layer. LevelDEMOld turns the selected lakes, or all lakes
' when none are selected, into a zone grid. It then gets a level per lake, either by a zonal fill
' of the scaled raw DEM or from a fill field. In the zonal case it also writes each level back to
' the lakes, and it merges the levels into the raw DEM with a conditional. GenerateFromNodeToNode
' drops any node-field indexes, hands the filling to GDBHelper.SetFromToNodeList, then rebuilds
' the indexes.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfig
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' intFactor scales the DEM before it is made integer, so it sets how many decimals the levels
    ''' keep. zUnitFactor only scales the value written to the lake attribute, not the output
    ''' raster. When debug is above zero, the intermediate grids are written out. The function
    ''' returns a success or error string, and exMessage holds the details.
    ''' </summary>
    Public Shared Function LevelDEMOld(ByVal apLayers As ApFramework.ApLayers, ByVal intFactor As Long, ByVal fillField As String, ByVal zUnitFactor As Double, ByVal filllElevOffset As Double, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGPUtilities As IGPUtilities2
        Dim intCounter As Long
        Dim fcCursor As IFeatureCursor = Nothing
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pID As Long
        Dim pSelectionSet As ISelectionSet2
        Dim blnNoSel As Boolean

        Dim volFloat As IGeoDataset
        Dim outAreaRaster As IGeoDataset
        Dim resCondGrid As IGeoDataset
        Dim pRasterLayer As IRasterLayer
        Dim fcFillDescriptor As IFeatureClassDescriptor
        Dim fcDescriptor As IFeatureClassDescriptor
        Dim pDataset As IGeoDataset

        Try
            pGPUtilities = New GPUtilities
            intCounter = 0
            Dim pUtils As New ApFramework.ApUtilsGen

            'Initializing Layer Objects
            Dim pRasterObject As IGeoDataset = CType(apLayers.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer).Raster
            Dim levelDemApLayer As ApLayer = apLayers.GetApLayerByTagName("LevelDEM")
            Dim lakeApLayer As ApLayer = apLayers.GetApLayerByTagName("Lake")
            Dim pLakeLayer As IFeatureLayer = CType(lakeApLayer.pLayer, IFeatureLayer)
            Dim lakeFClass As IFeatureClass = pLakeLayer.FeatureClass
            ' Refreshes the cached field indexes against the current class so the tag-name lookups
            ' below resolve to real columns.
            lakeApLayer.Fields.UpdateFieldsIndex(lakeFClass)
            Dim pFeat As IFeature
            Dim destLakeLevelApField As ApField = lakeApLayer.Fields.GetApFieldByTagName("LEVELELEV")

            ' All later rasters share the raw DEM's analysis environment. The Finally block
            ' restores the previous one, even after an error.
            pRasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(pRasterObject, exMessage, Nothing)

            'Looking for the selection in the sourceClass
            Dim strSelResult As String = GDBHelper.GetLayerSelection(pLakeLayer, fcCursor, pID, exMessage, pSelectionSet, blnNoSel)
            ' A non-empty result from the selection helper means failure.
            If strSelResult <> "" Then
                exMessage = "Could not get the selection set for " & lakeApLayer.Name & ",Operation cancelled!"
                Return exMessage
            End If

            If Not messages Is Nothing Then messages.AddMessage("Computing zone grid for lakes...")
            fcDescriptor = New FeatureClassDescriptor
            ' With no selection, every lake is used. An empty class returns before any raster work
            ' is done.
            If blnNoSel Then
                If lakeFClass.FeatureCount(Nothing) = 0 Then Return lakeFClass.AliasName & " is an empty feature class."
                ' The OID is the value field, so each lake burns a distinct zone value.
                fcDescriptor.Create(lakeFClass, Nothing, lakeFClass.OIDFieldName)
                fcCursor = lakeFClass.Update(Nothing, False)
            Else
                fcDescriptor.CreateFromSelectionSet(pSelectionSet, Nothing, lakeFClass.OIDFieldName)
                ' In the selection branch, the update cursor comes from the selection set. It is
                ' only walked later when fillField is empty.
                pSelectionSet.Update(Nothing, False, fcCursor)
                pSelectionSet.Refresh()
            End If

            ' Lake cells hold their OID in this zone grid and all other cells are NoData; the
            ' IsNull step below relies on that.
            pDataset = New RasterConvertHelper().ToRaster1(fcDescriptor, "GRID", pRasterAnalysisEnv)

            If Not messages Is Nothing Then messages.AddMessage("Computing fill elevation for lakes")
            If fillField = "" Then
                ' The constant raster is made float so the later division keeps fractions.
                Dim pgrConst As IGeoDataset = New RasterMakerOp().MakeConstant(intFactor, False)
                Dim pMathOps As IMathOp = New RasterMathOps
                pgrConst = pMathOps.Float(pgrConst)
                Dim volInt As IGeoDataset = pMathOps.Int(pMathOps.Times(pRasterObject, pgrConst))
                Dim pZonalOp As IZonalOp = New RasterZonalOp
                Dim pGenOp As IGeneralizeOp = New RasterGeneralizeOp
                ' Regroups the zone grid into connected regions, so the fill is computed per
                ' region.
                Dim outZoneGrid As IGeoDataset = pGenOp.RegionGroup(pDataset, True, True, False)
                ' ZonalFill gives each region the minimum scaled DEM value on its boundary.
                volFloat = pZonalOp.ZonalFill(outZoneGrid, volInt)
                ' Dividing restores the original units. For example, with intFactor 100 a boundary
                ' cell of 123.456 becomes 12345.6, then the integer 12345, then 123.45.
                volFloat = pMathOps.Divide(volFloat, pgrConst)
                pRasterLayer = New RasterLayer
                pRasterLayer.CreateFromRaster(volFloat)
                ' One tenth of the mean cell size is the tolerance passed to the interior-point
                ' helper.
                Dim rasterResolution As Double = RasterHelper.GetMeanCellSize(pRasterObject, exMessage) * 0.1
                ' Writes through the update cursor below run inside this edit session.
                pGPUtilities.SetupEditSession(lakeFClass)
                pFeat = fcCursor.NextFeature
                If Not messages Is Nothing Then messages.AddMessage("Assigning Level Elevation for the lakes...")
                Dim strGpCellValue As String
                Dim fieldIndex As Integer = fcCursor.Fields.FindField(destLakeLevelApField.Name)
                'Loop through the features
                While Not pFeat Is Nothing
                    ' Samples the fill raster at the point that
                    ' GeometryHelper.GetCentroidWithinPoly returns for the lake polygon.
                    strGpCellValue = RasterHelper.GetCellValue(GeometryHelper.GetCentroidWithinPoly(pFeat, rasterResolution, exMessage), pRasterLayer, exMessage)
                    ' A non-numeric cell value leaves the field as it was, though the feature is
                    ' still updated. For example, 123.45 with zUnitFactor 0.3048 stores 37.62756.
                    If IsNumeric(strGpCellValue) Then pFeat.Value(fieldIndex) = Val(strGpCellValue) * zUnitFactor
                    fcCursor.UpdateFeature(pFeat)
                    intCounter = intCounter + 1
                    ' Buffered updates are pushed every 2500 features and the counter restarts;
                    ' the flush after the loop writes the remainder.
                    If intCounter = 2500 Then
                        ' Call the Flush (explicit push of updated features)
                        fcCursor.Flush()
                        intCounter = 0
                    End If
                    pFeat = fcCursor.NextFeature
                End While
                If Not fcCursor Is Nothing Then fcCursor.Flush()
                pGPUtilities.CleanupEditSession(False)
                ' The cursor is released and set to Nothing here, so the Finally check skips it.
                ' The GC calls then let pending COM finalizers run.
                If Not fcCursor Is Nothing Then
                    Marshal.ReleaseComObject(fcCursor)
                    fcCursor = Nothing
                End If
                Application.DoEvents()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Else
                ' With a fill field, its values are rasterized directly as lake levels. No
                ' attribute is written and zUnitFactor is not applied.
                fcFillDescriptor = New FeatureClassDescriptor
                If blnNoSel Then
                    fcFillDescriptor.Create(lakeFClass, Nothing, fillField)
                Else
                    fcFillDescriptor.CreateFromSelectionSet(pSelectionSet, Nothing, fillField)
                End If
                volFloat = New RasterConvertHelper().ToRaster1(fcFillDescriptor, "GRID", pRasterAnalysisEnv)
            End If

            Dim pGPConditionalOp As IConditionalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
            'remove the lake ID to avoid burning
            outAreaRaster = CType(New RasterMathOps, ILogicalOp).IsNull(pDataset)
            'Master DEM
            If Not messages Is Nothing Then messages.AddMessage("Computing Level DEM...")
            ' Cells outside lakes keep the raw DEM value, for example 150.2. Lake cells take the
            ' fill level, for example 123.45.
            resCondGrid = pGPConditionalOp.Con(outAreaRaster, pRasterObject, volFloat)
            'Debug Grids
            If debug > 0 Then
                ' The debug grids go to the analysis output workspace under fixed names, so each
                ' run replaces them.
                RasterHelper.MakePermanentGrid(CType(pDataset, IRaster), pRasterAnalysisEnv.OutWorkspace.PathName, "zoneGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(CType(outAreaRaster, IRaster), pRasterAnalysisEnv.OutWorkspace.PathName, "condGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(CType(volFloat, IRaster), pRasterAnalysisEnv.OutWorkspace.PathName, "fillElevGeo", True, exMessage)
                RasterHelper.MakePermanentGrid(CType(resCondGrid, IRaster), pRasterAnalysisEnv.OutWorkspace.PathName, "burnGeo", True, exMessage)
            End If
            '------------------------
            'Output


            'USe the apLayer utility
            Dim strFinalPath As String = Nothing
            ' The output location comes from the LevelDEM layer definition, and the grid is saved
            ' under that layer's name.
            GDBHelper.GetApLayerFullPath(levelDemApLayer, strFinalPath)
            RasterHelper.MakePermanentGrid(CType(resCondGrid, IRaster), strFinalPath, levelDemApLayer.Name, True, exMessage)

            LevelDEMOld = "Level DEM operation successfully completed!"

            Return LevelDEMOld


        Catch ex As Exception
            ' Closes the edit session if the failure happened mid-loop. The full exception text is
            ' both stored and returned.
            If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(False)
            exMessage = ex.ToString
            Return exMessage

        Finally
            If Not fcCursor Is Nothing Then
                Marshal.ReleaseComObject(fcCursor)
                fcCursor = Nothing
            End If
            If Not pRasterAnalysisEnv Is Nothing Then
                pRasterAnalysisEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
    End Function


    ''' <summary>
    '''   Verifies the existence of a FROMNODE and TONODE tagname field and populates both with FeatureID. If they don't 
    '''   exist, return an error message and exit
    ''' </summary>
    ''' <param name="lineApLayer">Prirefen layer with FROMNODE, TONODE tagnames.</param>
    Public Overloads Shared Function GenerateFromNodeToNode(ByVal lineApLayer As ApFramework.ApLayer, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal sPrecisionFormat As String = "0.000000") As String
        Dim pFlowlinesFC As IFeatureClass
        Dim hydroVersion As String

        Dim pLineLayer As IFeatureLayer
        Dim iFROMNODE As Integer
        Dim iTONODE As Integer
        Dim t1 As Long = Date.Now.Ticks

        Try
            pLineLayer = CType(lineApLayer.pLayer, IFeatureLayer)
            pFlowlinesFC = pLineLayer.FeatureClass
            Dim pFromNodeField As ApField = lineApLayer.Fields.GetApFieldByTagName("FROMNODE")
            Dim pToNodeField As ApField = lineApLayer.Fields.GetApFieldByTagName("TONODE")
            ' Both tag names must be defined on the layer before any index work starts.
            If pFromNodeField Is Nothing Or pToNodeField Is Nothing Then
                exMessage = "Problem with the field definition,Operation cancelled!"
                Return exMessage
            End If
            ' The fields must also exist in the feature class itself, where a missing field gives
            ' an index below zero.
            Dim fromFieldIndex As Integer = pFlowlinesFC.FindField(pFromNodeField.Name)
            iTONODE = pFlowlinesFC.FindField(pToNodeField.Name)
            If fromFieldIndex < 0 Or iTONODE < 0 Then
                exMessage = "Problem with the field definition,Operation cancelled!"
                Return exMessage
            End If

            Dim pVarArray As IVariantArray
            Dim pGP As IGeoProcessor


            pGP = New GeoProcessorClass
            ' An existing index named after the field plus _Index is removed first, so the
            ' matching AddIndex below does not meet a name already in use. Exceptions while
            ' removing it are swallowed and processing goes on.
            If ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFlowlinesFC, pFromNodeField.Name & "_Index") = True Then
                Try
                    pVarArray = New VarArray
                    '    'Set the Parameter for the RemoveIndex Tool 
                    pVarArray.Add(pLineLayer)
                    pVarArray.Add(pFromNodeField.Name & "_Index")
                    pGP.Execute("RemoveIndex_management", pVarArray, trackcancel)
                Catch ex As Exception

                End Try

            End If
            If ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFlowlinesFC, pToNodeField.Name & "_Index") = True Then
                Try
                    pVarArray = New VarArray
                    '    'Set the Parameter for the RemoveIndex Tool 
                    pVarArray.Add(pLineLayer)
                    pVarArray.Add(pToNodeField.Name & "_Index")
                    pGP.Execute("RemoveIndex_management", pVarArray, trackcancel)
                Catch ex As Exception

                End Try

            End If

            ' The time shown is the elapsed time since t1, converted from ticks to seconds
            ' (10,000,000 ticks per second).
            If Not messages Is Nothing Then messages.AddMessage("Done with field indexes processing.  Populating " & pFromNodeField.Name & " and " & pToNodeField.Name & " fields...  dt." & ApConfigBasic.GetDSMsg(t1, -1, 10000000, "0.00", "s"))

            ' Filling the node fields is fully delegated here. The field names and the precision
            ' format are passed through unchanged.
            iFROMNODE = GDBHelper.SetFromToNodeList(pFlowlinesFC, debug, trackcancel, messages, exMessage, pFromNodeField.Name, pToNodeField.Name, hydroVersion, sPrecisionFormat)

            'Add and Compute a FNODE Index.
            pVarArray = New VarArray
            '    'Set the Parameter for the AddIndex Tool - add lng index
            pVarArray.Add(pLineLayer)
            pVarArray.Add(pFromNodeField.Name)
            pVarArray.Add(pFromNodeField.Name & "_Index")
            pVarArray.Add("NON_UNIQUE")
            pVarArray.Add("ASCENDING")
            ' Adds a non-unique ascending index with the same name the removal step checks for, so
            ' a rerun drops and rebuilds it.
            pGP.Execute("AddIndex_management", pVarArray, trackcancel)

            '    'Add and Compute a TNODE Index.
            pVarArray = New VarArray
            '    'Set the Parameter for the AddIndex Tool - add lng index
            pVarArray.Add(pLineLayer)
            pVarArray.Add(pToNodeField.Name)
            pVarArray.Add(pToNodeField.Name & "_Index")
            pVarArray.Add("NON_UNIQUE")
            pVarArray.Add("ASCENDING")
            pGP.Execute("AddIndex_management", pVarArray, trackcancel)

        Catch ex As Exception
            ' Exceptions come back as their full text. On success, the function reaches its end
            ' without a Return, so callers receive Nothing.
            exMessage = ex.ToString
            Return exMessage

        Finally
            ' The feature class reference is released on both the success path and the error path.
            If Not pFlowlinesFC Is Nothing Then
                Marshal.ReleaseComObject(pFlowlinesFC)
                pFlowlinesFC = Nothing
            End If
        End Try
    End Function

End Class
