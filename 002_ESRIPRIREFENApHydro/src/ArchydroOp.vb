Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO
Imports System.Runtime.InteropServices.Marshal

Partial Public Class ArcHydroOp

    Private Shared j As Integer
    Private Shared i As Integer
    Private Shared s As String
    Public Const C_LastCellFdir As Integer = -255
    Private Shared agreeStrTempDataset As Object

    Private Const _ClassName As String = "ArcHydroOp"

#Region "Delineation Operations"

#Region "Common Delineation Functions"

    ''' <summary>
    ''' A common function to delineated from a full source grid, not only raster.
    ''' </summary>
    ''' <param name="workspace"></param>
    ''' <param name="sourceGeo"></param>
    ''' <param name="flowDirGeo"></param>
    ''' <param name="catchmentFC"></param>
    ''' <param name="adjCatchmentFC"></param>
    ''' <param name="catGridIDFieldName"></param>
    ''' <param name="adjCatGridIDFieldName"></param>
    ''' <param name="sourceType"></param>
    ''' <returns>A watershed geometry if successful, Nothing othewise</returns>
    ''' <remarks></remarks>
    Public Shared Function WatershedDelineate(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal sourceGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal flowDirGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal catchmentFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal adjCatchmentFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal catGridIDFieldName As String, ByVal adjCatGridIDFieldName As String, ByVal sourceType As esriGeometryType, ByRef exceptionMessage As String) As ESRI.ArcGIS.Geometry.IGeometry
        Dim rasterAnalysisEnv As IRasterAnalysisEnvironment = Nothing
        Try
            ' The analysis environment is taken from the flow direction raster, so the watershed
            ' raster is built on its cells. Finally restores the previous environment even after
            ' an early return or an error.
            rasterAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(flowDirGeo, exceptionMessage, Nothing)
            ' A non-empty exceptionMessage is the failure signal throughout, so callers must pass
            ' in an empty string.
            If exceptionMessage <> "" Then
                Return Nothing
            End If

            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry

            ' The callee takes the flow direction before the source, so flowDirGeo and sourceGeo
            ' are passed in the reverse of this function's parameter order.
            geometry = WshDelineateFromAggWsh(workspace, flowDirGeo, sourceGeo, catchmentFC, adjCatchmentFC, catGridIDFieldName, adjCatGridIDFieldName, sourceType, exceptionMessage)

            If exceptionMessage <> "" Then
                Return Nothing
            End If

            If geometry Is Nothing Then
                exceptionMessage = "No delineated watershed returned!"

                Return Nothing
            End If

            Return geometry

        Catch ex As Exception
            ' This Catch leaves exceptionMessage unchanged, so a Nothing result must be treated as
            ' failure even when the message is empty.
            Return Nothing
        Finally
            If Not rasterAnalysisEnv Is Nothing Then
                rasterAnalysisEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Wshed Delineation function used to delineate a watershed from an aggregated 
    ''' watershed feature class as per the sourceGeoExtent. Use the aggregated
    ''' watershed information to extract the correct catchments
    ''' </summary>
    ''' <param name="geoFlowDir"></param>
    ''' <param name="geoSrc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WshDelineateFromAggWsh(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal geoFlowDir As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal geoSrc As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal wshFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal aggWshFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal wshIDFldName As String, ByVal aggWshIDFldName As String, ByVal sourceType As esriGeometryType, ByRef exceptionMessage As String) As ESRI.ArcGIS.Geometry.IGeometry
        Dim wshSrcFeatCursor As IFeatureCursor
        Dim tempRasterDataset As IDataset
        Dim tempRasterDatasetName As String = "PourWshTemp"
        Dim errorReturn As IGeometry = Nothing

        Try
            Dim geoWshResult As IGeoDataset
            Dim convertOp As IConversionOp

            Dim hydOpDelineateWshSrc As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
            hydOpDelineateWshSrc = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            ' The watershed raster gives each cell the value of the source zone it drains to, so
            ' the conversion can yield several polygons.
            geoWshResult = hydOpDelineateWshSrc.Watershed(geoFlowDir, geoSrc)

            '---convert raster to polygon for the results
            convertOp = New RasterConversionOp

            Dim apGen As New ApUtilsGen()

            '---if Temp result file exists, delete it
            tempRasterDataset = apGen.GetDatasetByName(0, "", "", tempRasterDatasetName, esriDatasetType.esriDTFeatureClass, workspace)
            ' An existing PourWshTemp is removed, or a unique name is taken if it cannot be
            ' deleted, so the conversion below can create its output under the chosen name.
            If Not tempRasterDataset Is Nothing Then
                '---the temp dataset exits
                If tempRasterDataset.CanDelete Then
                    '---delete the dataset
                    tempRasterDataset.Delete()
                Else
                    '---find another name
                    tempRasterDatasetName = apGen.GetUniqueFeatureClassName(workspace, tempRasterDatasetName)
                End If
            End If

            '---convert a source catchment grid to PourWshTemp polygon FC
            tempRasterDataset = convertOp.RasterDataToPolygonFeatureData(geoWshResult, workspace, tempRasterDatasetName, False)
            ' The conversion was asked not to simplify, so polygon edges follow the cell
            ' boundaries of the watershed grid.
            wshSrcFeatCursor = DirectCast(tempRasterDataset, IFeatureClass).Search(Nothing, False)

            'Note: There can be multiple features in the tempfc, so dissolve them into a single one.
            Dim wshPoly As IFeature = wshSrcFeatCursor.NextFeature
            Dim wshPolyGeom As IGeometry
            Dim geomSource As IGeometry = Nothing
            Dim samplePtCount As Long = 1
            Dim samplePtPoly As IFeature = Nothing

            ' With no features the loop never runs and geomSource stays Nothing.
            Do While Not wshPoly Is Nothing
                wshPolyGeom = wshPoly.ShapeCopy
                If samplePtCount = 1 Then
                    geomSource = wshPolyGeom
                    samplePtPoly = wshPoly 'for editing purpose
                Else
                    Dim symDiffGeom As IGeometry
                    ' Each later polygon is unioned onto the first feature's current shape, and
                    ' the result is set back on that feature. After the loop, geomSource holds the
                    ' union of all polygons, and so does the first row of the temporary class.
                    symDiffGeom = DirectCast(samplePtPoly.ShapeCopy, ESRI.ArcGIS.Geometry.ITopologicalOperator2).Union(wshPolyGeom)
                    geomSource = symDiffGeom
                End If
                samplePtCount = samplePtCount + 1
                ' The next pass unions onto samplePtPoly.ShapeCopy, so the running union must be
                ' on samplePtPoly before the cursor moves on. The stored row belongs to the
                ' temporary class that Finally deletes.
                samplePtPoly.Shape = geomSource
                samplePtPoly.Store()

                wshPoly = wshSrcFeatCursor.NextFeature
            Loop

            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            Return GeometryHelper.SimplifyGeometry(geomSource, 100)

        Catch ex As Exception
            ' The stack trace is appended after a comma, giving callers more than the message
            ' text.
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return errorReturn
        Finally
            ' The earlier release sets the cursor to Nothing, so it is released at most once.
            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            ''---delete the dataset
            If Not tempRasterDataset Is Nothing AndAlso tempRasterDataset.CanDelete Then
                ' The temporary class is removed on success and on failure. The returned geometry
                ' is built from shape copies and unions, not from the stored rows.
                tempRasterDataset.Delete()
            End If
        End Try
    End Function

    ''' <summary>
    ''' To delineate watershed from the source (p) point/snap point grid.
    ''' The flow will follow the increasing sequence of FAC or upDrainM* grids.
    ''' 
    ''' Input Parameters
    ''' -------------------
    ''' tempDir: The temp directory to hold the workspace that will hold the 
    '''             watershed and the watershed polygon. It will be the temp raster workspace
    '''             if tempDir is "". tempDir will not end with any SYMBOL
    ''' sourceGridFullPath: The full path to the source grid that will be the pour points
    ''' flowdirFullPath: The full path to the flow direction grid that control the delineation.
    '''                  This cannot be the clipped flow direction raster that will result in wrong
    '''                  delineation of the watershed at the edge of the flow direction raster
    ''' 
    '''     _______________________
    '''     |          __          |
    '''     |         |  |         |
    '''     |         |  |         |
    '''     |_________|__|_________|
    ''' Define the blank region is not accessible by flow direction,
    ''' Define __ means accessible by flow direction,
    ''' If clipped flow direction grid is used, the pour points that fall in the blank region 
    ''' will result in wrong delineation w/ clik of the boundary.
    ''' </summary>
    ''' <param name="tempdir">The full path to the process temp workspace</param>
    ''' <param name="flowDirGeo"></param>
    ''' <param name="flowdirFullPath"></param>
    ''' <param name="sourceGridFullPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WatershedDelineateForPoints(ByVal tempdir As String, ByVal sourceGridFullPath As String, ByVal flowDirGeo As IGeoDataset, ByVal flowdirFullPath As String, ByRef exceptionMessage As String) As ESRI.ArcGIS.Geometry.IGeometry

        Try
            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry

            ' A message already set on entry makes this return Nothing at once, so pass an empty
            ' string.
            If exceptionMessage <> "" Then
                Return Nothing
            End If

            geometry = WshDelineateFromAggWshForPoints(tempdir, flowDirGeo, flowdirFullPath, sourceGridFullPath, exceptionMessage)

            If exceptionMessage <> "" Then
                Return Nothing
            End If

            If geometry Is Nothing Then
                exceptionMessage = "No delineated watershed returned!"

                Return Nothing
            End If

            Return geometry

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        End Try
    End Function

    Public Shared Function WshDelineateFromAggWshForPoints(ByVal tempdir As String, ByVal geoFlowDir As IGeoDataset, ByVal flowdirFullPath As String, ByVal sourceGridFullPath As String, ByRef exceptionMessage As String) As ESRI.ArcGIS.Geometry.IGeometry

        Dim wshSrcFeatCursor As IFeatureCursor
        Dim tempRasterDataset As IDataset
        Dim dissolvedWshGeom As IGeometry 'A known bug of union with the first feature, so skip it.
        Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim tempAddOutputToMap As Boolean
        Dim tempOverwrite As Boolean
        Dim tempExtent As String
        Dim tempSnapRaster As String
        Dim apGen As New ApUtilsGen()

        Try

            Dim pFeature As IFeature
            Dim pGeometry As IGeometry
            Dim iFeatCount As Long
            Dim wsCode As Long
            Dim wsCodeIndex As Long

            Dim pGPUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            If tempdir = "" Then
                tempdir = RasterHelper.GetTempRasterWorkspace("")
            End If

            ' The current settings are saved before being changed so Finally can put them back.
            ' While this runs, outputs stay off the map and the temporary outputs may be
            ' overwritten.
            tempAddOutputToMap = pGP.AddOutputsToMap
            tempOverwrite = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            tempExtent = pGP.GetEnvironmentValue("Extent")
            ' The Extent environment takes "XMin YMin XMax YMax" separated by spaces. For an
            ' extent from (0, 0) to (1000, 500) the string is "0 0 1000 500".
            Dim sExtents As String = geoFlowDir.Extent.XMin & " " & geoFlowDir.Extent.YMin & " " & geoFlowDir.Extent.XMax & " " & geoFlowDir.Extent.YMax
            pGP.SetEnvironmentValue("Extent", sExtents)
            tempSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            ' Snapping to the flow direction raster keeps the output cells aligned with the flow
            ' direction cells. The extent covers the whole flow direction raster rather than
            ' whatever extent an earlier tool left.
            pGP.SetEnvironmentValue("SnapRaster", flowdirFullPath)

            Dim pVarArray As IVariantArray = New VarArray

            ' GetTempFileName creates an empty file in the system temp folder and returns its
            ' path. Only the bare name is kept, e.g. "tmp1A2B.tmp" becomes "tmp1A2B", giving the
            ' watershed grid a name unlikely to clash. s is Shared, so it holds one value for
            ' every call.
            s = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            ' The separator is added here, so tempdir must not end with one.
            s = tempdir & "\" & s

            pVarArray.Add(flowdirFullPath)
            pVarArray.Add(sourceGridFullPath)
            pVarArray.Add(s)
            ' VALUE is the field of the source grid that supplies the pour point values.
            pVarArray.Add("VALUE")

            Dim IsExist As Boolean = False
            ' The arguments follow the Watershed tool order: flow direction, pour point data,
            ' output raster, pour point field.
            pGP.Execute("Watershed_sa", pVarArray, Nothing)

            '-- Convert Watershed to polygon
            Dim arcHydroTempWSPFullPath As String
            Dim pWSP_fc As IFeatureClass
            Dim pRasterWorkspace As IWorkspace
            ' The polygon output goes into a file geodatabase named AHTemp.gdb under tempdir,
            ' which is opened if present or created otherwise.
            pRasterWorkspace = apGen.Try2OpenOrCreateFileGDB(tempdir, "AHTemp.gdb", 0, IsExist, Nothing, True)
            arcHydroTempWSPFullPath = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            arcHydroTempWSPFullPath = pRasterWorkspace.PathName & "\" & arcHydroTempWSPFullPath
            pVarArray = New VarArray
            pVarArray.Add(s)
            pVarArray.Add(arcHydroTempWSPFullPath)
            ' NO_SIMPLIFY keeps polygon edges on cell boundaries, and VALUE is the raster field
            ' written to the polygons.
            pVarArray.Add("NO_SIMPLIFY")
            pVarArray.Add("VALUE")
            pGP.Execute("RasterToPolygon_conversion", pVarArray, Nothing)

            '----- Dissolve all polygons as one
            pWSP_fc = pGPUtil.OpenFeatureClassFromString(arcHydroTempWSPFullPath)
            wshSrcFeatCursor = pWSP_fc.Search(Nothing, False)
            pFeature = wshSrcFeatCursor.NextFeature
            ' iFeatCount counts only polygons that are kept, so the first nonzero polygon seeds
            ' the union.
            iFeatCount = 1 'Avoid the polygon with ID=0  
            '---get the first WatershedCode
            wsCodeIndex = pWSP_fc.Fields.FindField("Grid_Code")
            ' The value field of the converted polygons may be named either Grid_Code or GridCode,
            ' so both names are tried.
            If wsCodeIndex = -1 Then
                wsCodeIndex = pWSP_fc.Fields.FindField("GridCode")
            End If
            Do While Not pFeature Is Nothing
                wsCode = CInt(pFeature.Value(wsCodeIndex))
                ' Polygons with value 0 are left out of the union. If no polygon has a nonzero
                ' value, dissolvedWshGeom stays Nothing.
                If wsCode <> 0 Then
                    pGeometry = pFeature.ShapeCopy
                    If iFeatCount = 1 Then
                        dissolvedWshGeom = pGeometry
                    Else
                        ' Here the union is kept only in memory; the temporary feature class is
                        ' not edited.
                        dissolvedWshGeom = DirectCast(pGeometry, ESRI.ArcGIS.Geometry.ITopologicalOperator2).Union(dissolvedWshGeom)
                    End If
                    iFeatCount = iFeatCount + 1
                End If
                pFeature = wshSrcFeatCursor.NextFeature
            Loop

            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            Return GeometryHelper.SimplifyGeometry(dissolvedWshGeom, 100)

        Catch ex As Exception
            exceptionMessage = ex.Message
            Return Nothing
        Finally
            'reset the geoprocessor environment for other tools to get correct the jobmessages
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = tempAddOutputToMap
                pGP.OverwriteOutput = tempOverwrite
                pGP.SetEnvironmentValue("Extent", tempExtent)
                pGP.SetEnvironmentValue("SnapRaster", tempSnapRaster)
            End If

            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If
            ''---delete the dataset
            If Not tempRasterDataset Is Nothing AndAlso tempRasterDataset.CanDelete Then
                tempRasterDataset.Delete()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Function used to delineate a watershed from an aggregated watershed feature
    ''' class (wshFC) as per the source grid (sourceGeo).
    ''' This version calls the Hydrology Op Watershed function followed by
    ''' RasterToPolygon conversion and then union the features to merge multiple
    ''' results.
    ''' </summary>
    ''' <param name="sourceGeo"></param>
    ''' <param name="flowDirGeo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WatershedDelineateForPolygons(ByVal workspace As IWorkspace, ByVal sourceGeo As IGeoDataset, ByVal flowDirGeo As IGeoDataset, ByRef exceptionMessage As String) As IGeometry
        Dim rasterAnalysisEnv As IRasterAnalysisEnvironment = Nothing

        Try
            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry

            geometry = WshDelineateFromAggWshForPolygons(workspace, flowDirGeo, sourceGeo, exceptionMessage)

            If exceptionMessage <> "" Then
                Return Nothing
            End If

            If geometry Is Nothing Then
                exceptionMessage = "No delineated watershed returned!"

                Return Nothing
            End If

            Return geometry

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
            If Not rasterAnalysisEnv Is Nothing Then
                rasterAnalysisEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
    End Function
    Public Shared Function WshDelineateFromAggWshForPolygons(ByVal flowDirGeo As IGeoDataset, ByVal flowDirFullPath As String, ByVal sourcegridfullpath As String, ByRef exceptionMessage As String, Optional ByRef tempDir As String = "") As ESRI.ArcGIS.Geometry.IGeometry

        Dim wshSrcFeatCursor As IFeatureCursor
        Dim tempRasterDataset As IDataset
        Dim dissolvedWshGeom As IGeometry
        Dim topOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim samplePolyFeature As IFeature
        Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim tempAddOutputToMap As Boolean
        Dim tempOverwrite As Boolean
        Dim tempExtent As String
        Dim tempSnapRaster As String
        Dim apGen As New ApUtilsGen()

        Try

            Dim pFeature As IFeature
            Dim pGeometry As IGeometry
            Dim iFeatCount As Long
            Dim IsExist As Boolean

            Dim pGPUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            tempAddOutputToMap = pGP.AddOutputsToMap
            tempOverwrite = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True

            tempExtent = pGP.GetEnvironmentValue("Extent")
            Dim sExtents As String = flowDirGeo.Extent.XMin & " " & flowDirGeo.Extent.YMin & " " & flowDirGeo.Extent.XMax & " " & flowDirGeo.Extent.YMax
            pGP.SetEnvironmentValue("Extent", sExtents)
            tempSnapRaster = pGP.GetEnvironmentValue("SnapRaster")
            pGP.SetEnvironmentValue("SnapRaster", flowDirFullPath)

            Dim pVarArray As IVariantArray = New VarArray
            Dim arcHydroTempGridFullPath As String


            If tempDir = "" Then
                tempDir = RasterHelper.GetTempRasterWorkspace("")
            End If

            arcHydroTempGridFullPath = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            ' No separator is inserted here, so a tempDir passed in must already end with one for
            ' the grid to be written inside that folder.
            arcHydroTempGridFullPath = tempDir & arcHydroTempGridFullPath


            pVarArray.Add(flowDirFullPath)
            pVarArray.Add(sourcegridfullpath)
            pVarArray.Add(arcHydroTempGridFullPath)
            pVarArray.Add("VALUE")
            pGP.Execute("Watershed_sa", pVarArray, Nothing)

            '-- Convert Watershed to polygon
            Dim arcHydroTempWSPFullPath As String
            Dim pRasterWorkspace As IWorkspace
            pRasterWorkspace = apGen.Try2OpenOrCreateFileGDB(tempDir, "AHTemp.gdb", 0, IsExist, Nothing, True)
            arcHydroTempWSPFullPath = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName())
            arcHydroTempWSPFullPath = pRasterWorkspace.PathName & "\" & arcHydroTempWSPFullPath
            pVarArray = New VarArray
            pVarArray.Add(arcHydroTempGridFullPath)
            pVarArray.Add(arcHydroTempWSPFullPath)
            pVarArray.Add("NO_SIMPLIFY")
            pVarArray.Add("VALUE")
            pGP.Execute("RasterToPolygon_conversion", pVarArray, Nothing)

            '----- Dissolve all polygons as one
            wshSrcFeatCursor = pGPUtil.OpenFeatureClassFromString(arcHydroTempWSPFullPath).Search(Nothing, False)
            pFeature = wshSrcFeatCursor.NextFeature
            iFeatCount = 1
            Do While Not pFeature Is Nothing
                pGeometry = pFeature.ShapeCopy
                If iFeatCount = 1 Then
                    dissolvedWshGeom = pGeometry
                    samplePolyFeature = pFeature
                Else
                    ' topOp is a copy of the current union. Each new polygon is unioned onto it,
                    ' and the result is stored on the first feature, so the running union lives
                    ' there.
                    topOp = samplePolyFeature.ShapeCopy
                    dissolvedWshGeom = topOp.Union(pGeometry)

                End If
                iFeatCount = iFeatCount + 1
                samplePolyFeature.Shape = dissolvedWshGeom
                samplePolyFeature.Store()
                pFeature = wshSrcFeatCursor.NextFeature
            Loop
            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            Return GeometryHelper.SimplifyGeometry(dissolvedWshGeom, 100)

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If
            ''---delete the dataset
            If Not tempRasterDataset Is Nothing AndAlso tempRasterDataset.CanDelete Then
                tempRasterDataset.Delete()
            End If
            ' Only the last shape copy is released here; the returned geometry is the separate
            ' object produced by Union.
            If Not topOp Is Nothing Then
                ReleaseComObject(topOp)
                topOp = Nothing
            End If

            'reset the geoprocessor environment for other tools to get correct the jobmessages
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = tempAddOutputToMap
                pGP.OverwriteOutput = tempOverwrite
                pGP.SetEnvironmentValue("Extent", tempExtent)
                pGP.SetEnvironmentValue("SnapRaster", tempSnapRaster)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Function used to delineate a watershed directing to the given single-cell-wide
    ''' Stream feature created with Hydrology Op Watershed function (sourceGeo).
    ''' This version calls the Hydrology Op Watershed function followed by
    ''' RasterToPolygon conversion and then union the features to merge multiple
    ''' results.
    ''' </summary>
    ''' <param name="geoFlowDir"></param>
    ''' <param name="geoSrc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WshDelineateFromSourceGeo(ByVal workspace As IWorkspace, ByVal geoFlowDir As IGeoDataset, ByVal geoSrc As IGeoDataset, ByRef exceptionMessage As String) As IGeometry
        Dim wshSrcFeatCursor As IFeatureCursor
        Dim tempRasterDataset As IDataset

        Try
            Dim geoWshResult As IGeoDataset
            Dim convertOp As IConversionOp

            Dim hydOpDelineateWshSrc As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
            hydOpDelineateWshSrc = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            geoWshResult = hydOpDelineateWshSrc.Watershed(geoFlowDir, geoSrc)

            '---convert raster to polygon for the results
            convertOp = New RasterConversionOp

            Dim apGen As New ApUtilsGen

            '---if Temp result file exists, delete it
            tempRasterDataset = apGen.GetDatasetByName(0, "", "", _
            "PourWshTemp", esriDatasetType.esriDTFeatureClass, workspace)
            ' Unlike WshDelineateFromAggWsh, an undeletable PourWshTemp here ends the call with an
            ' error instead of switching to another name.
            If Not tempRasterDataset Is Nothing Then
                '---the temp dataset exits
                If tempRasterDataset.CanDelete Then
                    '---delete the dataset
                    tempRasterDataset.Delete()
                Else
                    '---report error
                    exceptionMessage = "Could not delete the temporary grid PourWshTemp from workspace " & workspace.PathName & "!"

                    Return Nothing
                End If
            End If

            '---convert a source catchment grid to PourWshTemp polygon FC
            tempRasterDataset = convertOp.RasterDataToPolygonFeatureData(geoWshResult, workspace, "PourWshTemp", False)
            wshSrcFeatCursor = DirectCast(tempRasterDataset, IFeatureClass).Search(Nothing, False)
            'Note: There can be multiple features in the tempfc, so dissolve them into a single one.
            Dim wshPoly As IFeature = wshSrcFeatCursor.NextFeature
            Dim wshPolyGeom As IGeometry
            Dim geomSource As IGeometry
            Dim samplePtCount As Long = 1
            Dim samplePtPoly As IFeature

            Do While Not wshPoly Is Nothing
                wshPolyGeom = wshPoly.ShapeCopy
                If samplePtCount = 1 Then
                    geomSource = wshPolyGeom
                    samplePtPoly = wshPoly 'for editing purpose
                Else
                    Dim symDiffGeom As IGeometry
                    symDiffGeom = DirectCast(samplePtPoly.ShapeCopy, ESRI.ArcGIS.Geometry.ITopologicalOperator2).Union(wshPolyGeom)
                    geomSource = symDiffGeom
                End If
                samplePtCount = samplePtCount + 1
                samplePtPoly.Shape = geomSource
                samplePtPoly.Store()

                wshPoly = wshSrcFeatCursor.NextFeature
            Loop

            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            ' After the loop samplePtPoly carries the union. With an empty cursor it is Nothing,
            ' this call throws, and the Catch reports the error.
            Dim geometrySource As IGeometry = GeometryHelper.SimplifyGeometry(samplePtPoly.ShapeCopy, 100)
            If Not geometrySource Is Nothing Then
                Return geometrySource
            Else
                wshSrcFeatCursor = Nothing
                Return Nothing
            End If

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
            If Not wshSrcFeatCursor Is Nothing Then
                ReleaseComObject(wshSrcFeatCursor)
                wshSrcFeatCursor = Nothing
            End If

            ''---delete the dataset
            If Not tempRasterDataset Is Nothing AndAlso tempRasterDataset.CanDelete Then
                tempRasterDataset.Delete()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Function used to merge pourwsh features that are spatially inside the wsh feature 
    ''' of interest with the 2-formed/watershed feature.
    ''' </summary>
    ''' <param name="wshLocalFeature"></param>
    ''' <param name="aggWshFC"></param>
    ''' <param name="wshFC"></param>
    ''' <param name="wshIDFldName"></param>
    ''' <param name="aggWshIDFldName"></param>
    ''' <param name="exceptionMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function MergePolyFeature(ByVal wshFC As IFeatureClass, ByVal aggWshFC As IFeatureClass, ByVal wshLocalFeature As IFeature, ByVal wshIDFldName As String, ByVal aggWshIDFldName As String, ByRef exceptionMessage As String) As IGeometry
        ' This takes every feature of wshFC that touches or overlaps the local feature and finds
        ' the aggregated feature whose ID equals that feature's ID. It then unions that aggregated
        ' shape into a copy of the local feature.
        Dim spaFilter As ISpatialFilter

        Try
            '---set the spatial filter
            spaFilter = New SpatialFilterClass
            spaFilter.Geometry = wshLocalFeature.ShapeCopy
            spaFilter.GeometryField = wshFC.ShapeFieldName
            ' Intersects also matches features that only share a boundary with the local feature.
            spaFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            'search for features
            Dim srchFeatCursor As IFeatureCursor = wshFC.Search(CType(spaFilter, IQueryFilter), False)

            Dim feat As IFeature
            Dim wshIDFldVal As Long
            Dim wshIDFldIdx As Long = wshFC.FindField(wshIDFldName)
            Dim aggWshIDFldIdx As Long = aggWshFC.FindField(aggWshIDFldName)

            Dim attribFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
            Dim aggWshpFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pUnionPolyGeom As ITopologicalOperator2

            '---for operations below, merge the inside features into the local feature if any
            pUnionPolyGeom = wshLocalFeature.ShapeCopy

            feat = srchFeatCursor.NextFeature

            '---loop through the search result
            Do While Not feat Is Nothing
                '---get the PourWsh ID
                If Not IsDBNull(feat.Value(wshIDFldIdx)) Then
                    '---we have a valid pWsh ID
                    wshIDFldVal = CType(feat.Value(wshIDFldIdx), Long)
                    '---combine the geometry of the current pour point feature (if any) with this feature
                    attribFilter = New QueryFilterClass
                    ' Features with a null ID were skipped above. The ID is written unquoted, so
                    ' the aggregated ID field must be numeric; a field ID with value 42 gives "ID
                    ' = 42". Only the first matching aggregated feature is used.
                    attribFilter.WhereClause = aggWshIDFldName & " = " & wshIDFldVal & ""

                    'search for features
                    Dim aggFeatCursor As IFeatureCursor = aggWshFC.Search(CType(attribFilter, IQueryFilter), False)

                    '---should be only one feature
                    aggWshpFeature = aggFeatCursor.NextFeature

                    'merge the geometry
                    If Not aggWshpFeature Is Nothing Then
                        'Note: dissolve the internal boundary for aggregated watershed
                        pUnionPolyGeom = DirectCast(GeometryHelper.SimplifyGeometry(pUnionPolyGeom.Union(aggWshpFeature.ShapeCopy), 100), ESRI.ArcGIS.Geometry.ITopologicalOperator2)
                    End If
                End If

                feat = srchFeatCursor.NextFeature
            Loop

            ' Each union was simplified at once, dissolving the shared boundary before the next
            ' one is added.
            Return CType(pUnionPolyGeom, IGeometry)

        Catch ex As Exception
            ' Errors here return Nothing without setting a message.
            Return Nothing
        Finally
        End Try
    End Function

