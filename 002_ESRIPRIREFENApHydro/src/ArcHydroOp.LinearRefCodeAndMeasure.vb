' For an input point, finds the nearest feature of a configured linear reference line layer and
' writes that feature's linear reference code and the M value of the measure point into htParams
' under "REACHCODE" and "Measure". The layers node is selected by the "NetworkName" tag. An
' optional "NetworkPoly" polygon layer yields an index that names a per-area workspace holding the
' line class; without that index, the line class comes from the map or from a configured
' geodatabase path. The code then resolves the code field index, derives a search tolerance,
' projects the point into the line class's spatial reference and calls
' ApHydroConfig.GetLinearReference. Problems are reported as return codes, warnings or log
' entries, and htParams itself is returned on every path.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.Windows.Forms

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Get LinearRefCode and Measure
    ''' </summary>
    Public Shared Function GetLinearRefCodeAndMeasure(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal htParams As Hashtable,
                                                     Optional ByVal sLinearRefLayer As String = "", Optional ByVal functionParam As String = "NHDTrace",
                                                     Optional ByRef exMessage As String = "", Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        ' Bit 1 of iDebugLevel turns on the timing log in Finally, which measures from the
        ' dtMethodStart ticks.
        Dim iDebugLevel As Long
        Dim dtMethodStart As Long = System.DateTime.Now.Ticks
        Dim pFeatCls As IFeatureClass = Nothing
        Dim pFeat As IFeature = Nothing
        Dim lIndex As Long
        Dim bLayerFound As Boolean = False
        Dim bIndexFound As Boolean = False
        Dim sValue As String
        Dim dMeasure As Double
        Dim pDistance As Double
        Dim sNWPath As String = ""
        Dim pNetPolyPoint As IPoint = Nothing
        Dim pMeasurePoint As IPoint = Nothing
        Dim sTagUnits As String
        Dim pWorkspace As IWorkspace = Nothing
        Try
            Try
                ' A missing or unreadable "ApDebug" value falls back to 0, which turns off the
                ' timing log.
                iDebugLevel = CLng(ApConfig.HashtableGetInteger(htParams, "ApDebug", 0))
            Catch ex As Exception
                iDebugLevel = 0
            End Try
            Dim sSearchTolScale As Double
            Try
                ' The configured tolerance defaults to 80 and may later be lowered by the
                ' geographic cap.
                sSearchTolScale = ApConfig.HashtableGetString(htParams, "SearchTolScale", 80)
            Catch ex As Exception
                sSearchTolScale = 80
            End Try
            ' The network name is used as the TagName filter for the layers node and for the
            ' DataPath and NetworkGDBPath lookups below.
            sTagUnits = ApConfig.HashtableGetString(htParams, "NetworkName", "")
            Dim pApLayersNode As XmlNode
            pApLayersNode = apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sTagUnits & "']",)
            ' When no layers node matches, only the ConfigNodeNotFound return code and a message
            ' are added; no lookup runs, so REACHCODE and Measure are never set.
            If pApLayersNode Is Nothing Then
                ApConfig.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                ApConfig.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sTagUnits & " not found.")
            Else
                Dim pApLayers As ApLayers
                pApLayers = apProgMgr.GetApLayers(pApLayersNode, "TagName")
                Dim pApLayer, pApLayer4Distance As ApLayer
                ' The LinearRefLayer entry describes the line class that carries codes and
                ' measures; both its name and the ApLayer object are stored in htParams for
                ' callers.
                pApLayer4Distance = pApLayers.GetApLayerByTagName("LinearRefLayer")
                Dim pApFld As ApField
                Dim sNetWorkLayerName As String
                Dim pApFldName As ApField
                Dim sNetPolyIndex As String = ""
                Dim pFC As IFeatureClass = Nothing

                If Not pApLayer4Distance Is Nothing Then
                    sNetWorkLayerName = pApLayer4Distance.Name
                    ApConfig.HashtableAddValue(htParams, "LinearRefLayerName", pApLayer4Distance.Name)
                    ApConfig.HashtableAddValue(htParams, "LinearRefLayer", pApLayer4Distance)
                End If

                ' NetworkPoly is optional; when it is configured, a polygon found at the point
                ' supplies the index that names the per-area workspace.
                pApLayer = pApLayers.GetApLayerByTagName("NetworkPoly")
                If Not pApLayer Is Nothing Then
                    s = pApLayer.Name
                    ' With a map, the polygon class comes from the map layer that matches the
                    ' dataset name; without a map, it is opened from the GlobalDataPath of the
                    ' GlobalPointDelineation function.
                    If Not pMap Is Nothing Then
                        Dim pFLayer As IFeatureLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, s)

                        If Not pFLayer Is Nothing Then
                            If pFLayer.Valid Then
                                Try
                                    pFC = pFLayer.FeatureClass
                                Catch ex As Exception
                                    pFC = Nothing
                                End Try
                            End If

                        End If
                    Else
                        Dim sGlobalDataPath As String
                        Dim pFWS As IWorkspace
                        sGlobalDataPath = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "GlobalPointDelineation", "GlobalDataPath")
                        pFWS = apProgMgr.pUtils.OpenFeatureWorkspace(sGlobalDataPath)
                        Try
                            pFC = apProgMgr.pUtils.OpenFeatureClass(pFWS, s)
                        Catch ex As Exception
                            pFC = Nothing
                        End Try
                    End If
                    If Not pFC Is Nothing Then
                        Try
                            ' UpdateFieldsIndex binds the configured fields to pFC's field
                            ' positions, so pApFldName.index refers to this class.
                            pApLayer.Fields.UpdateFieldsIndex(pFC)
                            pApFldName = pApLayer.Fields.GetApFieldByTagName("Name")
                            If pApFldName Is Nothing Then
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Name field not found in " & pFC.AliasName & ".")
                                End If
                            End If
                            Dim pGeoDS As IGeoDataset
                            If Not pFC Is Nothing Then
                                If Not pApFldName Is Nothing Then
                                    'project according to pFC spatial reference
                                    Dim pSR1 As ISpatialReference2 = CType(pPoint.SpatialReference, ISpatialReference2)
                                    Dim pSR2 As ISpatialReference2
                                    pGeoDS = pFC
                                    ' A point without a spatial reference is taken to be in the
                                    ' data frame's spatial reference.
                                    If pSR1 Is Nothing AndAlso Not pMap Is Nothing Then
                                        ' if no SpatialReference defined for pPoint, assume its in data frame
                                        pSR1 = CType(pMap.SpatialReference, ISpatialReference2)
                                    End If
                                    If Not pSR1 Is Nothing And Not pGeoDS.SpatialReference Is Nothing Then
                                        pSR2 = CType(pGeoDS.SpatialReference, ISpatialReference2)
                                        ' Projection happens only when the reference names differ;
                                        ' if the names match, either reference is missing or
                                        ' projectGeo yields Nothing, the unprojected point is
                                        ' used.
                                        If pSR1.Name <> pSR2.Name Then
                                            Dim sTransformation As String = CStr(ApConfig.HashtableGetValue(htParams, "GeoTransformationArea", Nothing, True))
                                            pNetPolyPoint = GeometryHelper.projectGeo(pPoint, pSR2, sTransformation, exMessage)
                                        End If
                                    End If
                                    If pNetPolyPoint Is Nothing Then
                                        pNetPolyPoint = pPoint
                                    End If
                                    ' getHucIndex searches pFC at the point using the Name field
                                    ' index; an empty result sends control to the map or
                                    ' NetworkGDBPath branch below.
                                    sNetPolyIndex = getHucIndex(pNetPolyPoint, pFC, pApFldName.index)
                                    If sNetPolyIndex = "" Then
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("No network index retrieved from field " & pApFldName.Name & " in layer " & pFC.AliasName & ".")
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception in the polygon step only adds a warning and a log
                            ' entry, so execution continues with sNetPolyIndex possibly still
                            ' empty.
                            If Not messages Is Nothing Then
                                messages.AddWarning(ex.ToString())
                            End If
                            ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString)
                        End Try
                    End If
                End If

                If sNetPolyIndex <> "" Then
                    sNWPath = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sTagUnits & "']/DataPath",)
                    If sNWPath <> "" Then
                        ' A trailing backslash is added when missing so the paths below join
                        ' correctly; for example, "Net" becomes "Net\" and gives "Net\0101.gdb".
                        sNWPath = IIf(Right(sNWPath, 1) = "\", sNWPath, String.Concat(sNWPath, "\"))

                        ' Four candidates are tried in order: <DataPath><index>.gdb,
                        ' <DataPath><index>.mdb, <DataPath><index>\<index>.gdb and
                        ' <DataPath><index>\<index>.mdb; the first that opens is used.
                        Dim sFullPath As String = sNWPath & sNetPolyIndex & ".gdb"
                        Dim pFGDBWS As IWorkspace2 = apProgMgr.pUtils.Try2OpenFileGDB(sFullPath, 0)
                        If pFGDBWS Is Nothing Then
                            sFullPath = sNWPath & sNetPolyIndex & ".mdb"
                            pWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(sFullPath, 0)
                        Else
                            pWorkspace = pFGDBWS
                        End If


                        If pWorkspace Is Nothing Then
                            sFullPath = sNWPath & sNetPolyIndex & "\" & sNetPolyIndex & ".gdb"
                            pFGDBWS = apProgMgr.pUtils.Try2OpenFileGDB(sFullPath, 0)
                            If pFGDBWS Is Nothing Then
                                sFullPath = sNWPath & sNetPolyIndex & "\" & sNetPolyIndex & ".mdb"
                                pWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(sFullPath, 0)
                            Else
                                pWorkspace = pFGDBWS
                            End If
                        End If

                        ' The early return sets exMessage and still runs Finally, but no REACHCODE
                        ' or Measure is added.
                        If pWorkspace Is Nothing Then
                            exMessage = "Network workspace " & sNetPolyIndex & ".gdb not found in directories " & sNWPath & " and " & sNWPath & sNetPolyIndex & "."
                            If Not messages Is Nothing Then
                                messages.AddWarning(exMessage)
                            End If
                            Return htParams
                        Else
                            Try
                                ' The line class name is set only when LinearRefLayer is
                                ' configured; an open failure is only logged and leaves pFeatCls
                                ' Nothing, so no result is produced.
                                pFeatCls = apProgMgr.pUtils.OpenFeatureClass(CType(pWorkspace, IFeatureWorkspace), sNetWorkLayerName)
                            Catch ex As Exception
                                ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString)
                            End Try
                        End If
                    Else
                        If Not messages Is Nothing Then
                            messages.AddWarning("Datapath is not set under ApFunction(" & functionParam & ") for node " & ApConfigWork.K_LayersNode & "[@TagName='" & sTagUnits & "']/DataPath.")
                        End If
                    End If
                Else
                    ' Without a polygon index, the line class comes from the map layer when
                    ' possible, otherwise from NetworkGDBPath.
                    If Not pApLayer4Distance Is Nothing Then
                        If Not pMap Is Nothing Then

                            Dim pMapLayer As ILayer
                            Dim sMapName As String

                            ' The layer is looked up by Name first, then by AliasName. On a miss
                            ' by name, LinearRefLayerName in htParams is overwritten with the
                            ' alias before the alias lookup is known to succeed.
                            pMapLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLayer4Distance.Name)
                            If pMapLayer Is Nothing Then
                                pMapLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLayer4Distance.AliasName)
                                ApConfig.HashtableAddValue(htParams, "LinearRefLayerName", pApLayer4Distance.AliasName, True)
                                sMapName = pApLayer4Distance.Name
                            End If
                            ' A layer counts as found only when it exists and is Valid, so a map
                            ' layer with a broken source falls through to the disk path.
                            bLayerFound = True
                            If pMapLayer Is Nothing Then
                                bLayerFound = False
                            ElseIf pMapLayer.Valid = False Then
                                bLayerFound = False
                            End If
                            If bLayerFound Then
                                pFeatCls = CType(pMapLayer, IFeatureLayer).FeatureClass
                            End If
                            'map not open, find path load in new map
                        End If
                        ' This covers both the case with no map and a failed map lookup.
                        If bLayerFound = False Then
                            Dim sPathName As String
                            Dim pFWS As IWorkspace

                            sPathName = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, functionParam, ApConfigWork.K_LayersNode & "[@TagName='" & sTagUnits & "']/NetworkGDBPath",)
                            pFWS = apProgMgr.pUtils.OpenFeatureWorkspace(sPathName)
                            Try
                                pFeatCls = apProgMgr.pUtils.OpenFeatureClass(CType(pFWS, IFeatureWorkspace), pApLayer4Distance.Name)
                            Catch ex As Exception
                                pFeatCls = Nothing
                            End Try
                        End If
                    End If
                End If
                ' Both the configuration entry and the class are needed; otherwise bIndexFound
                ' stays False and the method adds nothing more.
                If Not IsNothing(pApLayer4Distance) And Not IsNothing(pFeatCls) Then

                    pApLayer4Distance.Fields.UpdateFieldsIndex(pFeatCls)

                    pApFld = pApLayer4Distance.Fields.GetApFieldByTagName("LinearRefCode")
                    If Not pApFld Is Nothing Then
                        'Get the index of the linear reference code field.
                        lIndex = pApFld.index
                        ' An index of -1 means the LinearRefCode field does not exist in this
                        ' class, so the search is skipped.
                        If lIndex > -1 Then

                            bIndexFound = True

                        End If
                    End If
                End If

                If bIndexFound Then
                    Dim pGeoDset As IGeoDataset
                    Dim pDSSR As ISpatialReference
                    ' The cap starts at Double.MaxValue, so for projected data, or when no spatial
                    ' reference is available, the configured tolerance is kept unchanged.
                    Dim pHalfInch As Double = Double.MaxValue
                    Try
                        pGeoDset = pFeatCls
                        pDSSR = pGeoDset.SpatialReference
                        If Not pDSSR Is Nothing Then
                            ' For geographic data the cap is one tenth of the extent width, at
                            ' most 0.08 in the dataset's angular units. For example, a width of
                            ' 0.5 gives 0.05, and a width of 2 gives 0.2, which is capped to 0.08.
                            If TypeOf pDSSR Is IGeographicCoordinateSystem Or TypeOf pDSSR Is IGeographicCoordinateSystem2 Then
                                pHalfInch = pGeoDset.Extent.Width
                                pHalfInch = pHalfInch / 10
                                If pHalfInch > 0.08 Then
                                    pHalfInch = 0.08
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    ' The smaller value wins. For example, a tolerance of 80 with a cap of 0.05
                    ' becomes 0.05, while projected data keeps 80.
                    sSearchTolScale = IIf(sSearchTolScale < pHalfInch, sSearchTolScale, pHalfInch)
                    Dim pSR1 As ISpatialReference2 = CType(pPoint.SpatialReference, ISpatialReference2)
                    If pSR1 Is Nothing Then
                        ' if no SpatialReference defined for pPoint, assume its in data frame
                        If Not pMap Is Nothing Then
                            pSR1 = CType(pMap.SpatialReference, ISpatialReference2)
                        End If
                    End If
                    ' pPoint is ByVal, so replacing it with the point projected into the dataset's
                    ' spatial reference does not change the caller's reference.
                    pPoint = doProjection1(pPoint, pDSSR, pSR1)

                    ' Only the returned feature and pMeasurePoint are used afterwards; pDistance
                    ' is not read again.
                    pFeat = ApHydroConfig.GetLinearReference(pPoint, pFeatCls, sSearchTolScale, pDistance, pMeasurePoint)

                    If Not pFeat Is Nothing Then
                        ' The code is read from the LinearRefCode field position found earlier,
                        ' and the measure is the M value of the measure point.
                        sValue = CStr(pFeat.Value(CInt(lIndex)))
                        dMeasure = pMeasurePoint.M
                        ApConfig.HashtableAddValue(htParams, "REACHCODE", sValue)
                        ApConfig.HashtableAddValue(htParams, "Measure", dMeasure)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any unexpected exception is logged, and htParams is returned with whatever keys were
            ' already added.
            ApConfig.Write2Log("GetLinearRefCodeAndMeasure: " & ex.Message, True)
        Finally
            ' The timing entry is written only when bit 1 of the debug level is set.
            If (iDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("ArcHydroOp GetLinearRefCodeandMeasure", True, dtMethodStart)
            End If
            ' pWorkspace is assigned only in the per-area index branch, so that is the only
            ' workspace released here; a forced collection follows.
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            GC.Collect()
        End Try
        Return htParams
    End Function
End Class
