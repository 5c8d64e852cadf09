' Computes an elevation profile along a polyline and returns the results in the same htParams
' table the caller passed in. It reads paths and layer lists from the XML configuration named by
' XMLCONFIG and opens the global geodatabase and its HUC polygon class. It may reproject the
' polyline, finds the HUC indexes it crosses, and opens the DEM rasters, either from the
' TerrainProfile layer list or from a per-HUC fallback workspace. For each DEM layer it builds
' stations from the line's vertices and inserted points, samples elevations, and projects the
' samples back with ProjectElevPoints. Failures are recorded as RETURNCODE, RETURNMSG or *_ERR
' entries and as IGPMessages.
Imports System.Collections.Generic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.Utils.ArcToolbox
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun.Utils.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.VisualBasic
Imports System.math
Imports ESRI.ArcGIS.ADF

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

    ''' <summary>
    ''' Computes the elevation profile along a polyline from the configured DEM layers
    ''' </summary>
    Public Overloads Shared Function doZProfile(ByVal pPolyline As IPolyline, ByVal bNeedProjection As Boolean, ByVal bGetZFor3DLine As Boolean, ByVal htParams As Hashtable, Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef message As IGPMessages = Nothing) As Hashtable
        ' The start time in ticks is used in Finally to report elapsed seconds through GetDSMsg,
        ' which is given 10000000 ticks per second.
        Dim dt As Long = System.DateTime.Now.Ticks
        Dim errMsg As String
        Dim i As Integer = 0
        Dim apProjMgr As ApProgworkMgr
        Dim iFromPoints As Integer = 0
        Dim pGPUtils As IGPUtilities3 = New GPUtilitiesClass
        Dim ht As Hashtable
        Dim pFWShapesMDS As IWorkspace
        Dim pFWRaster As IRasterWorkspace
        Dim pFeatureCursor As IFeatureCursor
        Dim param As String
        Dim errString As String
        Dim s1 As String
        Dim node As Xml.XmlNode
        Dim DataLayers As ApLayers
        Dim HUCPolyLayer As ApLayer
        Dim pHUCPolyy As IFeatureClass
        Dim pNewSpRef As ISpatialReference2
        Dim pOldSpRef As ISpatialReference2
        Dim pInputSpRef As String
        Dim sOutputSpRef As String
        Dim sOutputSpGeocode As String
        Dim pHUCPolyFields As ApFields
        Dim pHUCPolyField As ApField
        Dim sHucIndex As String
        Dim pApGeoDatabase As IFeatureWorkspace
        Dim pDEMDataset As IRasterDataset
        Dim pDEMRaster As IRaster
        Dim pDEMRasterLayer As IRasterLayer
        Dim pRasterProps As IRasterProps
        ' Both points are created up front because QueryFromPoint, QueryToPoint and
        ' QueryPointAndDistance write into existing point objects rather than returning new ones.
        Dim pInputPoint As IPoint = New Point
        Dim pPolylinePoint As IPoint = New Point
        Dim pPointElev As PointElev
        Dim dDistance As Double
        Dim dAngle As Double
        Dim bBeyondEnd As Boolean
        Dim pPointCollection As IPointCollection
        Dim iVirtualPoints As Integer
        Dim MapUnitsMeasurement As String

        Dim hMultiPoints As List(Of IPointCollection)
        Dim lPointElev As List(Of PointElev)
        Dim lPointElevOriginal As List(Of PointElev)
        Dim nIntervals As Integer = 5
        Dim ApLayersDEM As ApLayers
        Dim hMergedGRID As String = "MergedGRID"

        ' Every Exit Try below jumps straight to Finally, so the caller still gets htParams back,
        ' holding whatever error keys were written before the exit.
        Try
            ht = New Hashtable

            apProjMgr = ApConfigWork.apProgMgr

            pApGeoDatabase = Nothing
            errMsg = ""
            errString = ""

            sOutputSpGeocode = ""

            ' The configuration name in XMLCONFIG is the first argument of every GetFunctionParam
            ' and GetFunctionParamNode call below.
            s1 = CType(htParams.Item("XMLCONFIG"), String)
            Try
                ' Only 1 through 200 intervals are accepted; anything else, or a failed read,
                ' falls back to 5. For example, 0 becomes 5, 250 becomes 5, and 12 is kept.
                nIntervals = ApConfigBasic.HashtableGetInteger(htParams, "nIntervals", 5)
                If nIntervals <= 0 Or nIntervals > 200 Then nIntervals = 5
            Catch ex As Exception
                nIntervals = 5
            End Try
            ' iFromPoints starts from K_FORSS with a default of 1. It is later overwritten by the
            ' vertex count and then by the final point count, which the check after the DEM loop
            ' tests.
            iFromPoints = ApConfigBasic.HashtableGetInteger(htParams, K_FORSS, 1)

            ' Bit 2 of AppDebugLevel turns on the verbose diagnostic messages in this method, and
            ' bit 1 turns on the timing and DEM-loading messages.
            If Not message Is Nothing Then
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    If pPolyline Is Nothing Then
                        message.AddMessage("pPolyline is nothing =" & (pPolyline Is Nothing))
                    ElseIf pPolyline.SpatialReference Is Nothing Then
                        message.AddMessage("pPolyline.SpatialReference is nothing = True")
                    Else
                        message.AddMessage("pPolyline.SpatialReference:" & pPolyline.SpatialReference.Abbreviation & ", " & pPolyline.SpatialReference.FactoryCode & ", " & pPolyline.SpatialReference.Alias & ", " & pPolyline.SpatialReference.Name & ", " & pPolyline.SpatialReference.Remarks)
                    End If
                End If
            End If

            param = apProjMgr.GetFunctionParam(s1, "GlobalPointDelineation", K_DATAPATH, "", "")
            ' A trailing backslash is forced because names are appended to this path directly
            ' later on. For example, "D:\Dem" becomes "D:\Dem\" before "dem10" or a HUC index is
            ' added.
            param = IIf(Right(param, 1) = "\", param, param & "\")
            Dim sDataPathLocal As String = param
            If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                message.AddMessage("DataPath=" & param & " DataPathLocal=" & sDataPathLocal)
            End If
            ' The normalized local path is written back so that later readers of htParams see the
            ' same value.
            ApConfigBasic.HashtableAddValue(htParams, K_DATAPATH, param, False)

            ' The global path must name an openable feature workspace; an empty path or a failed
            ' open records GlobalDataPath_ERR and ends processing.
            param = apProjMgr.GetFunctionParam(s1, "GlobalPointDelineation", K_GLOBALDATAPATH, "", "")
            If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                message.AddMessage("DataPath=" & param)
            End If
            If param <> "" Then
                pApGeoDatabase = apProjMgr.pUtils.OpenFeatureWorkspace(param)
            End If
            If pApGeoDatabase Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath_ERR", "Cannot load global workspace from " & param, False)
                If message IsNot Nothing Then message.AddMessage("GlobalDataPath_ERR: Cannot load global Workspace from " & param)
                Exit Try
            End If
            ' After this call, K_GLOBALDATAPATH in htParams holds the opened workspace object
            ' rather than the path string.
            ApConfigBasic.HashtableAddValue(htParams, K_GLOBALDATAPATH, pApGeoDatabase, False)
            If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                message.AddMessage(param & " is nothing=" & (pApGeoDatabase Is Nothing))
            End If

            ' DataLayers from GlobalPointDelineation is only consulted by the fallback below,
            ' which looks up the raw DEM or DEM tag there.
            node = apProjMgr.GetFunctionParamNode(s1, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
            If node IsNot Nothing Then
                DataLayers = ApConfigWork.apProgMgr.GetApLayers(node, "TagName")
            ElseIf message IsNot Nothing Then
                message.AddMessage("No entry found in " & s1 & "/GlobalPointDelineation/" & ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            End If

            'Process Structures :TerrainProfile
            node = apProjMgr.GetFunctionParamNode(s1, K_GPTerrainProfile_NAME, ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
            ' Without a DataLayers node under TerrainProfile, nothing further runs and only the
            ' warning at the end of this If is issued.
            If node IsNot Nothing Then
                ApLayersDEM = apProjMgr.GetApLayers(node, "TagName")
                If Not ApLayersDEM Is Nothing AndAlso ApLayersDEM.Count > 0 Then
                    Dim pApLayer As ApLayer
                    Dim sDEMPath As String
                    For Each pApLayer In ApLayersDEM.Values
                        ' A layer with no TargetLocation is assumed to live in the local data
                        ' path.
                        If pApLayer.TargetLocation = "" Then
                            pApLayer.TargetLocation = sDataPathLocal
                        End If
                        ' For example, TargetLocation "E:\Grids" and Name "dem10" give
                        ' "E:\Grids\dem10"; the backslash is added only when missing.
                        sDEMPath = IIf(pApLayer.TargetLocation.EndsWith("\"), pApLayer.TargetLocation, pApLayer.TargetLocation & "\") & pApLayer.Name
                        pDEMDataset = Nothing
                        Try
                            ' The full target path is tried first, then the local data path plus
                            ' the layer name. An exception on the second attempt is swallowed by
                            ' the outer Catch, which leaves the dataset as Nothing.
                            Try
                                pDEMDataset = pGPUtils.OpenRasterDatasetFromString(sDEMPath)
                            Catch
                                pDEMDataset = Nothing
                            End Try
                            If pDEMDataset Is Nothing Then
                                pDEMDataset = pGPUtils.OpenRasterDatasetFromString(sDataPathLocal & pApLayer.Name)
                            End If
                        Catch ex As Exception
                        Finally
                            If (ApConfig.AppDebugLevel And 1) = 1 AndAlso message IsNot Nothing Then
                                If Not pDEMDataset Is Nothing Then
                                    message.AddMessage("DEM loaded from " & sDEMPath)
                                Else
                                    message.AddMessage("Failled to load DEM from " & sDEMPath)
                                End If
                            End If
                        End Try
                        ' pDEMDataset is reset for every layer, so after the loop it reflects only
                        ' the last layer, and that is what the fallback test below checks.
                        If Not pDEMDataset Is Nothing Then
                            pDEMRaster = pDEMDataset.CreateDefaultRaster
                            pDEMRasterLayer = New RasterLayer
                            pDEMRasterLayer.CreateFromDataset(pDEMDataset)
                            ' Storing the raster layer on the ApLayer is what lets the sampling
                            ' loop further down read it through pApLayer.pLayer.
                            pApLayer.pLayer = pDEMRasterLayer
                        End If
                    Next
                End If
                'Get HUC poly
                node = apProjMgr.GetFunctionParamNode(s1, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
                ' The HUC polygon layer is found by its LN_HUCPOLY tag in the GlobalLayers list,
                ' and its name is then opened from the global geodatabase.
                HUCPolyLayer = ApConfigWork.apProgMgr.GetApLayers(node, "TagName").GetApLayerByTagName(LN_HUCPOLY)

                pHUCPolyy = apProjMgr.pUtils.OpenFeatureClass(pApGeoDatabase, HUCPolyLayer.Name)
                If pHUCPolyy Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "HUCPoly_ERR", "Cannot find " & HUCPolyLayer.Name & " from " & param, False)
                    If Not message Is Nothing Then
                        message.AddMessage("HUCPoly_ERR Cannot find -375" & HUCPolyLayer.Name & " from " & param & " igpWorkspaceIsNothing=" & (pApGeoDatabase Is Nothing))
                        If Not pApGeoDatabase Is Nothing Then
                            Dim pWKSPath As IWorkspace = CType(pApGeoDatabase, IWorkspace)
                            message.AddMessage("ipGlobalWorkspace.PathName = " & pWKSPath.PathName)
                        End If
                    End If
                    Exit Try
                End If
                ' The HUC class's spatial reference is kept as one of the two references handed to
                ' doProjection2 when the polyline needs projecting.
                pOldSpRef = CType(CType(pHUCPolyy, IGeoDataset).SpatialReference, ISpatialReference2)
                ' Field indexes are refreshed against the opened table so that pHUCPolyField.index
                ' points at the right column when control points are computed.
                HUCPolyLayer.Fields.UpdateFieldsIndex(CType(pHUCPolyy, ITable))
                pHUCPolyField = HUCPolyLayer.Fields.GetApFieldByName(FN_HUCFIELD)

                ApConfigBasic.HashtableAddValue(htParams, LN_HUCPOLY, pHUCPolyy, False)

                'if polyLine needs Projections (UseInputDataAsIs parameter is not set), polyline geometry will be changed
                If bNeedProjection Then
                    pNewSpRef = CType(pPolyline.SpatialReference, ISpatialReference2)
                    ' The projected geometry replaces pPolyline, so the HUC lookup, the stations
                    ' and the output reference below all use the returned line.
                    pPolyline = CType(doProjection2(pPolyline,
                                                    pOldSpRef,
                                                    pNewSpRef,
                                                    CType(htParams.Item(K_FROMPROJECTIONTEXT), String),
                                                    sOutputSpRef), IPolyline)
                End If
                Dim bPolyHasZ As Boolean
                bPolyHasZ = False
                If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                    message.AddMessage("pPolyline is nothing =" & (pPolyline Is Nothing))
                End If
                ' Z awareness decides two things below: whether vertex Z values are copied into
                ' the points, and whether the DEM is sampled at all.
                Dim pZAware As ESRI.ArcGIS.Geometry.IZAware = CType(pPolyline, ESRI.ArcGIS.Geometry.IZAware)
                If pZAware IsNot Nothing AndAlso pZAware.ZAware Then bPolyHasZ = True
                ' The HUC indexes touched by the line come back as one comma-separated string.
                ' hMultiPoints is then stored under K_LSTPOINTS for later use.
                sHucIndex = GetHCUControlPoints(CType(pPolyline, Polyline), pHUCPolyy, pHUCPolyField.index, hMultiPoints, True)
                ApConfigBasic.HashtableAddValue(htParams, "HUCINDEXES", sHucIndex, True)
                Dim s() As String = sHucIndex.Split(",")
                If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                    message.AddMessage("sHucIndex=" & sHucIndex)
                End If
                ApConfigBasic.HashtableAddValue(htParams, K_LSTPOINTS, hMultiPoints, True)

                lPointElev = New List(Of PointElev)
                ' This fallback runs when no TerrainProfile DEM is configured or none could be
                ' opened. The first HUC index in the string is appended to the local data path as a
                ' workspace folder. For example, "D:\Dem\" with index "07" gives "D:\Dem\07".
                If ApLayersDEM Is Nothing OrElse ApLayersDEM.Count = 0 OrElse pDEMDataset Is Nothing Then
                    sOutputSpGeocode = sDataPathLocal & s(0)
                    pFWRaster = apProjMgr.pUtils.OpenRasterWorkspace(sOutputSpGeocode)

                    pFWShapesMDS = CType(pFWRaster, IWorkspace)
                    ' A missing HUC workspace stops processing. A message configured in
                    ' htReturnMsg for HucUnitNotFound is preferred; otherwise one is built from
                    ' the HUC list and the path, and it overwrites the RETURNMSG set just above.
                    If pFWRaster Is Nothing Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Supporting data not available for HUC " & sHucIndex & ".", False)
                        If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                            message.AddMessage("pRasterWorkspace Is Nothing " & (pFWRaster Is Nothing))
                        End If
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", EnumReturns.StopProcessing, False)
                        errMsg = ApConfigBasic.HashtableGetString(htReturnMsg, EnumReturns.HucUnitNotFound, "")
                        If errMsg = "" Then
                            errMsg = "Supporting data not available for HUC " & sHucIndex & "." & vbNewLine & "Workspace " & sOutputSpGeocode & " does not exist."
                        End If
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", errMsg, False)
                        If message IsNot Nothing Then message.AddWarning(errMsg)
                        Exit Try
                    End If
                    ' The raw DEM tag is preferred and the DEM tag is the second choice.
                    ' HUCPolyLayer is reused here to hold the DEM layer.
                    If pDEMDataset Is Nothing Then
                        Try
                            HUCPolyLayer = DataLayers.GetApLayerByTagName(LN_RAWDEM)
                            If HUCPolyLayer Is Nothing Then
                                HUCPolyLayer = DataLayers.GetApLayerByTagName(LN_DEM)
                            End If
                            ' The DEM is opened by name from the HUC workspace that was just
                            ' opened.
                            pDEMDataset = apProjMgr.pUtils.OpenRasterDataset(HUCPolyLayer.Name, pFWShapesMDS.PathName, pFWRaster)
                            If Not HUCPolyLayer Is Nothing AndAlso Not message Is Nothing AndAlso ApConfig.AppDebugLevel > 0 Then
                                message.AddMessage("Dynamically loading DEM: " & HUCPolyLayer.Name & " from " & pFWShapesMDS.PathName)
                                message.AddMessage("pDEMDataset Is Nothing " & (pDEMDataset Is Nothing))
                            End If
                        Catch ex As Exception
                            ' An exception is kept only as RETURNMSG text; the null check that
                            ' follows then sets StopProcessing.
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message, False)
                        Finally
                            If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                                message.AddMessage("doZProfile, UserPoints=" & iFromPoints)
                            End If
                        End Try
                        If pDEMDataset Is Nothing Then
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", EnumReturns.StopProcessing, False)
                            If message IsNot Nothing Then message.AddWarning("Supporting data not available for HUC " & sHucIndex & ".")
                            Exit Try
                        End If
                        ' The fallback DEM is placed in a new one-item collection keyed by its
                        ' TagName, so the sampling loop treats it exactly like a configured DEM.
                        ApLayersDEM = New ApLayers
                        pDEMRaster = pDEMDataset.CreateDefaultRaster
                        pDEMRasterLayer = New RasterLayer
                        pDEMRasterLayer.CreateFromDataset(pDEMDataset)
                        HUCPolyLayer.pLayer = pDEMRasterLayer
                        ApLayersDEM.Add(HUCPolyLayer, HUCPolyLayer.TagName)
                    End If
                ElseIf Not message Is Nothing AndAlso ApConfig.AppDebugLevel > 0 Then
                    Dim pApLayer As ApLayer
                    For Each pApLayer In ApLayersDEM.Values
                        message.AddMessage("Merged DEM is provided for StateLevel:" & pApLayer.Name & " pApLayer.pLayer is Nothing=" & (pApLayer.pLayer Is Nothing) & " " & pApLayer.FullDataPath)
                    Next
                End If

                ' Each DEM layer yields its own point list, so several configured DEMs give
                ' several profiles of the same line.
                If Not ApLayersDEM Is Nothing AndAlso ApLayersDEM.Count > 0 Then
                    Dim pApLayer As ApLayer
                    pDEMRasterLayer = Nothing
                    Dim oUnits As IProjectedCoordinateSystem
                    Dim sizeOfCell As Double
                    ' Profiles are keyed by layer name; Hashtable.Add throws on a repeated name,
                    ' and that exception ends in the outer Catch.
                    Dim hPointsElevations As New Hashtable
                    Dim pOutSpRef As ISpatialReference
                    Dim pSpRefDEM As ISpatialReference
                    Dim bProjectNeeded As Boolean = False
                    ' The output reference is the polyline's reference after any projection above,
                    ' and sampled points are brought back into it.
                    pOutSpRef = pPolyline.SpatialReference

                    For Each pApLayer In ApLayersDEM.Values
                        pDEMRasterLayer = CType(pApLayer.pLayer, IRasterLayer)
                        With pDEMRasterLayer
                            If Not pDEMRasterLayer Is Nothing Then
                                ' The spatial reference is read from the raster of the current
                                ' layer, so each layer in the loop is compared against its own
                                ' reference.
                                pSpRefDEM = CType(pDEMRasterLayer.Raster, IGeoDataset).SpatialReference
                                Dim strSpRefs As String = ""
                                Dim strGeoSpRefs As String = ""
                                Dim pPolylineProjected As IPolyline
                                If Not pSpRefDEM Is Nothing AndAlso Not pOutSpRef Is Nothing Then
                                    strSpRefs = pSpRefDEM.Name
                                    strGeoSpRefs = pOutSpRef.Name
                                    ' References are compared by name only. For example, two
                                    ' references that share a name but differ in parameters are
                                    ' treated as equal, and a missing reference on either side
                                    ' also skips projection.
                                    If pSpRefDEM.Name <> pOutSpRef.Name Then
                                        bProjectNeeded = True
                                    Else
                                        bProjectNeeded = False
                                    End If
                                Else
                                    bProjectNeeded = False
                                End If
                                If bProjectNeeded Then
                                    pPolylineProjected = CType(ApHydro.GeometryHelper.doProjection(pPolyline, pSpRefDEM, pOutSpRef), IPolyline)
                                Else
                                    pPolylineProjected = pPolyline
                                End If
                                If (ApConfig.AppDebugLevel And 1) = 1 AndAlso Not message Is Nothing Then
                                    message.AddMessage("pPolyline.SpatialRef.Name =" & strGeoSpRefs & " DEM SpRef: " & strSpRefs & " bProjectNeeded: " & bProjectNeeded)
                                    message.AddMessage("pPolylineProjected.SpatialRef.Name =" & pPolylineProjected.SpatialReference.Name & " DEM SpRef: " & strSpRefs & " bProjectNeeded: " & bProjectNeeded)
                                End If
                                ' A new list is started for each layer, so points from one DEM
                                ' never mix with another's.
                                lPointElev = New List(Of PointElev)

                                Dim idf As IIdentify = CType(pDEMRasterLayer, IIdentify)
                                ' The cell size is likewise read from the raster of the current
                                ' layer.
                                Dim rasterProperties As IRasterProps = CType(CType(pDEMRasterLayer.Raster, IGeoDataset), IRasterProps)

                                Try
                                    ' The mean X cell size sets the scale passed to InsertPoints;
                                    ' if it cannot be read, 10 map units is used.
                                    sizeOfCell = rasterProperties.MeanCellSize.X
                                Catch ex As Exception
                                    sizeOfCell = 10
                                End Try
                                pPointCollection = CType(pPolylineProjected, IPointCollection)

                                ' Distances are stations along the line. The first vertex gets 0.
                                ' The last vertex gets pPolylineProjected.Length. Inner vertices
                                ' are also measured along pPolylineProjected, so all stations are
                                ' in the same units.
                                iFromPoints = pPointCollection.PointCount
                                ' For a line whose two segments measure 30 and 40, the stations
                                ' come out as 0, 30 and 70. The middle value comes from
                                ' QueryPointAndDistance with asRatio False, which returns distance
                                ' along the curve.
                                For i = 0 To iFromPoints - 1
                                    If i = 0 Then
                                        pPolylineProjected.QueryFromPoint(pInputPoint)
                                        dDistance = 0
                                    ElseIf i = iFromPoints - 1 Then
                                        pPolylineProjected.QueryToPoint(pInputPoint)
                                        dDistance = pPolylineProjected.Length
                                    Else
                                        pInputPoint = pPointCollection.Point(i)
                                        pPolylineProjected.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pInputPoint, False, pPolylinePoint, dDistance, dAngle, bBeyondEnd)
                                    End If
                                    ' Coordinates are always taken from the vertex itself. For the
                                    ' first and last vertex this matches the point returned by the
                                    ' query above.
                                    pInputPoint = pPointCollection.Point(i)
                                    pPointElev = New PointElev

                                    pPointElev.IsUserPoint = True
                                    pPointElev.X = pInputPoint.X
                                    pPointElev.Y = pInputPoint.Y
                                    ' Z is copied only for a Z-aware line. Otherwise it keeps its
                                    ' PointElev default until the DEM sampling fills it.
                                    If bPolyHasZ Then
                                        pPointElev.Z = pInputPoint.Z
                                    End If
                                    pPointElev.S = dDistance
                                    lPointElev.Add(pPointElev)
                                Next
                                Dim pSRef As ISpatialReference
                                ' InsertPoints receives the station list, nIntervals and the cell
                                ' size, and its result replaces the list built from the vertices.
                                lPointElev = InsertPoints(pPolylineProjected, lPointElev, nIntervals, sizeOfCell)

                                pSRef = pPolyline.SpatialReference
                                ' Unit names are recorded only for projected references. For a
                                ' geographic reference MapUnitsMeasurement is not set here and is
                                ' passed to GetPointElevations as it stands.
                                If TypeOf pSRef Is IProjectedCoordinateSystem OrElse TypeOf pSRef Is IProjectedCoordinateSystem2 OrElse TypeOf pSRef Is IProjectedCoordinateSystem3 Then
                                    oUnits = CType(pSRef, IProjectedCoordinateSystem)
                                    Dim mpu As ILinearUnit
                                    mpu = oUnits.CoordinateUnit
                                    If Not mpu Is Nothing Then
                                        Dim MeasuresPerUnit As Double
                                        MeasuresPerUnit = mpu.MetersPerUnit
                                        MapUnitsMeasurement = oUnits.CoordinateUnit.Name

                                        ApConfigBasic.HashtableAddValue(htParams, "MapUnits", MapUnitsMeasurement, False)
                                    End If
                                End If
                                ' A Z-aware line keeps its own vertex Z values unless
                                ' bGetZFor3DLine is set; in that case there is no DEM lookup and
                                ' no back-projection.
                                If bGetZFor3DLine OrElse Not bPolyHasZ Then
                                    ' The index range 0 to Count minus 1 samples every point,
                                    ' including those added by InsertPoints.
                                    GetPointElevations(lPointElev, pDEMRasterLayer, 0, lPointElev.Count - 1, MapUnitsMeasurement, message)
                                    ' Only X and Y go back to the polyline's reference. The S
                                    ' stations stay as measured on the line projected into the DEM
                                    ' reference.
                                    If bProjectNeeded Then
                                        Dim dt4 As Long = System.DateTime.Now.Ticks
                                        lPointElev = ProjectElevPoints(lPointElev, pSpRefDEM, pOutSpRef)
                                        If (ApConfig.AppDebugLevel And 1) = 1 AndAlso Not message Is Nothing Then

                                            message.AddMessage("ProjectElevPoints nPoints=" & lPointElev.Count & " ds=" & ApConfigBasic.GetDSMsg(dt4, -1L, 10000000L, "0.00", "s"))
                                        End If
                                    End If
                                End If
                            End If
                            ' When the layer has no raster, the list left from the previous layer,
                            ' or the empty list made before the loop, is stored under this name.
                            iFromPoints = lPointElev.Count
                            hPointsElevations.Add(pApLayer.Name, lPointElev)
                        End With

                    Next
                    ' "lPointElev" in htParams holds the per-layer Hashtable of point lists, not a
                    ' single list.
                    ApConfigBasic.HashtableAddValue(htParams, "lPointElev", hPointsElevations, True)
                    ApConfigBasic.HashtableAddValue(htParams, K_ApLayersDEM, ApLayersDEM, True)
                Else
                    If Not message Is Nothing Then
                        message.AddMessage("Problem with DEM " & HUCPolyLayer.AliasName)
                    End If
                End If
            ElseIf Not message Is Nothing Then
                message.AddWarning("Node " & ApConfigWork.K_LayersNode & "[@TagName='DataLayers'] is not defined in the configuration XML for node " & s1 & " and ApFunction TerrainProfile.")
            End If
            If iFromPoints = 0 Then lPointElev = Nothing
        Catch ex As Exception
            If Not message Is Nothing Then
                message.AddMessage("doZProfile: " & ex.ToString)
            End If
        Finally
            If Not pFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not message Is Nothing AndAlso (ApConfig.AppDebugLevel And 1) = 1 Then
                message.AddMessage("doZProfile " & ApConfigBasic.GetDSMsg(dt, -1L, 10000000L, "0.00", "s"))
            End If
            ' ReleaseComObject frees the COM references at once instead of waiting for
            ' finalization, and the GC.Collect that follows sweeps any remaining wrappers.
            If Not pFWRaster Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFWRaster)
                pFWRaster = Nothing
            End If
            If Not pGPUtils Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGPUtils)
                pGPUtils = Nothing
            End If
            GC.Collect()
        End Try
        ' The return value is the caller's own htParams, enlarged with results or error entries,
        ' not a new table.
        Return htParams
    End Function

    ''' <summary>
    ''' Each point gets a new PointClass tagged with pSpRefFrom, is projected into pSpRefTo through
    ''' projectGeo, and only its X and Y change. A point whose projection throws is dropped, so the
    ''' result can be shorter than the input, with order otherwise kept. A Nothing list makes the
    ''' For Each throw, and the outer Catch then returns an empty list.
    ''' </summary>
    Public Shared Function ProjectElevPoints(ByVal lPointElev As List(Of PointElev), ByVal pSpRefFrom As ISpatialReference, ByVal pSpRefTo As ISpatialReference) As List(Of PointElev)
        Dim lPointElevProjected As New List(Of PointElev)
        Dim pPoint As IPoint
        Dim pPointElev As PointElev
        Dim pPointElevProjected As PointElev

        Try
            For Each pPointElev In lPointElev
                Try
                    pPoint = New PointClass()
                    pPoint.SpatialReference = pSpRefFrom
                    pPoint.X = pPointElev.X
                    pPoint.Y = pPointElev.Y
                    Dim sProjMsg As String = ""
                    pPoint = CType(ApHydro.GeometryHelper.projectGeo(CType(pPoint, ESRI.ArcGIS.Geometry.IGeometry2), pSpRefTo, "", sProjMsg), IPoint)
                    pPointElevProjected = New PointElev
                    pPointElevProjected.X = pPoint.X
                    pPointElevProjected.Y = pPoint.Y
                    ' Z, S and the user-point flag are copied unchanged, because the elevations
                    ' and stations were already fixed in the DEM reference.
                    pPointElevProjected.Z = pPointElev.Z
                    pPointElevProjected.S = pPointElev.S
                    pPointElevProjected.IsUserPoint = pPointElev.IsUserPoint
                    lPointElevProjected.Add(pPointElevProjected)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try

        ' A new list is returned, and the input list and its items are left unmodified.
        Return lPointElevProjected
    End Function

End Class