#End Region

#Region "Raster Processing"
    ''' <summary>
    ''' Function to generate stream grid using Con statement from given
    ''' input grid and threshold value.
    ''' </summary>
    ''' <param name="flowAccGeo"></param>
    ''' <param name="streamThreshold"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateStreamGrid(ByVal flowAccGeo As IGeoDataset, ByVal streamThreshold As Double, ByRef exceptionMessage As String) As IGeoDataset
        Try
            Dim rMakerOp As IRasterMakerOp = New RasterMakerOp
            ' True makes the threshold an integer constant, so give a whole-number threshold.
            Dim geoMaker As IGeoDataset = rMakerOp.MakeConstant(streamThreshold, True)

            Dim rMathOps As ILogicalOp = New RasterMathOps
            ' GreaterThan yields 1 where the threshold exceeds flow accumulation. SetNull then
            ' turns those cells into NoData and the rest into 1. With a threshold of 1000, a cell
            ' at 1000 or more becomes 1 and a cell at 999 becomes NoData.
            Dim geoGreat As IGeoDataset = rMathOps.GreaterThan(geoMaker, flowAccGeo)

            geoMaker = rMakerOp.MakeConstant(1, True)

            Dim rCondOp As IConditionalOp = New RasterConditionalOp
            Dim geoSetNull As IGeoDataset = rCondOp.SetNull(geoGreat, geoMaker)
            Dim mathOp As IMathOp = New RasterMathOps
            ' Int makes the stream grid integer-valued.
            geoSetNull = mathOp.Int(geoSetNull)

            Return geoSetNull

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Function used to generate best linking of raster streams.
    ''' </summary>
    ''' <param name="streamGeo"></param>
    ''' <param name="flowDirGeo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateStreamLinkGrid(ByVal streamGeo As IGeoDataset, ByVal flowDirGeo As IGeoDataset, ByRef exceptionMessage As String) As IGeoDataset
        Dim hydrolOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
        Dim geoStreamLink As IGeoDataset

        Try
            hydrolOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            ' StreamLink gives each stream segment between junctions its own value.
            geoStreamLink = hydrolOp.StreamLink(streamGeo, flowDirGeo)

            Return geoStreamLink

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Function used to convert hydrology stream grid to feature dataset.
    ''' </summary>
    ''' <param name="streamLinkGeo"></param>
    ''' <param name="flowDirGeo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateStreamFeatureClass(ByVal streamLinkGeo As IGeoDataset, ByVal flowDirGeo As IGeoDataset, ByRef exceptionMessage As String) As IGeoDataset
        Dim hydrolOp As ESRI.ArcGIS.SpatialAnalyst.IHydrologyOp
        Dim geoStreamFC As IGeoDataset

        Try
            hydrolOp = New ESRI.ArcGIS.SpatialAnalyst.RasterHydrologyOp
            ' False keeps the line vertices unsimplified.
            geoStreamFC = hydrolOp.StreamToFeature(streamLinkGeo, flowDirGeo, False)

            Return geoStreamFC

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        Finally
        End Try
    End Function
#End Region


End Class
