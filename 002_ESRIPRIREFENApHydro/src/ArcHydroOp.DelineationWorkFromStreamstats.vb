' Delineates a watershed for one input point from the prepared rasters and catchment polygons of a
' single HUC folder. It writes the result as a pour point feature and watershed polygon features,
' and reports them back through the parameter hashtable. Control runs through one long shared
' method: the point is projected, checked against the flow direction raster, snapped to a stream
' grid, tested against exclusion polygons and optionally located on a linear reference route
' before the delineation call. After the local polygon is stored, an upstream trace on a global
' geometric network gathers related polygons, and their union becomes a separate merged watershed
' feature. Every outcome, including failures and early exits, is returned as RETURNCODE and
' RETURNMSG entries in the same hashtable, and the Finally block releases COM objects on every
' path.
#Region "Imports"

Imports System.IO
Imports System.Xml

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

#End Region

Partial Public Class ArcHydroOp

#Region "Methods Exposed from other classes"

#Region "Web Functions"

    ''' <summary>
    ''' Works on one point per call. ipPoint is the input location, in the FromProjectionText frame
    ''' or the map's frame; DataPath and HucIndex locate the HUC data folder; fcWatershed and
    ''' fcWaterPoint receive the new features; ipGlobalWorkspace holds the global network, junction
    ''' and edge classes. htParams carries inputs such as GlobalWatershed, SnapToleranceNumCells and
    ''' ExcludePoly as well as every output, and the table itself is returned rather than a status
    ''' value.
    ''' </summary>
    Public Shared Function doDelineationWorkFromStreamstats(ByVal ipPoint As ESRI.ArcGIS.Geometry.IPoint, _
                                                            ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                                            ByVal cApLayersLocal As ApLayers, _
                                                            ByVal DataPath As String, _
                                                            ByVal HucIndex As String, _
                                                            ByVal fcWatershed As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                                            ByVal fcWaterPoint As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                                            ByVal ipGlobalWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                                            ByVal bNeedProjection As Boolean, _
                                                            ByVal htParams As Hashtable) As Hashtable


        ' Start time in ticks, passed to the timed log calls in the merge section and the Finally
        ' block so they can report elapsed time.
        Dim dStartSeconds As Long = DateTime.Now.Ticks
        ' Snap search in raster cells, used only when the point does not fall on a stream cell;
        ' SnapToleranceNumCells in htParams overrides it.
        Dim snapDistance As Double = 6
        ' Multiplied by the cell size later to give the search distance for the closest global
        ' network edge.
        Dim cSnappingTolerance As Double = 0.5 'default value
        ' Stays True unless the exclude-zone check changes it; False together with a warning stops
        ' processing before any feature is written.
        Dim bDelineate As Boolean = True
        ' Minimum area in cells for polygon cleanup; zero unless CleanupThresholdNumCells is
        ' given.
        Dim dCleanupThresholdNumCells As Long = 0

        ' Bit flags from ApDebug: bit value 2 enables detailed step logging, and bit value 1
        ' enables timed logging around the merge and in Finally.
        Dim iDebug As Integer
        ' These are declared outside the inner Try so the Finally block can release the COM
        ' objects on every exit path.
        Dim pUIDGen As ApUIDGen
        Dim pRasterProps As IRasterProps
        Dim pTempWorkspace As IWorkspace
        Dim pCursor As IFeatureCursor
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pFileWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2 'used for raster layers in raster folderpath
        Dim pGNetwork As IGeometricNetwork
        Dim pfwLinearRef As IFeatureWorkspace

        Try
            ' Exclusion code written to every watershed feature created here; it stays 0 when no
            ' exclude layer is checked.
            Dim iExcludeCode As Integer = 0

            Dim lNode As XmlNode
            Dim gp As ApProgworkMgr
            Dim pNetFeature As IFeature
            Dim sHUCLayerPath As String
            Dim sHUCGeodatabasePath As String
            Dim pWorkspace As IWorkspace
            Dim pHUCWorkspace As IWorkspace2
            Dim pFeatureWorkspace As IFeatureWorkspace 'used for feature and table layers
            Dim pAdjointFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pCatchFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFdrGeoDs As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pFdrDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim pFlowAccDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim pSnapStrDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Dim pSnapStrApLayer As ApLayer
            Dim pStrApLayer As ApLayer
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pDupGeom As ESRI.ArcGIS.Geometry.IGeometry
            Dim pDuplgeom As ESRI.ArcGIS.Geometry.IGeometry
            Dim pRasterLayer As IRasterLayer
            Dim pStrLayer As IRasterLayer
            Dim pSnapStrLayer As IRasterLayer
            Dim pGeoDs As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pGeoDataset As IGeoDataset
            Dim pApLayer As ApLayer
            Dim pIdentify As IIdentify
            Dim pArray As ESRI.ArcGIS.esriSystem.IArray
            Dim xyTolerance As Double
            Dim i As Integer
            Dim iSnapCellCount As Integer
            Dim cellSize As Double
            Dim pNewPoint As IPoint
            Dim sTempPath As String
            Dim pTempFWorkspace As IFeatureWorkspace
            Dim bNewGeodatabase As Boolean
            Dim pGlobalWshPointLayer As ApLayer
            Dim pGlobalWshLayer As ApLayer

            'point fields
            Dim pPDRAINIDField As ApFramework.ApField
            Dim pPNAMEField As ApFramework.ApField
            Dim pPDESCField As ApFramework.ApField
            Dim pPHydroIDField As ApFramework.ApField
            Dim pReachCodeField As ApFramework.ApField
            Dim pMeasureField As ApFramework.ApField
            Dim pLatField As ApFramework.ApField
            Dim pLonField As ApFramework.ApField
            'watershed fields
            Dim pGHydroIDField As ApFramework.ApField
            Dim pGDrainIDField As ApFramework.ApField
            Dim pGNameField As ApFramework.ApField
            Dim pGDescField As ApFramework.ApField
            Dim pGRelatedOIDSField As ApFramework.ApField
            Dim pGIsGlobalWshdField As ApFramework.ApField
            Dim pGWarningField As ApFramework.ApField
            Dim pGEditedField As ApFramework.ApField
            Dim pGExcludeCodeField As ApFramework.ApField

            Dim pWBand As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pPolyFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pPFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim oValue As Object
            Dim pPourWatershed As ESRI.ArcGIS.Geometry.IGeometry
            Dim pPourPoint As ESRI.ArcGIS.Geometry.IGeometry
            Dim lPFeature As Integer
            Dim iMOID As Integer
            Dim pGEdgeFC As IFeatureClass
            Dim pGJunctionFC As IFeatureClass
            Dim sTimestampDelineation As String
            Dim sValue As String
            Dim dSnappingTolerance As Double
            Dim sRelateOIDS As String
            Dim pEdgeFeature As IFeature
            Dim dUpstrMeasure As Double
            Dim pEnumNetEIDMerge As ESRI.ArcGIS.Geodatabase.IEnumNetEID
            Dim pEnumNetEIDWshd As ESRI.ArcGIS.Geodatabase.IEnumNetEID
            Dim lNextID As Long
            Dim pFromProjection As ISpatialReference2
            Dim pToProjection As ISpatialReference2
            Dim sReturnWarning As String
            Dim pExcludeFC As IFeatureClass
            Dim iExcludeReasonField As Integer
            Dim iExcludeCodeField As Integer
            Dim pExcludeCodeField As ApFramework.ApField
            Dim pExcludeReasonField As ApFramework.ApField
            Dim bCheckExclude As Boolean
            Dim pLayer As ILayer
            Dim sWarningField As String
            Dim sFromProjection As String

            'linear ref
            Dim pGeomClosestEdge As IPoint
            Dim pRowTargetFC As IFeature
            Dim dDblValue As Double
            Dim sReachCode As String
            Dim dSearchToleranceNumCells As Double
            Dim pLinearRefFC As ESRI.ArcGIS.Geodatabase.FeatureClass
            Dim bCheckLinearRef As Boolean
            Dim pLinearRefCodeField As ApFramework.ApField
            Dim iLinearRefSubtyCodeField As Long
            Dim pToSR As ISpatialReference2
            Dim m_JunctionGeoDataset As IGeoDataset
            Dim pExcludeFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pExcludePoly As ESRI.ArcGIS.Geometry.IPolygon
            Dim lCleanupThreshold As Double
            Dim pFromPoint As ESRI.ArcGIS.Geometry.Point
            Dim pToPoint As IPoint
            Dim SearchRadius As Double
            Dim cLinearRefNetworkName As String
            Dim pLinearRefLayer As ApLayer
            Dim sLinearRefLayerName As String
            Dim pLinearRefNetworkLayers As ApLayers
            Dim pFeatureLayer_NetworkPoly As IFeatureLayer
            Dim pNetworkPolyFC As IFeatureClass
            Dim pNHDFNameField As ApFramework.ApField
            Dim pFromSR As ISpatialReference2
            Dim pNetworkSR As ISpatialReference2
            Dim pNewPointNewSR As IPoint
            Dim sNHDFName As String
            Dim sLinearRefPath As String
            Dim sLinearRefGDBPath As String
            Dim pLinearRefWorkspace As IWorkspace2
            Dim dFromDist As Double
            Dim dAlong As Double
            Dim bOut As Boolean
            Dim pSpatialFilter As ISpatialFilter
            Dim sDelinMessage As String
            Dim sLat As String
            Dim sLon As String
            Dim sErrorMsg As String

            ' A missing or non-integer ApDebug value leaves logging off rather than failing the
            ' delineation.
            Try
                iDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                iDebug = 0
            End Try
            sWarningField = ""

            gp = ApConfigWork.apProgMgr

            ' If either layer description is absent and Nothing comes back, the field lookups
            ' below throw, and the outer Catch reports SystemErr.
            pGlobalWshPointLayer = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershedPoint", Nothing, True)
            pGlobalWshLayer = ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershed", Nothing, True)
            pPDRAINIDField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("DRAINID")
            pPNAMEField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("NAME")
            pPDESCField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")

            pGHydroIDField = pGlobalWshLayer.Fields.GetApFieldByTagName("HYDROID")
            pGDrainIDField = pGlobalWshLayer.Fields.GetApFieldByTagName("DRAINID")
            pGNameField = pGlobalWshLayer.Fields.GetApFieldByTagName("NAME")
            pGDescField = pGlobalWshLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pGRelatedOIDSField = pGlobalWshLayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pGIsGlobalWshdField = pGlobalWshLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pGWarningField = pGlobalWshLayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pGEditedField = pGlobalWshLayer.Fields.GetApFieldByTagName("Edited")
            pGExcludeCodeField = pGlobalWshLayer.Fields.GetApFieldByTagName("ExcludeCode")

            sFromProjection = ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", "")
            'assume need to convert from wkt because the library file does not have the proper projection format
            If sFromProjection <> "" Then bNeedProjection = True
            If (iDebug And 2) = 2 Then ApConfig.Write2Log("in dodelineationwork: before projection, Need Projection= " & bNeedProjection)

            ' The target frame is the watershed feature class's spatial reference, because the
            ' point is compared with HUC data and stored in fcWatershed and fcWaterPoint.
            pGeoDs = fcWatershed
            pToProjection = pGeoDs.SpatialReference
            If sFromProjection <> "" Then
                Try
                    ' FromProjectionText is parsed as projection file text; a parse failure leaves
                    ' pFromProjection Nothing, so the map's spatial reference is tried next.
                    pFromProjection = CType(New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment, ISpatialReferenceFactory).CreateESRISpatialReferenceFromPRJ(sFromProjection)
                Catch ex As Exception
                    pFromProjection = Nothing
                End Try
            End If
            If pFromProjection Is Nothing And Not pMap Is Nothing Then
                pFromProjection = pMap.SpatialReference
            End If

            ' Projection happens only when it is requested, both frames are known and their names
            ' differ; two frames with the same name are treated as equal and the point is used
            ' unchanged.
            If bNeedProjection AndAlso (Not pFromProjection Is Nothing And Not pToProjection Is Nothing) Then
                If pFromProjection.Name <> pToProjection.Name Then
                    ipPoint = GeometryHelper.doProjection1(ipPoint, pToProjection, pFromProjection, ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", ""), ApConfigBasic.HashtableGetString(htParams, "FromProjectionFileName", ""), Nothing)
                End If
            End If
            If (iDebug And 2) = 2 Then ApConfig.Write2Log("in dodelineationwork: after doprojection")

            ' Guarantees a trailing backslash before names are appended. With DataPath "data" and
            ' HucIndex "H1", rasters are read from data\H1 and vectors from data\H1\H1.gdb, or
            ' from data\H1\H1.mdb when the file geodatabase cannot be opened.
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath & "\")
            sHUCLayerPath = DataPath & HucIndex
            sHUCGeodatabasePath = DataPath & HucIndex & "\" & HucIndex & ".gdb"
            If (iDebug And 2) = 2 Then
                ApConfig.Write2Log("sRasterPath " & sHUCLayerPath)
                ApConfig.Write2Log("sVectorPath  " & sHUCGeodatabasePath)
            End If

            'Define FeatureWorkspace for input HUC layers
            pHUCWorkspace = gp.pUtils.Try2OpenFileGDB(sHUCGeodatabasePath, 0)
            If pHUCWorkspace Is Nothing Then
                sHUCGeodatabasePath = DataPath & HucIndex & "\" & HucIndex & ".mdb"
                pFeatureWorkspace = CType(gp.pUtils.OpenAccessWorkSpace(sHUCGeodatabasePath, 0), IFeatureWorkspace)
            Else
                pFeatureWorkspace = CType(pHUCWorkspace, IFeatureWorkspace)
            End If

            'Open FileWorkspace of the rasters
            pFileWorkspace = CType(gp.pUtils.OpenRasterWorkspace(sHUCLayerPath), ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2)
            pWorkspace = CType(pFileWorkspace, IWorkspace)


            ' A missing workspace of either kind ends the call with HucUnitNotFound. GoTo leaves
            ' the Try block, so Finally still runs before ExitFunction returns htParams.
            If pFeatureWorkspace Is Nothing Or pFileWorkspace Is Nothing Then
                'return code cannot open HUC workspace
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC " & HucIndex & ".")
                If (iDebug And 2) = 2 Then ApConfig.Write2Log("pFeatureWorkspace Is Nothing " & (pFeatureWorkspace Is Nothing) & " or pRasterWorkspace Is Nothing " & (pFileWorkspace Is Nothing))
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound)
                ' The message text for the code comes from the shared htReturnMsg table, keyed by
                ' the enum value, with an empty default.
                sValue = ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound, "")
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sValue)
                'set RETURN CODE
                GoTo ExitFunction
            End If

            'open flow direction grid (raster) to use for snapping
            Try
                ' Every failure here, including a missing FlowDirGrid tag that leaves pApLayer
                ' Nothing, is rethrown with one fixed message. The outer Catch turns it into
                ' SystemErr with "Delineation Error: Problem with:FlowDirGrid".
                pApLayer = cApLayersLocal.GetApLayerByTagName("FlowDirGrid")
                pFdrDataset = gp.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspace.PathName, pFileWorkspace)
                If (iDebug And 2) = 2 Then
                    If Not pApLayer Is Nothing Then
                        ApConfig.Write2Log(pApLayer.Name & " " & pWorkspace.PathName)
                        ApConfig.Write2Log("pFdrDataset Is Nothing " & (pFdrDataset Is Nothing))
                    End If
                End If
                If pFdrDataset Is Nothing Then
                    Throw New ApplicationException("Problem with:FlowDirGrid")
                End If
            Catch ex As Exception
                Throw New ApplicationException("Problem with:FlowDirGrid")
            End Try


            'open stream grid
            Try
                ' The StreamGrid dataset is the stream raster handed to the delineation, and it is
                ' also the fallback for snapping.
                pStrApLayer = cApLayersLocal.GetApLayerByTagName("StreamGrid")
                pFlowAccDataset = gp.pUtils.OpenRasterDataset(Trim(pStrApLayer.Name), pWorkspace.PathName, pFileWorkspace)
                If pFlowAccDataset Is Nothing Then
                    Throw New ApplicationException("Problem with:StreamGrid")
                End If
            Catch ex As Exception
                Throw New ApplicationException("Problem with:StreamGrid")
            End Try


            'use snap stream grid if available
            Try
                ' SnapStreamGrid is optional: if its tag, dataset or open call fails, snapping
                ' uses the StreamGrid layer and dataset instead.
                pSnapStrApLayer = cApLayersLocal.GetApLayerByTagName("SnapStreamGrid")
                pSnapStrDataset = gp.pUtils.OpenRasterDataset(Trim(pSnapStrApLayer.Name), pWorkspace.PathName, pFileWorkspace)
                If pSnapStrDataset Is Nothing Then
                    pSnapStrApLayer = pStrApLayer
                    pSnapStrDataset = pFlowAccDataset
                End If
            Catch ex As Exception
                pSnapStrApLayer = pStrApLayer
                pSnapStrDataset = pFlowAccDataset
            End Try

            Try
                ' RawDEM is opened only to confirm it exists. The dataset is not kept, but a
                ' missing DEM still stops the run.
                pApLayer = cApLayersLocal.GetApLayerByTagName("RawDEM")
                If gp.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWorkspace.PathName, pFileWorkspace) Is Nothing Then Throw New ApplicationException("Problem with:RawDEM")
            Catch ex As Exception
                Throw New ApplicationException("Problem with:RawDEM")
            End Try

            ' From here pWorkspace refers to the HUC vector workspace; it is reassigned to the
            ' watershed class workspace before HydroIDs are drawn.
            pWorkspace = CType(pFeatureWorkspace, IWorkspace)

            'open downstream catchment featureclass
            Try
                pApLayer = cApLayersLocal.GetApLayerByTagName("Catchment")
                pCatchFC = gp.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pApLayer.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:Catchment")
            End Try


            'open adjoint catchment featureclass
            Try
                pApLayer = cApLayersLocal.GetApLayerByTagName("AdjointCatchment")
                pAdjointFC = gp.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pApLayer.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:AdjointCatchment")
            End Try

            ' Raster layers wrap the datasets so they can be passed to the delineation helper and
            ' queried with IIdentify.
            pStrLayer = New RasterLayer
            pStrLayer.CreateFromDataset(pFlowAccDataset)

            pSnapStrLayer = New RasterLayer
            pSnapStrLayer.CreateFromDataset(pSnapStrDataset)

            If Not pFdrDataset Is Nothing Then
                ' The default raster of the flow direction dataset supplies the cell size and the
                ' snap raster for the analysis settings further down.
                pFdrGeoDs = pFdrDataset.CreateDefaultRaster
                pRasterLayer = New RasterLayer
                pRasterLayer.CreateFromDataset(pFdrDataset)
                pIdentify = pRasterLayer
            Else
                Throw New ApplicationException("Problem with flowdirection layer.")
            End If
            ' Identify on the flow direction layer returns Nothing when the point lies off the
            ' raster, which ends the run with a message giving the point's coordinates.
            pArray = pIdentify.Identify(ipPoint)
            If pArray Is Nothing Then
                Throw New ApplicationException("Point: x = " & ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
            End If
            If (iDebug And 2) = 2 Then ApConfig.Write2Log("Check whether point is on river")

            Try
                ' Read as an integer and stored in a Double; any read failure falls back to six
                ' cells.
                snapDistance = ApConfigBasic.HashtableGetInteger(htParams, "SnapToleranceNumCells", CInt(snapDistance))
            Catch ex As Exception
                snapDistance = 6
            End Try
            ' The snap distance applies only off-stream. If the snap grid has a value under the
            ' point, i becomes 0, xyTolerance becomes 0 and the point is used as given. A NoData
            ' map tip, or no identify result at all, keeps i at the configured cell count.
            pIdentify = pSnapStrLayer
            pArray = pIdentify.Identify(ipPoint)
            If Not pArray Is Nothing Then
                If CType(pArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    i = CInt(snapDistance)
                Else
                    i = 0
                End If
            Else
                i = CInt(snapDistance)
            End If

            pRasterProps = pFdrGeoDs
            ' The mean cell width is used as is. With a 30.0 cell and 6 cells
            ' to search, xyTolerance = 180 map units.
            cellSize = pRasterProps.MeanCellSize.X
            xyTolerance = cellSize * i

            sTempPath = ""
            ' Temporary data goes into a per-session folder under the configured TempLocation,
            ' named by SessionTimeStamp; the folder is created when missing.
            sTempPath = gp.GetProgramParam(gp.ConfigNodeName, "TempLocation", "")
            If sTempPath <> "" Then
                sTempPath = IIf(Right(sTempPath, 1) = "\", sTempPath, sTempPath & "\")
                sTempPath = sTempPath & ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                If Not Directory.Exists(sTempPath) Then
                    Directory.CreateDirectory(sTempPath)
                End If

                pTempWorkspace = gp.pUtils.OpenVectorWorkSpace(sTempPath, 0)
            End If

            ' If no TempLocation is configured, or it cannot be opened, the utility's own temp
            ' path is used instead.
            If pTempWorkspace Is Nothing Then
                sTempPath = ApConfigWork.apProgMgr.pUtils.pUtilsSup.ReturnTempPath
                sTempPath = IIf(Right(sTempPath, 1) = "\", sTempPath, sTempPath & "\")
                pTempWorkspace = gp.pUtils.OpenVectorWorkSpace(sTempPath, 0)
            End If
            Dim pUtilsGen As New ApUtilsGen
            ' AHTemp.gdb in the same folder is opened or created on each call and given to the
            ' snap routine as its scratch workspace.
            pTempFWorkspace = pUtilsGen.Try2OpenOrCreateFileGDB(sTempPath, "AHTemp.gdb", 0, bNewGeodatabase, Nothing, True)

            'Snap on the stream layer
            If xyTolerance = 0 Then
                ' A zero tolerance skips SnapToGrid entirely.
                pNewPoint = ipPoint
            Else
                ' SnapToGrid searches the snap stream grid within xyTolerance map units and
                ' returns the point it moves to.
                pNewPoint = RasterHelper.SnapToGrid(ipPoint, pSnapStrDataset, xyTolerance, pTempFWorkspace, iSnapCellCount, Nothing, True, 0)
            End If

            ' From here on the snapped location replaces the input point for every later step.
            ipPoint = pNewPoint

            ' HydroIDs are drawn from the workspace that holds fcWatershed, not from the HUC
            ' workspace.
            pDataset = fcWatershed
            pWorkspace = pDataset.Workspace

            If (iDebug And 2) = 2 Then ApConfig.Write2Log("in dodelineationwork: check exclude zone")
            bCheckExclude = False
            ' The exclusion check runs only when all of these hold: ExcludePoly is given, its
            ' layer is found in the map by name or alias, the layer is valid, and both the
            ' ExcludeCode and ExcludeReason fields resolve to indexes above -1 on the layer's
            ' feature class.
            pApLayer = ApConfigBasic.HashtableGetValue(htParams, "ExcludePoly", Nothing, True)
            If Not pApLayer Is Nothing Then
                pLayer = gp.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then
                    pLayer = gp.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                End If
                If Not pLayer Is Nothing Then
                    If pLayer.Valid Then

                        pExcludeFC = CType(pLayer, IFeatureLayer).FeatureClass
                        pApLayer.Fields.UpdateFieldsIndex(pExcludeFC)

                        pExcludeCodeField = pApLayer.Fields.GetApFieldByName("ExcludeCode")
                        pExcludeReasonField = pApLayer.Fields.GetApFieldByName("ExcludeReason")

                        If Not pExcludeCodeField Is Nothing And Not pExcludeReasonField Is Nothing Then
                            iExcludeCodeField = pExcludeCodeField.index
                            iExcludeReasonField = pExcludeReasonField.index
                            If iExcludeCodeField > -1 And iExcludeReasonField > -1 Then
                                bCheckExclude = True
                            End If
                        End If

                    End If
                End If
                If (iDebug And 2) = 2 Then ApConfig.Write2Log("in dodelineationwork: bCheckExclude= " & bCheckExclude)

                If bCheckExclude Then
                    ' CheckExcludeZone receives bDelineate and iExcludeCode along with the snapped
                    ' point. The returned text and the flag decide the branch below.
                    sReturnWarning = GeometryHelper.CheckExcludeZone( _
                        pNewPoint, pExcludeFC, iExcludeReasonField, iExcludeCodeField, bDelineate, iExcludeCode)
                End If

            End If

            If (iDebug And 2) = 2 Then ApConfig.Write2Log("in dodelineationwork: bdelineate = " & bDelineate)

            'need to set the return message always
            If bDelineate Then
                If Not Trim(sReturnWarning) = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "WARNINGDEL", sReturnWarning)
                    sWarningField = Replace(sReturnWarning, ";", " ' + '\n    - ")
                    sWarningField = "The delineation was completed successfully with the following warning(s):" & vbCrLf & "    - " & sWarningField
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sWarningField)
                End If
            Else
                ' When delineation is refused, processing stops only if a warning text came back.
                ' In that case StopProcessing is reported, and Finally runs before the return.
                If Not Trim(sReturnWarning) = "" Then
                    sWarningField = Replace(sReturnWarning, ";", " ' + '\n    - ")
                    sWarningField = "The delineation was not processed with the following warning(s):" & vbCrLf & "    - " & sWarningField
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.StopProcessing)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sWarningField)
                    GoTo ExitFunction
                End If
            End If

            'get linear ref route layer ready from input
            cLinearRefNetworkName = ApConfigBasic.HashtableGetValue(htParams, "LinearRefNetworkName", sValue, True)
            'get the path from the program_config
            If cLinearRefNetworkName <> "" Then

                ' The network's layer list is found in the NHDTrace function settings by an XPath
                ' TagName match; without it the call ends with ConfigNodeNotFound.
                lNode = gp.GetFunctionParamNode(gp.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & cLinearRefNetworkName & "']", "", "")
                If lNode Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & cLinearRefNetworkName & " not found.")
                    GoTo ExitFunction
                End If
                pLinearRefNetworkLayers = ApConfigWork.apProgMgr.GetApLayers(lNode, "TagName")
                pLinearRefLayer = pLinearRefNetworkLayers.GetApLayerByTagName("LinearRefLayer")
                If Not pLinearRefLayer Is Nothing Then
                    sLinearRefLayerName = pLinearRefLayer.Name
                    ' The resolved route layer and its name are written back into htParams so
                    ' later callers can reuse them.
                    ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pLinearRefLayer.Name)
                    ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pLinearRefLayer)
                End If

                'the network poly gives the name of the network geodatabase under the point
                pApLayer = pLinearRefNetworkLayers.GetApLayerByTagName("NetworkPoly")
                ' The network polygon layer must already be in the map, matched by dataset name.
                ' The value of its Name field under the point names the route geodatabase to open.
                If Not pApLayer Is Nothing Then
                    sValue = pApLayer.Name
                    pFeatureLayer_NetworkPoly = CType(gp.pUtils.GetpLayerByDatasetName(pMap, sValue, ""), IFeatureLayer)
                    If Not pFeatureLayer_NetworkPoly Is Nothing Then
                        If pFeatureLayer_NetworkPoly.Valid Then
                            Try
                                pNetworkPolyFC = pFeatureLayer_NetworkPoly.FeatureClass
                                pApLayer.Fields.UpdateFieldsIndex(pNetworkPolyFC)
                                pNHDFNameField = pApLayer.Fields.GetApFieldByTagName("Name")
                                If pNHDFNameField Is Nothing Then
                                    ApConfig.Write2Log("Name field not found in " & pNetworkPolyFC.AliasName & ".")
                                End If
                                If Not pNetworkPolyFC Is Nothing Then
                                    pGeoDs = pNetworkPolyFC
                                    ' The point is projected only when both frames are known and
                                    ' their names differ; otherwise the snapped point itself is
                                    ' used for the lookup.
                                    If Not pNewPoint.SpatialReference Is Nothing And Not pGeoDs.SpatialReference Is Nothing Then
                                        pFromSR = pNewPoint.SpatialReference
                                        pNetworkSR = pGeoDs.SpatialReference
                                        If pFromSR.Name <> pNetworkSR.Name Then
                                            pNewPointNewSR = New ESRI.ArcGIS.Geometry.Point
                                            pNewPointNewSR.PutCoords(pNewPoint.X, pNewPoint.Y)
                                            pNewPointNewSR.SpatialReference = pFromSR
                                            pNewPointNewSR.Project(pNetworkSR)
                                        End If
                                    End If
                                    If pNewPointNewSR Is Nothing Then
                                        pNewPointNewSR = pNewPoint
                                    End If
                                    ' If the Name field was not found, reading its index throws
                                    ' here. The error is only logged and sNHDFName stays empty, so
                                    ' the map-layer path below is tried.
                                    sNHDFName = GDBHelper.getFeatureIDUnderPoint(pNewPointNewSR, pNetworkPolyFC, pNHDFNameField.index)
                                End If
                            Catch ex As Exception
                                ApConfig.Write2Log("doDelineationWork: " & ex.ToString)
                            End Try
                        End If
                    End If
                End If

                ' Four locations are tried in order: name.gdb and name.mdb directly under the
                ' configured DataPath, then the same two inside a folder of that name.
                If sNHDFName <> "" Then
                    sLinearRefPath = ApConfigWork.apProgMgr.GetFunctionParam(gp.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & cLinearRefNetworkName & "']/DataPath", "", "")
                    sLinearRefPath = IIf(Right(sLinearRefPath, 1) = "\", sLinearRefPath, sLinearRefPath & "\")
                    sLinearRefGDBPath = sLinearRefPath & sNHDFName & ".gdb"
                    pLinearRefWorkspace = gp.pUtils.Try2OpenFileGDB(sLinearRefGDBPath, 0)
                    If pLinearRefWorkspace Is Nothing Then
                        sLinearRefGDBPath = sLinearRefPath & sNHDFName & ".mdb"
                        pfwLinearRef = CType(gp.pUtils.OpenAccessWorkSpace(sLinearRefGDBPath, 0), IFeatureWorkspace)
                    Else
                        pfwLinearRef = CType(pLinearRefWorkspace, IFeatureWorkspace)
                    End If
                    If pfwLinearRef Is Nothing Then
                        sLinearRefGDBPath = sLinearRefPath & sNHDFName & "\" & sNHDFName & ".gdb"
                        pLinearRefWorkspace = gp.pUtils.Try2OpenFileGDB(sLinearRefGDBPath, 0)
                        If pLinearRefWorkspace Is Nothing Then
                            sLinearRefGDBPath = sLinearRefPath & sNHDFName & "\" & sNHDFName & ".mdb"
                            pfwLinearRef = CType(gp.pUtils.OpenAccessWorkSpace(sLinearRefGDBPath, 0), IFeatureWorkspace)
                        Else
                            pfwLinearRef = CType(pLinearRefWorkspace, IFeatureWorkspace)
                        End If
                    End If
                    ' A failure to open is only logged; pLinearRefFC stays Nothing and the measure
                    ' step is skipped.
                    Try
                        pLinearRefFC = gp.pUtils.OpenFeatureClass(pfwLinearRef, Trim(sLinearRefLayerName))
                    Catch ex As Exception
                        ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString)
                    End Try
                    ' Jumps past the map-layer lookup so the route class opened from the network
                    ' geodatabase is kept.
                    GoTo ContinueLinearRef
                End If

                'if linearref route is a feature layer - get the featureclass
                If Not pLinearRefLayer Is Nothing Then
                    pLayer = gp.pUtils.GetpLayerByName(pMap, pLinearRefLayer.Name, False)
                    If pLayer Is Nothing Then
                        pLayer = gp.pUtils.GetpLayerByName(pMap, pLinearRefLayer.AliasName, False)
                        ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pLinearRefLayer.AliasName, True)
                        sLinearRefLayerName = pLinearRefLayer.AliasName
                    End If
                    If Not pLayer Is Nothing Then
                        If pLayer.Valid Then
                            pLinearRefFC = CType(pLayer, IFeatureLayer).FeatureClass
                        End If
                    End If
                End If
            Else
                ' Without a network name the route layer comes from htParams, and it is opened
                ' from the HUC vector workspace when it is not in the map.
                bCheckLinearRef = False
                pLinearRefLayer = ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing, True)
                If Not pLinearRefLayer Is Nothing Then
                    pLayer = gp.pUtils.GetpLayerByName(pMap, pLinearRefLayer.Name, False)
                    If pLayer Is Nothing Then
                        pLayer = gp.pUtils.GetpLayerByName(pMap, pLinearRefLayer.AliasName, False)
                    End If
                    If pLayer Is Nothing Then
                        pLinearRefFC = gp.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pLinearRefLayer.Name))
                    Else
                        If pLayer.Valid Then
                            pLinearRefFC = CType(pLayer, IFeatureLayer).FeatureClass
                        End If
                    End If
                End If
            End If

