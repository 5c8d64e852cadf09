' Builds an elevation profile along a polyline. It samples the line's vertices into a list of
' PointElev records that hold X, Y and the distance along the line, then opens a global workspace
' and a HUC polygon feature class named in the XML configuration, and works out which HUC units
' the line crosses. For each HUC it opens a raster workspace under the data path, densifies the
' sample list once using the raster cell size, and reads elevations from the DEM layer. When the
' line had to be reprojected into the HUC coordinate system, the samples are projected back and
' gathered into a 3D polyline. Inputs, results and error messages all travel in the same htParams
' hashtable.
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns htParams with "lPointElev" (the sample list, or Nothing when it is empty) and
    ''' "LINE3D" added. Failures add keys such as "GlobalDataPath_ERR", "HUCPoly_ERR", "RETURNCODE"
    ''' or "RETURNMSG", and some of them return early. An empty hucindex makes the HUC list come
    ''' from intersecting the line with the HUC polygons; otherwise hucindex is used as a comma
    ''' separated list. messages gets a warning only when an exception reaches the outer handler.
    ''' </summary>
    Public Shared Function doZProfile(ByVal pPolyline As IPolyline, ByVal htParams As Hashtable, Optional ByVal hucindex As String = "", Optional ByRef messages As IGPMessages = Nothing) As Hashtable

        Dim sDebug As Integer

        Dim pWS As IWorkspace
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pHUCPolyFC As IFeatureClass
        Dim pHUCPolySpRef As ISpatialReference2

        Dim pApDSStr As String
        Dim pApGlobalDSStr As String
        Dim sDataPath As String
        Dim sHucDSStr As String

        Dim sMsg As String

        Dim pApMgr As ApProgworkMgr
        Dim pApUtils As ApUtilsGen
        Dim sConfigfn As String
        Dim sConfigNodeName As String
        Dim node As Xml.XmlNode

        Dim pApHUCIDField As ApField
        Dim pFWS As IFeatureWorkspace
        Dim pFeatureCursor As IFeatureCursor
        Dim pPointElevLV As List(Of PointElev)
        Dim pLayerSpRef As ISpatialReference2
        Dim pRasterLayer As IRasterLayer
        Dim pRasterWorkspace As IRasterWorkspace
        Dim pRaster As IRaster
        Dim pIIdentify As IIdentify
        Dim pRasterProps As IRasterProps
        Dim pThreeDLine As IPointCollection
        ' Start time in ticks, passed to Write2Log and GetDSMsg so the log can show elapsed time.
        Dim ds As Long = DateTime.Now.Ticks
        Dim sGeoTransformationArea As String
        Dim Mpu As Double

        Dim pMyPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim pFromToPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
        Dim iVertexPosition As Integer
        Dim dDistanceAlongCurve As Double
        Dim dDistanceFromCurve As Double
        Dim bRightSide As Boolean


        Dim pPointElev As PointElev

        Dim numberIntervals As Integer = 5
        Dim MetersPerUnit As Double
        Dim pUnitsConvertionToMeters As ILinearUnit

        ' Zero is later treated as "cell size not yet known", and the value is reset to 0 before
        ' the HUC loop.
        Dim dMeanCellSize_XY As Double = 1
        Dim pIPointCollection As IPointCollection
        Dim nPoints As Integer
        Dim iPointsScreened As Integer
        Dim nScreen As Integer
        Dim iPoint As Integer
        Dim sPrjUnitName As String  'ProjectLinearUnitName 
        Dim ipHUCPolyList As List(Of IPointCollection)
        Dim sHUCIndexes As String
        Dim sHUCs() As String
        Dim hucid As Integer
        Dim bProjectLayer As Boolean = False
        Dim pPrjLayerSpRef As IProjectedCoordinateSystem
        Dim pPrjUnits As ILinearUnit
        Try
            Try
                ' ApDebug is a bitmask, and each logging block below tests its own bit with And
                ' against EnumDebugMask.
                sDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch err As Exception
                sDebug = 0
            End Try
            If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then Call ApConfig.Write2Log("begin ApHydroFunctions.doZProfile")
            pApMgr = ApConfigWork.apProgMgr
            pApUtils = pApMgr.pUtils
            sConfigfn = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG")
            sConfigNodeName = ApConfig.ConfigNodeName()
            sGeoTransformationArea = ApConfigBasic.HashtableGetValue(htParams, "GeoTransformationArea", Nothing)
            Try
                ' Accepted range is 1 to 200, and anything outside it or unreadable falls back to
                ' 5: for example 0 gives 5 and 250 gives 5.
                numberIntervals = ApConfigBasic.HashtableGetInteger(htParams, "nIntervals", 5)
                If numberIntervals <= 0 Or numberIntervals > 200 Then
                    numberIntervals = 5
                End If
            Catch ex As Exception
                numberIntervals = 5
            End Try

            'make it in consistent with UI linear unit
            pLayerSpRef = pPolyline.SpatialReference
            pThreeDLine = New ESRI.ArcGIS.Geometry.Polyline
            If CType(pPolyline, IZAware).ZAware Then
            End If

            ' Only a projected input reference sets MetersPerUnit, sPrjUnitName and Mpu. For any
            ' other reference they keep their defaults (0 and Nothing), and those defaults are
            ' what reach GetPointElevations.
            If TypeOf (pLayerSpRef) Is IProjectedCoordinateSystem Or TypeOf (pLayerSpRef) Is IProjectedCoordinateSystem2 _
                Or TypeOf (pLayerSpRef) Is IProjectedCoordinateSystem3 Then
                pPrjLayerSpRef = pLayerSpRef
                pPrjUnits = pPrjLayerSpRef.CoordinateUnit
                If Not pPrjUnits Is Nothing Then
                    MetersPerUnit = pPrjUnits.MetersPerUnit
                    sPrjUnitName = pPrjLayerSpRef.CoordinateUnit.Name
                    Mpu = pPrjUnits.ConversionFactor
                End If
            End If

            pPointElevLV = New List(Of PointElev)
            pIPointCollection = pPolyline
            nPoints = pIPointCollection.PointCount
            pIPointCollection = pPolyline
            nScreen = 1
            ' Thins long lines to about 500 samples. Assigning the Double quotient to an Integer
            ' rounds it, so 1800 vertices give a step of 4 and samples 0, 4, ... 1792, then the
            ' end vertex 1799 (450 in all).
            If nPoints > 500 Then
                nScreen = nPoints / 500
            End If
            ' Upper bound is Int((nPoints - 1) / nScreen). For 300 vertices nScreen stays 1, so
            ' the loop runs 0 to 299 and samples every vertex.
            For iPoint = 0 To Int(CDbl(nPoints - 1) / nScreen)
                iPointsScreened = iPoint * nScreen
                ' The first sample gets distance 0. Its coordinates are read from vertex 0 after
                ' the If block, as for every other sample.
                If iPoint = 0 Then
                    pPolyline.QueryFromPoint(pMyPoint)
                    dDistanceAlongCurve = 0
                ElseIf iPointsScreened = Int(CDbl(nPoints - 1) / nScreen) * nScreen Then
                    pPolyline.QueryToPoint(pMyPoint)
                    dDistanceAlongCurve = pPolyline.Length
                    iPointsScreened = nPoints - 1
                Else
                    'recreate insure the point is on polyline
                    pMyPoint = pIPointCollection.Point(iPointsScreened)
                    ' With no extension and asRatio False, dDistanceAlongCurve receives the
                    ' vertex's distance from the start in the line's own units. The nearest point,
                    ' offset and side outputs are not used afterwards.
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMyPoint, False, pFromToPoint, dDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                End If
                ' X and Y always come from the screened vertex itself, whichever branch supplied
                ' the distance.
                pMyPoint = pIPointCollection.Point(iPointsScreened)
                pPointElev = New PointElev()
                pPointElev.IsUserPoint = True
                pPointElev.X = pMyPoint.X
                pPointElev.Y = pMyPoint.Y
                pPointElev.S = dDistanceAlongCurve
                pPointElevLV.Add(pPointElev)
            Next
            ' From here the cell size is taken from the first DEM opened, unless the reprojection
            ' branch below sets it first.
            dMeanCellSize_XY = 0
            sDataPath = pApMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")
            ' A trailing backslash is forced because the HUC index is appended directly to this
            ' path to name each raster workspace: "D:\data" becomes "D:\data\", then "D:\data\" &
            ' index.
            sDataPath = IIf(Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\") 'sWorkingFolder:sWorking directory
            pApDSStr = sDataPath 'DataPath aka sWorkingFolder 
            ApConfigBasic.HashtableAddValue(htParams, "DataPath", pApDSStr)
            ' The global path holds the feature data (the HUC polygons), while DataPath holds the
            ' per-HUC raster folders.
            sDataPath = pApMgr.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "GlobalDataPath", "", "") 'sGlobalDataPath
            pApGlobalDSStr = sDataPath

            ' If the global workspace cannot be opened, the method returns with only
            ' "GlobalDataPath_ERR" set and no "lPointElev".
            pFWS = pApMgr.pUtils.OpenFeatureWorkspace(pApGlobalDSStr)
            If pFWS Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath_ERR", "Cannot load global workspace from " & pApGlobalDSStr)
                Call ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & pApGlobalDSStr, True)
                Return htParams
            End If
            ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pFWS)
            If (ApConfigBasic.WebDebug And EnumDebugMask.BASIC) = EnumDebugMask.BASIC = True Then
                Call ApConfig.Write2Log(pApGlobalDSStr & " is nothing=" & (pFWS Is Nothing))
            End If
            ' The DataLayers group supplies the DEM layer names used inside each HUC workspace. If
            ' it is missing, this is only logged and pApLayers stays Nothing.
            node = pApMgr.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            If Not node Is Nothing Then
                pApLayers = ApConfigWork.apProgMgr.GetApLayers(node, "TagName")
            Else
                Call ApConfig.Write2Log("No entry found in " & sConfigNodeName & "/GlobalPointDelineation/" & ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            End If
            ' The GlobalLayers group names the HUCPoly feature class in the global workspace. Its
            ' "Name" field index is what GetHUCControlPoints uses to label HUCs.
            node = pApMgr.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
            If Not node Is Nothing Then
                pApLayer = ApConfigWork.apProgMgr.GetApLayers(node, "TagName").GetApLayerByTagName("HUCPoly")
                Call ApConfig.Write2Log("oApLayer.name - HUCPoly layer: " & Trim(pApLayer.Name))
                pHUCPolyFC = pApMgr.pUtils.OpenFeatureClass(pFWS, Trim(pApLayer.Name))
                If pHUCPolyFC Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "HUCPoly_ERR", "Cannot find " & pApLayer.Name & " from " & pApGlobalDSStr)
                    Call ApConfig.Write2Log("HUCPoly_ERR Cannot find " & pApLayer.Name & " from " & pApGlobalDSStr, True)
                    Return htParams
                End If
                pHUCPolySpRef = CType(pHUCPolyFC, IGeoDataset).SpatialReference
                Call ApConfig.Write2Log("ipHUCPolySpRef: " & pHUCPolySpRef.Name)
                ' Binds the configured fields to their positions in the opened feature class so
                ' that pApHUCIDField.index points at a real column.
                pApLayer.Fields.UpdateFieldsIndex(pHUCPolyFC)
                pApHUCIDField = pApLayer.Fields.GetApFieldByName("Name")
                ApConfigBasic.HashtableAddValue(htParams, "HUCPoly", pHUCPolyFC)
            End If

            'when pPolyline's spatial reference is other sRef (not whole projected coord system)
            If Not pHUCPolySpRef Is Nothing And Not pLayerSpRef Is Nothing AndAlso pHUCPolySpRef.Name <> pLayerSpRef.Name Then
                bProjectLayer = True
                If TypeOf (pHUCPolySpRef.Name) Is IProjectedCoordinateSystem Or TypeOf (pHUCPolySpRef.Name) Is IProjectedCoordinateSystem2 _
                    Or TypeOf (pHUCPolySpRef.Name) Is IProjectedCoordinateSystem3 Then
                    pUnitsConvertionToMeters = pPrjLayerSpRef.CoordinateUnit
                    If Not pUnitsConvertionToMeters Is Nothing Then
                        dMeanCellSize_XY = pUnitsConvertionToMeters.MetersPerUnit
                    End If
                End If
                ' The optional geotransformation area is passed through to projectGeo, and the HUC
                ' reference is set on the result afterwards.
                pPolyline = GeometryHelper.projectGeo(pPolyline, pHUCPolySpRef, sGeoTransformationArea)
                pPolyline.SpatialReference = pHUCPolySpRef

                'need re-create pPointElevLV since pPolyline reprojected
                pPointElevLV = New List(Of PointElev)
                pIPointCollection = pPolyline
                nPoints = pIPointCollection.PointCount
                pIPointCollection = pPolyline
                nScreen = 1
                If nPoints > 500 Then
                    nScreen = nPoints / 500
                End If
                For iPoint = 0 To Int(CDbl(nPoints - 1) / nScreen)
                    iPointsScreened = iPoint * nScreen
                    If iPoint = 0 Then
                        pPolyline.QueryFromPoint(pMyPoint)
                        dDistanceAlongCurve = 0
                    ElseIf iPointsScreened = Int(CDbl(nPoints - 1) / nScreen) * nScreen Then
                        pPolyline.QueryToPoint(pMyPoint)
                        dDistanceAlongCurve = pPolyline.Length
                        iPointsScreened = nPoints - 1
                    Else
                        'recreate insure the point is on polyline
                        pMyPoint = pIPointCollection.Point(iPointsScreened)
                        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pMyPoint, False, pFromToPoint, dDistanceAlongCurve, dDistanceFromCurve, bRightSide)
                    End If
                    pMyPoint = pIPointCollection.Point(iPointsScreened)
                    pPointElev = New PointElev()
                    pPointElev.IsUserPoint = True
                    pPointElev.X = pMyPoint.X
                    pPointElev.Y = pMyPoint.Y
                    pPointElev.S = dDistanceAlongCurve
                    pPointElevLV.Add(pPointElev)
                Next
            End If


            ' The resulting index string is written back as "HUCINDEXES", replacing any earlier
            ' value, so callers see which units were used.
            If hucindex = "" Then
                sHUCIndexes = GetHUCControlPoints(pPolyline, pHUCPolyFC, pApHUCIDField.index, ipHUCPolyList, True)
            Else
                sHUCIndexes = hucindex
            End If
            ApConfigBasic.HashtableAddValue(htParams, "HUCINDEXES", sHUCIndexes, True)

            ' Each comma separated token names one subfolder under DataPath: for example
            ' "0101,0102" gives two workspaces, DataPath & "0101" and DataPath & "0102".
            sHUCs = sHUCIndexes.Split(",")
            If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then Call ApConfig.Write2Log("Intersected huc polygons: " & sHUCIndexes)
            Dim bInsertPoint As Boolean = False
            Dim bHasHucData As Boolean = False

            Dim sDsNames As String = ""
            ' Every HUC writes into the same pPointElevLV. GetPointElevations is called over the
            ' whole index range 0 to Count - 1 for each HUC that has a DEM.
            For hucid = 0 To sHUCs.Length - 1
                sHUCIndexes = sHUCs(hucid)
                If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then Call ApConfig.Write2Log("Processing huc " & sHUCs(hucid), True, ds)
                '**check elevation raster 
                sHucDSStr = pApDSStr & sHUCIndexes
                pRasterWorkspace = pApMgr.pUtils.OpenRasterWorkspace(sHucDSStr)
                pWS = pRasterWorkspace
                ' A missing workspace adds the index to sDsNames and sets RETURNCODE and RETURNMSG
                ' to HucUnitNotFound, and the loop then moves on to the next HUC.
                If pRasterWorkspace Is Nothing Then
                    If sDsNames = "" Then
                        sDsNames = sHUCIndexes
                    Else
                        sDsNames = sDsNames & ", " & sHUCIndexes
                    End If

                    If (ApConfigBasic.WebDebug And EnumDebugMask.BASIC) = EnumDebugMask.BASIC = True Then
                        Call ApConfig.Write2Log("pRasterWorkspace Is Nothing " & (pRasterWorkspace Is Nothing))
                    End If
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound)
                    sMsg = ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg)
                Else
                    ' A layer tagged RawDEM is preferred, and the one tagged DEM is used only when
                    ' RawDEM is not configured.
                    pApLayer = pApLayers.GetApLayerByTagName("RawDEM")
                    If pApLayer Is Nothing Then
                        pApLayer = pApLayers.GetApLayerByTagName("DEM")
                    End If
                    Dim pelevdataset As IRasterDataset
                    Try
                        ' Any exception while opening the dataset is handled the same way as a
                        ' dataset that was not found: the HUC is listed in sDsNames.
                        pelevdataset = pApMgr.pUtils.OpenRasterDataset(Trim(pApLayer.Name), pWS.PathName, pRasterWorkspace)
                        If (ApConfigBasic.WebDebug And EnumDebugMask.BASIC) = EnumDebugMask.BASIC = True Then
                            Call ApConfig.Write2Log("oaplayer is nothing " & (pApLayer Is Nothing))
                            If Not pApLayer Is Nothing Then
                                Call ApConfig.Write2Log(pApLayer.Name & " " & pWS.PathName, False, ds)
                                Call ApConfig.Write2Log("pDEMDataset Is Nothing " & (pelevdataset Is Nothing))
                            End If
                        End If
                    Catch err As Exception
                        pelevdataset = Nothing
                    End Try
                    If pelevdataset Is Nothing Then
                        If sDsNames = "" Then
                            sDsNames = sHUCIndexes
                        Else
                            sDsNames = sDsNames & ", " & sHUCIndexes
                        End If
                    Else
                        ' Set as soon as any one HUC yields a DEM. It decides between the
                        ' "Supporting data not available" return and the normal result.
                        bHasHucData = True
                        pRaster = pelevdataset.CreateDefaultRaster()
                        pRasterLayer = New RasterLayer
                        pRasterLayer.CreateFromDataset(pelevdataset)

                        ' The cell size is read once, from the first DEM found, unless it is
                        ' already set. If reading it throws, 10 is used instead.
                        If dMeanCellSize_XY = 0 Then
                            pIIdentify = pRasterLayer
                            pRasterProps = pRaster
                            Try
                                dMeanCellSize_XY = pRasterProps.MeanCellSize.X
                            Catch ex As Exception
                                dMeanCellSize_XY = 10
                            End Try
                        End If ' meanCell, even no cell found in current hucid, could find in other hucids 


                        If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then Call ApConfig.Write2Log("before insert point " & CStr(pPointElevLV.Count), True, ds)
                        If dMeanCellSize_XY > 0 Then

                            ' InsertPoints runs only once, before the first elevation lookup.
                            ' Later HUCs reuse the densified list, so the point count stays fixed
                            ' after this.
                            If Not bInsertPoint Then
                                pPointElevLV = InsertPoints(pPolyline, pPointElevLV, numberIntervals, dMeanCellSize_XY)
                                bInsertPoint = True
                            End If

                        End If
                        If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then Call ApConfig.Write2Log("after insert point " & CStr(pPointElevLV.Count), True, ds)
                        ' The unit name and conversion factor come from the input line's projected
                        ' reference, not from the raster.
                        GetPointElevations(pPointElevLV, pRasterLayer, 0, pPointElevLV.Count - 1, sPrjUnitName, Mpu)
                    End If

                End If
            Next

            ' With no usable DEM at all, RETURNMSG lists the failed HUCs, for example "0101,
            ' 0102", and lPointElev is set to Nothing.
            If Not bHasHucData Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC(s) " & sDsNames & ".", True)
                ApConfigBasic.HashtableAddValue(htParams, "lPointElev", Nothing, True)
                Return htParams
            End If


            ' Only after reprojection, each sample is projected back to the input reference, with
            ' S carried in M. X and Y are overwritten and the point is appended to LINE3D. A point
            ' that fails is logged and keeps its HUC coordinates. Without reprojection LINE3D
            ' stays an empty polyline.
            If bProjectLayer Then
                For iPoint = 0 To pPointElevLV.Count - 1
                    Try
                        pPointElev = pPointElevLV.Item(iPoint)
                        Dim pPnt3 As New Point()
                        pPnt3.X = pPointElev.X
                        pPnt3.Y = pPointElev.Y
                        pPnt3.Z = pPointElev.Z
                        pPnt3.M = pPointElev.S
                        pPnt3.SpatialReference = pHUCPolySpRef
                        Dim pPntPrj As IPoint = GeometryHelper.projectGeo(pPnt3, pLayerSpRef, sGeoTransformationArea)
                        pPointElev.X = pPntPrj.X
                        pPointElev.Y = pPntPrj.Y
                        sMsg = pPntPrj.M
                        sMsg = pPnt3.M
                        pThreeDLine.AddPoint(pPntPrj)
                    Catch ex As Exception
                        Call ApConfig.Write2Log("ArcHydroOp, " & (ex.ToString()))
                    End Try
                Next
            End If

            ' Only the workspace and raster from the last HUC iteration are still referenced here,
            ' and those are the ones released.
            If Not pRasterWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If
            If Not pRaster Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRaster)
                pRaster = Nothing
            End If
            ' An empty list is returned as Nothing rather than as a list with no items.
            If pPointElevLV.Count = 0 Then pPointElevLV = Nothing
            ApConfigBasic.HashtableAddValue(htParams, "lPointElev", pPointElevLV, True)
            ApConfigBasic.HashtableAddValue(htParams, "LINE3D", pThreeDLine, True)

        Catch ex As Exception
            ' The exception text and stack trace are stored under the class name key, and the
            ' message also replaces RETURNMSG.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace)
            Call ApConfig.Write2Log("doZProfile: " & ex.ToString())
            sMsg = ex.Message
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg, True)
            If Not messages Is Nothing Then
                messages.AddWarning(ex.ToString())
            End If
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (sDebug And EnumDebugMask.EXCEPTION_SEQ) = EnumDebugMask.EXCEPTION_SEQ Then Call ApConfig.Write2Log("ArcHydroOpdoZProfile: ", True, ds)
            If (sDebug And EnumDebugMask.CODE_SEQUENCE) = EnumDebugMask.CODE_SEQUENCE Then
                ApConfigBasic.HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(ds))

            End If
            ' Repeated in Finally so the raster workspace is released even when an exception
            ' skipped the release in the main path.
            If Not pRasterWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If
            ' Forces a collection so that COM wrappers no longer referenced are finalized before
            ' the call returns.
            Call System.GC.Collect()
        End Try
        ' Reached after normal completion and after a handled exception, so callers always inspect
        ' htParams for results or messages.
        Return htParams
    End Function

End Class
