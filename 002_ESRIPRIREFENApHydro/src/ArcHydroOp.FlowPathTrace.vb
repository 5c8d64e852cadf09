' Traces the downstream flow path from one point over a flow-direction raster and stores the
' resulting polyline in the caller's parameter hashtable. Configuration from the program manager
' supplies a global feature workspace, the HUC polygon layer and a per-unit raster data path. The
' point is projected into the HUC layer's spatial reference, and the name of the HUC polygon
' containing it selects the raster workspace that holds the flow-direction grid. A cost-path
' operation on that grid produces the path, which can be clipped to a watershed polygon and is
' projected back into the point's own spatial reference. Every result and error message goes into
' htParams, which is also what the function returns.
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.geoAnalyst

Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Win32
Imports System.Xml
Imports System.Drawing
Imports System.Math
Imports SDF2XML


Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

#Region "Geometry Manipulation - point snap to Lines, Endpoints..."


    ''' <summary>
    ''' Expects htParams to carry XMLCONFIG and optionally ApDebug, SearchTolScale and
    ''' GeoTransformationArea. It adds DataPath, GlobalDataPath, HUCPoly and, on success, FLOWPATH,
    ''' plus RETURNMSG or RETURNCODE on failure. Each configuration failure uses Exit Try, which
    ''' skips to the Finally block, so the caller always gets htParams back and must check these
    ''' keys. When messages is supplied, warnings are also reported there.
    ''' </summary>
    Public Shared Function doFlowPathTrace(ByVal pPoint As IPoint, ByVal pWshPoly As IPolygon, ByVal htParams As Hashtable, Optional ByRef messages As IGPMessages = Nothing) As Hashtable


        Dim pFeatureCursor As IFeatureCursor
        Dim pEnv As IEnvelope
        Dim sMsg As String
        Dim iDebugVal As Integer
        Dim pRasterWs As IRasterWorkspace
        Dim sGeoTransArea As String
        Dim apLayer As ApFramework.ApLayer
        Dim apLayers As ApFramework.ApLayers


        Dim pSrcRasterDS As IRasterDataset
        Dim pRawRasterWs As IWorkspace
        Dim pFlowPrjPG As IPolyline
        Dim sHucIndex As String


        Dim pSpatialRef As ISpatialReference2
        Dim pHucPolySpaRef As ISpatialReference2

        Dim sDataPath, sDataPathConfig As String
        Dim pRasterPath As String
        Dim xmlAHParentNode As XmlNode
        Dim sp As Long = DateTime.Now.Ticks
        Dim returnMsg As String
        Dim sPath As String
        Dim pFeatureClass As IFeatureClass

        Dim iHucUnitFld As ApFramework.ApField
        Dim pGeoCol As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim pRasterGrid As ESRI.ArcGIS.Geodatabase.IRaster

        Dim pDistanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
        Dim pPointCol As IPointCollection
        Dim pFeatureWS As IFeatureWorkspace
        Dim dSearchTol As Double

        Try
            Dim outHashTable As Hashtable
            outHashTable = New Hashtable

            Dim pUtils As ApFramework.ApUtilsGen
            Dim pprogMgr As ApFramework.ApProgworkMgr

            pprogMgr = ApFramework.ApConfigWork.apProgMgr
            pUtils = pprogMgr.pUtils

            ' The caller's spatial reference is captured before pPoint is reassigned to its
            ' projected copy, because the final path is projected back into it.
            pSpatialRef = CType(pPoint.SpatialReference, ISpatialReference2)
            Dim sXmlApFuncName As String = ApConfig.ConfigNodeName(ApFramework.ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", ""))

            Try
                ' ApDebug is read as bit flags: bit 1 logs path details and bit 8 logs the point
                ' and HUC index. If reading or converting the value throws, the global WebDebug
                ' setting is used instead.
                iDebugVal = CInt(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "ApDebug", Nothing, True))
            Catch ex As Exception
                iDebugVal = ApFramework.ApConfigBasic.WebDebug
            End Try

            Try
                dSearchTol = CDbl(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "SearchTolScale", Nothing, True))
            Catch ex As Exception
                Try
                    dSearchTol = pEnv.Width / 80
                Catch ex2 As Exception
                End Try
            End Try

            ' sDataPathConfig keeps the value exactly as configured, for the error message when
            ' the raster workspace is missing.
            sPath = pprogMgr.GetFunctionParam(sXmlApFuncName, "GlobalPointDelineation", "DataPath", "", "")
            sDataPathConfig = sPath
            ' Adds a trailing backslash so the HUC index can be appended directly. For example,
            ' "rasters" becomes "rasters\", and with index "0101" the path is "rasters\0101".
            sPath = CStr(IIf(Right(sPath, 1) = "\", sPath, sPath & "\"))
            sDataPath = sPath
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "DataPath", sPath, False)

            sPath = pprogMgr.GetFunctionParam(sXmlApFuncName, "GlobalPointDelineation", "GlobalDataPath", "", "")
            ' The workspace is opened before the path is tested, so an empty path and a failed
            ' open both give the same RETURNMSG.
            pFeatureWS = pprogMgr.pUtils.OpenFeatureWorkspace(sPath)
            If Trim(sPath) = "" OrElse pFeatureWS Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from GlobalDataPath= " & sPath & ".", True)
                ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sPath, True, -1L, True, "", Nothing)
                Exit Try
            End If
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pFeatureWS, False)
            ' Bit 2 of WebDebug logs whether the global workspace opened.
            If (ApFramework.ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log(sPath & " is nothing=" & CStr(pFeatureWS Is Nothing), False, -1L, True, "", Nothing)
            End If

            ' The DataLayers node defines the per-HUC raster layers, such as the flow-direction
            ' grid. apLayers is kept for the lookup inside the raster block.
            xmlAHParentNode = pprogMgr.GetFunctionParamNode(sXmlApFuncName, "GlobalPointDelineation", ApFramework.ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", "", "")
            If Not xmlAHParentNode Is Nothing Then
                apLayers = ApFramework.ApConfigWork.apProgMgr.GetApLayers(xmlAHParentNode, "TagName")
            Else
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "No entry found in " & sXmlApFuncName & "/GlobalPointDelineation/" & ApFramework.ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", True, False)
                ApConfig.Write2Log("No entry found in " & sXmlApFuncName & "/GlobalPointDelineation/" & ApFramework.ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", False, -1L, True, "", Nothing)
                Exit Try
            End If

            xmlAHParentNode = pprogMgr.GetFunctionParamNode(sXmlApFuncName, "GlobalPointDelineation", ApFramework.ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
            If xmlAHParentNode Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "No entry found in " & sXmlApFuncName & "/GlobalPointDelineation/" & ApFramework.ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", True, False)
                Exit Try
            End If

            'HUC polygon layer
            apLayer = ApFramework.ApConfigWork.apProgMgr.GetApLayers(xmlAHParentNode, "TagName").GetApLayerByTagName("HUCPoly")
            ' The layer named by the HUCPoly tag is opened from the global workspace. Its spatial
            ' reference becomes the working coordinate system for the rest of the trace.
            pFeatureClass = pprogMgr.pUtils.OpenFeatureClass(pFeatureWS, Trim(apLayer.Name))
            If pFeatureClass Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & apLayer.Name & " in GlobalDataPath= " & sPath & ".", True)
                ApConfig.Write2Log("HUCPoly_ERR Cannot find " & apLayer.Name & " from " & sPath, True, -1L, True, "", Nothing)
                Exit Try
            End If
            pHucPolySpaRef = CType(CType(pFeatureClass, IGeoDataset).SpatialReference, ISpatialReference2)
            ' Field indices are refreshed against the opened table so that iHucUnitFld.index
            ' points at the real "Name" column when getHucIndex reads it.
            apLayer.Fields.UpdateFieldsIndex(CType(pFeatureClass, ITable))
            iHucUnitFld = apLayer.Fields.GetApFieldByName("Name")
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "HUCPoly", pFeatureClass, False)

            sGeoTransArea = CStr(ApFramework.ApConfigBasic.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True))
            ' The point is projected into the HUC layer's reference so that the polygon lookup and
            ' the raster path use the same coordinates.
            pPoint = CType(GeometryHelper.projectGeo(CType(pPoint, IGeometry2), pHucPolySpaRef, sGeoTransArea, returnMsg), IPoint)
            sHucIndex = getHucIndex(pPoint, pFeatureClass, iHucUnitFld.index)
            If (iDebugVal And 8) = 8 Then
                ApConfig.Write2Log("Point.x, Point.y=" & CStr(pPoint.X) & ", " & CStr(pPoint.Y) & " hucindex, " & sHucIndex, False, -1L, True, "", Nothing)
            End If
            ' An empty index means no HUC polygon holds the point. RETURNCODE is set to
            ' HucUnitNotFound, and the message text comes from the shared htReturnMsg table.
            If Trim(sHucIndex) = "" Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound, False)
                sMsg = ApFramework.ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound, "")
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMsg, False)
                If Not messages Is Nothing Then
                    messages.AddWarning("Huc index not found.")
                End If
                Exit Try
            End If
            If (iDebugVal And 8) = 8 Then
                ApConfig.Write2Log("sHucIndex for doFlowPathTrace:" & sHucIndex, False, -1L, True, "", Nothing)
            End If

            ' The raster workspace is a folder named after the HUC index under DataPath, so each
            ' HUC unit has its own flow-direction data.
            pRasterPath = sDataPath & sHucIndex
            pRasterWs = pprogMgr.pUtils.OpenRasterWorkspace(pRasterPath)
            pRawRasterWs = CType(pRasterWs, IWorkspace)
            If pRawRasterWs Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Raster workspace " & pRasterPath & " does not exist." & vbCrLf & "Configuration node ApFunction(GlobalPointDelineation)/DataPath is set to " & sDataPathConfig & ".", True)
                Exit Try
            End If

            ' Errors during raster work are reported as warnings and in RETURNMSG, then the
            ' trace ends here instead of in the outer handler.
            Try
                'flowdir dataset name
                apLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
                ' Lookup order is the FlowDirGrid tag first, then a layer named "Fdr", then one
                ' aliased "Fdr".
                If apLayer Is Nothing Then
                    apLayer = apLayers.GetApLayerByName("Fdr")
                End If
                If apLayer Is Nothing Then
                    apLayer = apLayers.GetApLayerByAliasName("Fdr")
                End If
                If apLayer Is Nothing Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "FlowDirGrid raster layer not defined under configuration node" & vbCrLf & sXmlApFuncName & "/GlobalPointDelineation/" & ApFramework.ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", True)
                    ' Exit Try here leaves only this inner block. Control then passes the outer
                    ' handler and goes straight to Finally.
                    Exit Try
                End If

                pSrcRasterDS = pprogMgr.pUtils.OpenRasterDataset(Trim(apLayer.Name), pRawRasterWs.PathName, pRasterWs)
                If pSrcRasterDS Is Nothing Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Raster dataset " & apLayer.Name & " not found in raster workspace " & pRasterPath & ".", True)
                    Exit Try
                End If

                If Not pSrcRasterDS Is Nothing Then
                    pRasterGrid = pSrcRasterDS.CreateDefaultRaster()
                Else
                    Throw New ApplicationException("Problem with flowdirection layer.")
                End If

                If Not pWshPoly Is Nothing Then
                    ' The watershed polygon is projected into the same reference as the point so
                    ' that the intersection below compares like coordinates.
                    pWshPoly = CType(GeometryHelper.projectGeo(CType(pWshPoly, IGeometry2), pHucPolySpaRef, sGeoTransArea, returnMsg), IPolygon)
                End If

                ' CostPathAsPolyline takes a point collection as its destination, so the single
                ' point is wrapped in a multipoint.
                pPointCol = New Multipoint

                pPointCol.AddPoint(pPoint, Type.Missing, Type.Missing)

                pDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOp

                ' The flow-direction raster serves as both the cost-distance and the backlink
                ' input. The path therefore follows the direction codes cell to cell from the
                ' point.
                pGeoCol = pDistanceOp.CostPathAsPolyline(pPointCol, CType(pRasterGrid, IGeoDataset), CType(pRasterGrid, IGeoDataset))

                If (iDebugVal And 1) = 1 Then
                    ApConfig.Write2Log("pgeocol path " & CStr(pGeoCol Is Nothing), True, sp, True, "", Nothing)
                End If


                ' Only the first geometry of the returned collection is used as the flow path.
                If Not pGeoCol Is Nothing Then
                    If pGeoCol.GeometryCount > 0 Then
                        If (iDebugVal And 1) = 1 Then
                            ApConfig.Write2Log("pgeocol path GeometryCount= " & CStr(pGeoCol.GeometryCount), True, sp, True, "", Nothing)
                        End If

                        Dim pFlowPath As IPolyline
                        If pWshPoly Is Nothing = False Then
                            ' Intersecting with a one-dimensional result keeps only the line parts
                            ' inside the watershed. The result can be empty if the path leaves the
                            ' polygon at once.
                            pFlowPath = CType(CType(pWshPoly, ITopologicalOperator).Intersect(pGeoCol.Geometry(0), esriGeometryDimension.esriGeometry1Dimension), IPolyline)
                        Else
                            pFlowPath = CType(pGeoCol.Geometry(0), IPolyline)
                        End If

                        ' These branches only log the state of the path. They do not stop the
                        ' steps that follow.
                        If pFlowPath Is Nothing = False Then
                            If pFlowPath.IsEmpty = False Then
                                If (iDebugVal And 1) = 1 Then
                                    ApConfig.Write2Log("pFlowPath length " & CStr(pFlowPath.Length), True, sp, True, "", Nothing)
                                End If
                            Else
                                ApConfig.Write2Log("pFlowPath is empty " & CStr(pFlowPath.IsEmpty), True, sp, True, "", Nothing)
                            End If
                        Else
                            ApConfig.Write2Log("pFlowPath is nothing " & CStr(pFlowPath Is Nothing), True, sp, True, "", Nothing)
                        End If


                        ' The path is tagged with the HUC layer's reference, the system the point
                        ' was projected into, so projectGeo has a source reference when converting
                        ' back.
                        pFlowPath.SpatialReference = pHucPolySpaRef
                        pFlowPrjPG = CType(GeometryHelper.projectGeo(CType(pFlowPath, IGeometry2), pSpatialRef, sGeoTransArea, returnMsg), IPolyline)

                        ' FLOWPATH is set only when the cost path returned at least one geometry.
                        ' The caller should treat a missing key as "no path found".
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "FLOWPATH", pFlowPrjPG, True)
                    End If
                End If
            Catch ex As Exception
                ' Raster errors become a warning and RETURNMSG here, so they never reach the outer
                ' handler.
                If Not messages Is Nothing Then
                    messages.AddWarning(ex.ToString)
                End If
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message, False)
                Exit Try
            End Try
        Catch ex As Exception
            ' The outer handler stores the message and stack trace under the class-name key and
            ' also reports the message as RETURNMSG.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doFlowPathTrace: " & ex.Message, False, -1L, True, "", Nothing)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message, False)
            If Not messages Is Nothing Then
                messages.AddWarning(ex.ToString)
            End If
        Finally
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (ApFramework.ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log(_ClassName & " doFlowPathTrace", True, sp, True, "", Nothing)
            End If
            ' The raster workspace COM object is released explicitly rather than waiting for
            ' finalization.
            If Not pRasterWs Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWs)
                pRasterWs = Nothing
            End If
            ' A forced collection frees the runtime wrappers of the other COM objects held in
            ' locals, such as the raster, dataset and feature class.
            System.GC.Collect()
        End Try

        ' The same hashtable that came in is returned, now holding the added result keys.
        doFlowPathTrace = htParams

    End Function


#End Region


End Class