ContinueLinearRef:
            ' The measure step is enabled only when a route class was opened and its LinearRefCode
            ' field has a valid index; otherwise bCheckLinearRef stays False.
            If Not pLinearRefFC Is Nothing Then
                ' Set the field indexes
                pLinearRefLayer.Fields.UpdateFieldsIndex(pLinearRefFC)
                'get the fields to use when searching for stream mile
                pLinearRefCodeField = pLinearRefLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If Not pLinearRefCodeField Is Nothing Then
                    iLinearRefSubtyCodeField = pLinearRefCodeField.index
                    If iLinearRefSubtyCodeField > -1 Then bCheckLinearRef = True
                End If
            End If

            If (iDebug And 2) = 2 Then ApConfig.Write2Log("checkLinearRef= " & bCheckLinearRef)

            Try
                ' The route search radius in cells; if the value cannot be read as a double, 10
                ' cells are used.
                dSearchToleranceNumCells = ApConfigBasic.HashtableGetDouble(htParams, "LinearRefSearchToleranceNumCells")
            Catch ex As Exception
                dSearchToleranceNumCells = 10
            End Try

            ' The first catchment polygon that intersects the snapped point sets the raster
            ' analysis extent, with temporary output going to the temp workspace. If no catchment
            ' intersects, no environment is set and Finally has nothing to reset.
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpatialFilter.Geometry = pNewPoint
            pSpatialFilter.GeometryField = pCatchFC.ShapeFieldName
            pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            pCursor = pCatchFC.Search(pSpatialFilter, False)
            pExcludeFeature = pCursor.NextFeature
            If Not pExcludeFeature Is Nothing Then
                pExcludePoly = pExcludeFeature.Shape
                pRasterAnalysisEnv = gp.pUtils.SetAnalysisEnvironment(pFdrGeoDs, pExcludePoly.Envelope)
                pRasterAnalysisEnv.OutWorkspace = pTempWorkspace
            End If


            ' The cursor is released here so it is not held during delineation; setting it to
            ' Nothing keeps the Finally block from releasing it a second time.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            Try
                ' Read as an integer; a read failure leaves cleanup off.
                dCleanupThresholdNumCells = ApConfigBasic.HashtableGetInteger(htParams, "CleanupThresholdNumCells", dCleanupThresholdNumCells)
            Catch ex As Exception
                dCleanupThresholdNumCells = 0
            End Try

            ' Converts the cell count to an area in square map units: 100 cells of 30 units give
            ' 100 * 30 * 30 = 90,000.
            lCleanupThreshold = dCleanupThresholdNumCells * cellSize * cellSize

            ' Delineation uses the flow direction and stream layers, the snapped point and the two
            ' catchment classes, with sDelinMessage and the cleanup area passed in. The result is
            ' a collection holding the watershed polygon under POURWSH and the pour point under
            ' POURPNT.
            Dim pWshResult As dCollection = GeometryHelper.WshDelineationFromPointAndAdjointCatchment(pRasterLayer, _
                                                        pFdrDataset.CompleteName, _
                                                        pStrLayer, _
                                                        pNewPoint, _
                                                        pCatchFC, _
                                                        pAdjointFC, _
                                                        "GRIDID", _
                                                        "GRID", _
                                                        sDelinMessage, _
                                                        lCleanupThreshold, _
                                                        Nothing, _
                                                        "", _
                                                        "")

            ' A missing collection and a missing pour point both abort with SystemErr. A missing
            ' polygon is not checked here, and whatever comes back is stored as the watershed
            ' shape.
            If pWshResult Is Nothing Then
                Throw New ApplicationException("The delineation did not return any shape.")
            End If

            pPourWatershed = pWshResult.GetValue("POURWSH")
            pPourPoint = pWshResult.GetValue("POURPNT")
            If pPourPoint Is Nothing Then
                Throw New ApplicationException("The delineation did not return any point.")
            End If

            ' One timestamp string, "T" followed by the formatted current time, is written as NAME
            ' on the point, the local polygon and any merged polygon, so the three can be matched.
            sTimestampDelineation = "T" & ApConfigBasic.GetDateTimeAsString(DateTime.Now, False, 0, 0, 0, 0, 0, 0, 0)

            ' The pour point returned by delineation, not the snapped input point, becomes the
            ' stored point shape.
            pPFeature = fcWaterPoint.CreateFeature
            pPFeature.Shape = pPourPoint
            pPDRAINIDField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("DRAINID")
            pPNAMEField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("NAME")
            pPHydroIDField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("HYDROID")
            pPDESCField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pReachCodeField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("REACHCODE")
            pMeasureField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("Measure")
            pLatField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("Latitude")
            pLonField = pGlobalWshPointLayer.Fields.GetApFieldByTagName("Longitude")

            ' Latitude and longitude are written only when both fields exist.
            ' ComputeLatLonFromPoint returns the table with LAT and LON set, and each value is
            ' rounded to four decimals, so 38.123456 is stored as 38.1235.
            If Not pLatField Is Nothing And Not pLonField Is Nothing Then
                If pLatField.index > -1 And pLonField.index > -1 Then
                    htParams = GDBHelper.ComputeLatLonFromPoint(pPFeature.ShapeCopy, htParams)
                    sLat = "" & ApConfigBasic.HashtableGetValue(htParams, "LAT")
                    sLon = "" & ApConfigBasic.HashtableGetValue(htParams, "LON")
                    If IsNumeric(sLat) And IsNumeric(sLon) Then
                        gp.pUtils.SetValue(pPFeature, pLatField.Name, FormatNumber(Math.Round(CDbl(sLat), 4), 4))
                        gp.pUtils.SetValue(pPFeature, pLonField.Name, FormatNumber(Math.Round(CDbl(sLon), 4), 4))
                    End If
                End If
            End If

            pGHydroIDField = pGlobalWshLayer.Fields.GetApFieldByTagName("HYDROID")
            pGDrainIDField = pGlobalWshLayer.Fields.GetApFieldByTagName("DRAINID")
            pGNameField = pGlobalWshLayer.Fields.GetApFieldByTagName("NAME")
            pGDescField = pGlobalWshLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pGRelatedOIDSField = pGlobalWshLayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pGIsGlobalWshdField = pGlobalWshLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pGWarningField = pGlobalWshLayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pGEditedField = pGlobalWshLayer.Fields.GetApFieldByTagName("Edited")
            pGExcludeCodeField = pGlobalWshLayer.Fields.GetApFieldByTagName("ExcludeCode")

            ' Descriptions carry a prefix plus the HUC id: with HucIndex "H1" the point gets
            ' "PH1", the local polygon "WH1" and a merged polygon "GWH1".
            If pPDESCField.index >= 0 Then
                pPFeature.Value(pPDESCField.index) = "P" & HucIndex
            End If
            If pPNAMEField.index > 0 Then
                pPFeature.Value(pPNAMEField.index) = sTimestampDelineation
            End If

            gp.pUtils.SetValue(pPFeature, "HUCID", HucIndex)

            'get next HydroID from the UniqueID found as an XML node in the workspace
            pUIDGen = New ApUIDGen

            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log("(pWorkspace)=" & pWorkspace.PathName)
                ApConfig.Write2Log("(pUniqueIDGen is nothing)=" & (pUIDGen Is Nothing))
            End If

            ' The first HydroID goes to the point; the local polygon and a merged polygon each
            ' draw another one from the same workspace counter.
            lNextID = pUIDGen.GetNextID(pWorkspace, "HYDROID")
            If pPHydroIDField.index >= 0 Then
                pPFeature.Value(pPHydroIDField.index) = lNextID
            End If

            'computes the measure when the linear ref features are defined
            If bCheckLinearRef Then

                ' With a 30 unit cell and 10 cells the radius is 300 map units.
                SearchRadius = cellSize * dSearchToleranceNumCells

                m_JunctionGeoDataset = pLinearRefFC
                pToSR = m_JunctionGeoDataset.SpatialReference

                pToPoint = pPFeature.ShapeCopy

                ' The pour point is copied and tagged with the watershed class frame before it is
                ' projected, so the route search works in the route class's own coordinates.
                pFromPoint = New ESRI.ArcGIS.Geometry.Point
                pFromPoint.PutCoords(pToPoint.X, pToPoint.Y)
                pFromPoint.SpatialReference = pToProjection
                pFromPoint.Project(pToSR)
                Dim SearchDistance As Double = Double.MaxValue

                Try
                    ' For a geographic route frame the radius is capped at one tenth of the route
                    ' extent width, and at most 0.08. A 2.0 wide extent gives 0.2, which is cut to
                    ' 0.08, and the smaller of that and the cell-based radius is used. For a
                    ' projected frame SearchDistance stays Double.MaxValue, so the cell-based
                    ' radius wins. Errors in this check are ignored.
                    If Not pToSR Is Nothing AndAlso (TypeOf pToSR Is IGeographicCoordinateSystem Or TypeOf pToSR Is IGeographicCoordinateSystem2) Then
                        pGeoDataset = pLinearRefFC
                        SearchDistance = pGeoDataset.Extent.Width
                        SearchDistance = SearchDistance / 10
                        If SearchDistance > 0.08 Then SearchDistance = 0.08
                    End If
                Catch ex As Exception
                End Try

                SearchRadius = IIf(SearchRadius < SearchDistance, SearchRadius, SearchDistance)

                ' GetLinearReference returns the nearest route feature within the radius and fills
                ' pGeomClosestEdge. The reach code comes from that feature's LinearRefCode field,
                ' and the measure from the M value of the closest point.
                pRowTargetFC = GeometryHelper.GetLinearReference(pFromPoint, pLinearRefFC, SearchRadius, dUpstrMeasure, pGeomClosestEdge)
                If Not pRowTargetFC Is Nothing Then
                    sReachCode = CStr(pRowTargetFC.Value(iLinearRefSubtyCodeField))
                    dDblValue = pGeomClosestEdge.M
                    ApConfigBasic.HashtableAddValue(htParams, "WSHDREACHCODE", sReachCode)
                    ApConfigBasic.HashtableAddValue(htParams, "WSHDMEASURE", dDblValue)
                End If

                If Not pRowTargetFC Is Nothing Then
                    gp.pUtils.SetValue(pPFeature, pReachCodeField.Name, sReachCode)

                    ' A NaN measure, detected through its string form, is not stored. The reach
                    ' code is still written, and WSHDMEASURE in htParams still holds the NaN.
                    If Not UCase(dDblValue.ToString) = "NAN" Then
                        gp.pUtils.SetValue(pPFeature, pMeasureField.Name, dDblValue)
                    End If
                End If
            End If

            ' Subtype defaults are applied just before the point's first Store; its DRAINID is
            ' filled in only after the polygon exists.
            CType(pPFeature, IRowSubtypes).InitDefaultValues()
            pPFeature.Store()

            'create the watershed feature
            pPolyFeature = fcWatershed.CreateFeature
            ' This is the local polygon from delineation, before any merge with upstream areas.
            pPolyFeature.Shape = pPourWatershed

            If pGNameField.index >= 0 Then
                pPolyFeature.Value(pGNameField.index) = sTimestampDelineation
            End If

            If pGDescField.index >= 0 Then
                pPolyFeature.Value(pGDescField.index) = "W" & HucIndex
            End If

            gp.pUtils.SetValue(pPolyFeature, "HUCID", HucIndex)

            lNextID = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)
            If pGHydroIDField.index >= 0 Then
                pPolyFeature.Value(pGHydroIDField.index) = lNextID
            End If

            'NOTE: this field has to be set to 1 because XS will be added to this subws
            '      POINTS will not have XSs
            If pGIsGlobalWshdField.index >= 0 Then
                pPolyFeature.Value(pGIsGlobalWshdField.index) = 1
            End If

            'A value of 1 indicates that the polygon has been edited since it was delineated
            'A value of 0 (zero or null) indicates that the polygon has not been edited
            If Not pGEditedField Is Nothing Then
                If pGEditedField.index >= 0 Then
                    pPolyFeature.Value(pGEditedField.index) = 0
                End If
            End If

            If Not Trim(sReturnWarning) = "" Then
                If Not pGWarningField Is Nothing Then
                    If pGWarningField.index >= 0 Then
                        ' The warning is cut to the field width, so a 300 character text in a 255
                        ' wide field keeps its first 255 characters.
                        If Len(sReturnWarning) > pGWarningField.FieldWidth Then
                            pPolyFeature.Value(pGWarningField.index) = Left(sReturnWarning, pGWarningField.FieldWidth)
                        Else
                            pPolyFeature.Value(pGWarningField.index) = sReturnWarning
                        End If
                    End If
                End If
            End If

            If Not pGExcludeCodeField Is Nothing Then
                If pGExcludeCodeField.index >= 0 Then
                    pPolyFeature.Value(pGExcludeCodeField.index) = iExcludeCode
                End If
            End If

            ' The polygon is stored, its HydroID is read back and copied into DRAINID, and it is
            ' stored again, so a watershed without a merge drains to itself.
            pPolyFeature.Store()

            'Replace the place holders with the Oid's
            If pGHydroIDField.index >= 0 Then
                oValue = pPolyFeature.Value(pGHydroIDField.index)
                If pGDrainIDField.index >= 0 Then
                    pPolyFeature.Value(pGDrainIDField.index) = oValue
                End If
            End If


            pPolyFeature.Store()

            ' The local polygon OID becomes LOID, the merged polygon's RELATEDOIDS value and the
            ' MOID fallback. The final feature entries are written only when it is positive.
            lPFeature = pPolyFeature.OID
            'Set Drain Id
            If pPDRAINIDField.index >= 0 And pGHydroIDField.index > 0 Then
                ' Links the point to its watershed through the polygon HydroID; this is
                ' overwritten with the merged polygon's HydroID when a merge happens.
                pPFeature.Value(pPDRAINIDField.index) = pPolyFeature.Value(pGHydroIDField.index)
            End If
            pPFeature.Store()

            ' The point and local polygon OIDs are returned as PNTOID and LOID.
            ApConfigBasic.HashtableAddValue(htParams, "PNTOID", pPFeature.OID, True)
            ApConfigBasic.HashtableAddValue(htParams, "LOID", pPolyFeature.OID, True)

            ' HUCJunction and HUCEdge name classes in the global workspace. If an entry is
            ' missing, reading Name from Nothing throws, and the outer Catch reports SystemErr
            ' after both features have already been stored.
            pApLayer = ApConfigBasic.HashtableGetValue(htParams, "HUCJunction", Nothing, True)
            pGJunctionFC = gp.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pApLayer.Name))
            pApLayer = ApConfigBasic.HashtableGetValue(htParams, "HUCEdge", Nothing, True)
            pGEdgeFC = gp.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pApLayer.Name))

            ' -1 means no merged watershed; before MOID is written it is replaced by the merged
            ' OID or the local OID.
            iMOID = -1
            If Not pGEdgeFC Is Nothing Then
                sValue = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
                ' The geometric network named by NetworkName is used for the upstream trace;
                ' without it the merge is skipped without a log entry and the local polygon is the
                ' result.
                pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, sValue, esriDatasetType.esriDTAny)
                If Not pDataset Is Nothing Then
                    pGNetwork = pDataset

                    Try
                        cSnappingTolerance = ApConfigBasic.HashtableGetDouble(htParams, "SearchToleranceNumCells")
                    Catch ex As Exception
                        cSnappingTolerance = 0.5
                    End Try
                    ' With the default 0.5 cells and a 30 unit cell, the closest edge must lie
                    ' within 15 map units of the pour point.
                    dSnappingTolerance = cSnappingTolerance * cellSize

                    pEdgeFeature = ApConfig.GetClosestFeature(pPourPoint, pGEdgeFC, dSnappingTolerance, dUpstrMeasure)

                    If (iDebug And 2) = 2 Then
                        If Not pEdgeFeature Is Nothing Then
                            ApConfig.Write2Log("doDelineationWork: Closest edge oid " & pEdgeFeature.OID)
                        Else
                            ApConfig.Write2Log("doDelineationWork: No closest edge found within search distance ")
                        End If
                    End If

                    If Not pEdgeFeature Is Nothing Then
                        ' A missing RelationshipName compares equal to "" and only logs that no
                        ' relationship class was given.
                        sValue = CStr(htParams("RelationshipName"))
                        If sValue <> "" Then

                            Dim pRelationshipClassX As IRelationshipClass
                            Dim lSelectUpstream As Long
                            Dim pDEntry As System.Collections.DictionaryEntry
                            Dim pRelatedSet As ESRI.ArcGIS.esriSystem.ISet
                            Dim pRelatedFeature As IFeature
                            Dim iRelated As Integer = 1

                            pDataset = ApConfig.GetpDataset(ipGlobalWorkspace, sValue, esriDatasetType.esriDTAny)
                            pRelationshipClassX = pDataset
                            If Not pRelationshipClassX Is Nothing Then
                                ' A fresh point with only X and Y is built from the pour point,
                                ' and QueryPointAndDistance finds the nearest location on the edge
                                ' without extending it. Because asRatio is True, dAlong is a
                                ' fraction of the edge length. The trace starts from that on-edge
                                ' location.
                                Dim pPointNew As IPoint = New ESRI.ArcGIS.Geometry.Point
                                Dim pQueryPoint As IPoint = pPourPoint
                                pPointNew.X = pQueryPoint.X
                                pPointNew.Y = pQueryPoint.Y
                                pQueryPoint = New ESRI.ArcGIS.Geometry.Point
                                CType(pEdgeFeature.Shape, IPolyline).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointNew, True, pQueryPoint, dFromDist, dAlong, bOut)
                                If (iDebug And 2) = 2 Then ApConfig.Write2Log("QueryPoint:" & pPointNew.X & ", " & pPointNew.Y & ": " & pQueryPoint.X & "," & pQueryPoint.Y & ", " & dFromDist & ", " & dAlong, True, dStartSeconds)

                                ' Traces upstream along connected junctions from the edge point.
                                ' The returned count is stored as SelectUpstream.Count, and
                                ' pEnumNetEIDMerge lists the junctions whose related polygons are
                                ' merged.
                                lSelectUpstream = NetworkHelper.TraceUpstream(pGNetwork, pQueryPoint, pMap, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, dSnappingTolerance, pEnumNetEIDMerge, pEnumNetEIDWshd, True, Nothing)
                                ApConfigBasic.HashtableAddValue(htParams, "SelectUpstream.Count", lSelectUpstream)

                                If lSelectUpstream > 0 Then
                                    If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lSelectUpstream, True, dStartSeconds)

                                    Dim pEnumGeometry As ESRI.ArcGIS.Geometry.IEnumGeometry
                                    ' The bag uses the local polygon's frame and starts with the
                                    ' local polygon, so a union is built only when at least one
                                    ' related polygon was added.
                                    Dim pGeometryBag As ESRI.ArcGIS.Geometry.IGeometryBag = New ESRI.ArcGIS.Geometry.GeometryBag
                                    pGeometryBag.SpatialReference = pPolyFeature.ShapeCopy.SpatialReference
                                    Dim pGeometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection = CType(pGeometryBag, IGeometryCollection)
                                    pGeometryCollection.AddGeometry(pPolyFeature.ShapeCopy)
                                    For Each pDEntry In NetworkHelper.GetNetFeatures(pGNetwork, pEnumNetEIDMerge, pGJunctionFC, True)
                                        pNetFeature = pDEntry.Value
                                        ' Each upstream junction's related polygons are added to
                                        ' the bag and their OIDs appended. iRelated counts across
                                        ' all junctions, so OIDs 5, 9 and 12 give "5,9,12".
                                        pRelatedSet = pRelationshipClassX.GetObjectsRelatedToObject(pNetFeature)
                                        pRelatedSet.Reset()
                                        If pRelatedSet.Count > 0 Then
                                            pRelatedFeature = pRelatedSet.Next
                                            'Add relateoids for all merged polys to the current poly record
                                            While Not pRelatedFeature Is Nothing
                                                pDupGeom = pRelatedFeature.ShapeCopy
                                                pGeometryCollection.AddGeometry(pDupGeom)
                                                If iRelated = 1 Then
                                                    sRelateOIDS = CStr(pRelatedFeature.OID)
                                                Else
                                                    sRelateOIDS = sRelateOIDS & "," & CStr(pRelatedFeature.OID)
                                                End If
                                                iRelated = iRelated + 1
                                                pRelatedFeature = pRelatedSet.Next
                                            End While
                                        End If
                                    Next

                                    If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: merge with upstream hucs before union", True, dStartSeconds)

                                    'check for more than one geometry - just union all geometries
                                    If Not pGeometryCollection Is Nothing Then
                                        ' With only the local polygon in the bag, pDuplgeom stays
                                        ' Nothing, no merged feature is created and MFEATURE falls
                                        ' back to the local polygon.
                                        If pGeometryCollection.GeometryCount > 1 Then
                                            pEnumGeometry = CType(pGeometryBag, IEnumGeometry)
                                            Dim pUnionOp As ESRI.ArcGIS.Geometry.ITopologicalOperator = New ESRI.ArcGIS.Geometry.Polygon
                                            pUnionOp.ConstructUnion(pEnumGeometry)
                                            pDuplgeom = CType(pUnionOp, IGeometry)
                                        End If
                                    End If

                                    If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: merge with upstream hucs after union", True, dStartSeconds)

                                    'add sRelateOIDS to the watershed polygon
                                    If Not pGRelatedOIDSField Is Nothing Then
                                        ' The local polygon records the upstream OIDs even when no
                                        ' merged polygon is built; with no related features, the
                                        ' value written is Nothing.
                                        If pGRelatedOIDSField.index >= 0 Then
                                            pPolyFeature.Value(pGRelatedOIDSField.index) = sRelateOIDS
                                            pPolyFeature.Store()
                                        End If
                                    End If

                                    ApConfigBasic.HashtableAddValue(htParams, "ROIDS", sRelateOIDS)

                                    'do the cleanup of the polygon only once - here
                                    If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: before first simplify", True, dStartSeconds)
                                    If Not pDuplgeom Is Nothing Then
                                        pWBand = fcWatershed.CreateFeature

                                        Dim pDUplPolyNew As ESRI.ArcGIS.Geometry.IPolygon
                                        Try
                                            pDUplPolyNew = pDuplgeom
                                            If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: before polygon cleanup", True, dStartSeconds)
                                            ' Cleanup uses the same area threshold as delineation;
                                            ' if it throws, the raw union is stored instead.
                                            pDUplPolyNew = GeometryHelper.polygonCleanUpWithThreshold(pDUplPolyNew, lCleanupThreshold)
                                            If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: after polygon cleanup", True, dStartSeconds)
                                        Catch ex As Exception
                                            pDUplPolyNew = pDuplgeom
                                        End Try
                                        If (iDebug And 1) = 1 Then ApConfig.Write2Log("doDelineationWork: after cleanup", True, dStartSeconds)

                                        pWBand.Shape = pDUplPolyNew

                                        If Not pGRelatedOIDSField Is Nothing Then
                                            If pGRelatedOIDSField.index > 0 Then
                                                ' The merged polygon points back to the local
                                                ' polygon by its OID, the reverse of the local
                                                ' polygon's list of upstream OIDs.
                                                pWBand.Value(pGRelatedOIDSField.index) = lPFeature
                                            End If
                                        End If

                                        pWBand.Value(pGNameField.index) = sTimestampDelineation
                                        pWBand.Value(pGDescField.index) = "GW" & HucIndex
                                        If Not pGIsGlobalWshdField Is Nothing Then
                                            If pGIsGlobalWshdField.index >= 0 Then
                                                pWBand.Value(pGIsGlobalWshdField.index) = 1
                                                ' Once a merged polygon exists, only it keeps the
                                                ' global flag; the local polygon's flag is set to 0.
                                                pPolyFeature.Value(pGIsGlobalWshdField.index) = 0 'set the value to 0 if global gxs rendering
                                            End If
                                        End If
                                        If Not pGEditedField Is Nothing Then
                                            If pGEditedField.index >= 0 Then
                                                pWBand.Value(pGEditedField.index) = 0
                                            End If
                                        End If

                                        If Not Trim(sReturnWarning) = "" Then
                                            If Not pGWarningField Is Nothing Then
                                                If pGWarningField.index >= 0 Then
                                                    If Len(sReturnWarning) > pGWarningField.FieldWidth Then
                                                        pWBand.Value(pGWarningField.index) = Left(sReturnWarning, pGWarningField.FieldWidth)
                                                    Else
                                                        pWBand.Value(pGWarningField.index) = sReturnWarning
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If Not pGExcludeCodeField Is Nothing Then
                                            If pGExcludeCodeField.index >= 0 Then
                                                pWBand.Value(pGExcludeCodeField.index) = iExcludeCode
                                            End If
                                        End If

                                        ' The merged polygon draws its own HydroID and is stored
                                        ' before its DRAINID is set.
                                        lNextID = pUIDGen.GetNextID(pWorkspace, "HYDROID", 1)
                                        pWBand.Value(pGHydroIDField.index) = lNextID
                                        CType(pWBand, IRowSubtypes).InitDefaultValues()
                                        pWBand.Store()
                                        CType(pPolyFeature, IRowSubtypes).InitDefaultValues()
                                        pPolyFeature.Store()

                                        ' After this, the point, the local polygon and the merged
                                        ' polygon all carry the merged polygon's HydroID as
                                        ' DRAINID, and MOID will be the merged OID.
                                        iMOID = pWBand.OID
                                        'this is the drainid
                                        If pGHydroIDField.index >= 0 And pGDrainIDField.index >= 0 Then
                                            oValue = pWBand.Value(pGHydroIDField.index)
                                            pWBand.Value(pGDrainIDField.index) = oValue
                                            pPolyFeature.Value(pGDrainIDField.index) = oValue
                                        End If

                                        gp.pUtils.SetValue(pWBand, "HUCID", HucIndex)

                                        pWBand.Store()
                                        pPolyFeature.Store()

                                        'set the drainid in the point table also
                                        If pPDRAINIDField.index >= 0 Then
                                            pPFeature.Value(pPDRAINIDField.index) = oValue
                                        End If
                                        pPFeature.Store()

                                    End If

                                End If

                            Else
                                ApConfig.Write2Log("Relationship: " & sValue & " is not found in global workspace.")
                            End If
                        Else
                            ApConfig.Write2Log("No relationshipClass provided.")
                        End If
                    End If

                End If

            Else
                ' Without the edge class no upstream merge is attempted; the local polygon result
                ' is still returned with Success.
                ApConfig.Write2Log("HUCEdge is not found.", True)
            End If

            ' Feature objects are handed back to the caller: OFEATURE is the local polygon,
            ' PFEATURE the point, and MFEATURE the merged polygon when one was built, otherwise
            ' the local polygon.
            If lPFeature > 0 Then
                ApConfigBasic.HashtableAddValue(htParams, "OFEATURE", pPolyFeature)
                ApConfigBasic.HashtableAddValue(htParams, "PFEATURE", pPFeature)
                If iMOID < 0 Then
                    'store back the poly
                    iMOID = lPFeature
                    ApConfigBasic.HashtableAddValue(htParams, "MFEATURE", pPolyFeature)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "MFEATURE", pWBand)
                End If

            End If
            If (iDebug And 2) = 2 Then ApConfig.Write2Log("MOID=" & iMOID & ", LOID=" & lPFeature & ", PntOID=" & ApConfigBasic.HashtableGetString(htParams, "PNTOID", ""))

            ApConfigBasic.HashtableAddValue(htParams, "MOID", iMOID, True)
            ' Success is written last, after any Warning code recorded for a non-blocking
            ' exclusion warning.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Success)

        Catch ex As Exception
            ' Any exception in the main body, including the ApplicationException messages above,
            ' becomes SystemErr. An earlier RETURNMSG is kept and the error text is appended
            ' without a separator, so "X" becomes "XDelineation Error: ...".
            Dim sErrorMsg As String

            If htParams Is Nothing Then
                htParams = New Hashtable
            End If
            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.SystemErr, True)
                sErrorMsg = ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                If sErrorMsg = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.Message)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sErrorMsg & "Delineation Error: " & ex.Message, True)
                End If
            End If
            ApConfig.Write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" & ex.ToString, True)

        Finally
            ' Runs on normal completion, on each GoTo ExitFunction and after the Catch. It
            ' releases the COM objects explicitly, resets the analysis environment and then forces
            ' a full garbage collection.
            If Not pUIDGen Is Nothing Then pUIDGen = Nothing

            If (iDebug And 1) = 1 Then ApConfig.Write2Log("ds_doDelineationWork:", True, dStartSeconds)

            If Not pRasterProps Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterProps)
                pRasterProps = Nothing
            End If

            If Not pTempWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTempWorkspace)
                pTempWorkspace = Nothing
            End If

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pRasterAnalysisEnv Is Nothing Then
                ' The analysis environment is reset rather than released.
                pRasterAnalysisEnv.Reset()
            End If

            If Not pFileWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFileWorkspace)
                pFileWorkspace = Nothing
            End If

            If Not pGNetwork Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGNetwork)
                pGNetwork = Nothing
            End If

            If Not pfwLinearRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pfwLinearRef)
                pfwLinearRef = Nothing
            End If
            'Force garbage collection
            System.GC.Collect()
        End Try
' Reached by normal completion and by every early exit. It returns the table last assigned to
' htParams, which may be the one returned by ComputeLatLonFromPoint.
ExitFunction:

        Return htParams
    End Function

#End Region

#End Region


End Class
