' Resolves the GlobalPointDelineation settings from the XML configuration and records them in the
' shared htParams hashtable. It opens the global workspace and finds the hydrologic unit polygon
' that contains the projected input point. It then resolves the target watershed and
' watershed-point layers and opens an edit operation on the watershed workspace before handing off
' to doDelineationWork. htParams carries the inputs, the resolved settings and every result,
' including RETURNMSG on failure. The Finally block closes the edit operation and session, using
' IsWorkspaceAvail as the save flag, and releases the COM workspace and feature class it opened.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Math
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ApConfigImpact
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig


    ''' <summary>
    ''' Returns htParams, which is replaced by doDelineationWork's result when delineation runs.
    ''' pPoint may be Nothing and is only recorded and projected. pMap supplies the input spatial
    ''' reference and the layer resolution. bNeedProjection only controls whether
    ''' FromProjectionFileName is read; without it sFromProjSys is Nothing when passed to
    ''' doProjection.
    ''' </summary>
    Public Shared Function doGlobalDelineationWork(ByVal pPoint As IPoint, ByVal pMap As IMap, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable
        ' Start time in ticks, passed to each timed Write2Log call so log entries can report
        ' elapsed time.
        Dim lTickcount As Long = Date.Now.Ticks
        Dim pApLayers As ApLayers
        Dim pDataLayers As ApLayers
        Dim pMsgLayers As ApLayers
        Dim pXMLNode As XmlNode
        Dim sPath As String
        Dim nFields As Integer
        Dim outSpatialRef As ISpatialReference2
        Dim inSpatialRef As ISpatialReference2
        Dim pApProgworkMgr As ApProgworkMgr
        Dim sDataPath As String
        Dim pWSpc As IWorkspaceEdit
        Dim fc As IFeatureClass
        Dim oApLayer As ApLayer
        Dim sFromProjSys As String
        Dim bSession As Boolean
        Dim pGlblWsFClassField As ApField
        Dim pFGDB As IFeatureWorkspace
        Dim sfGdbPath As String
        Dim IsWorkspaceAvail As Boolean
        Dim snapToleranceNumCells As Integer
        Dim searchToleranceNumCells As Double
        Dim linearRefSearchToleranceNumCells As Double
        Dim cleanupThresholdNumCells As Double
        Dim oWatershedLayer As ApLayer
        Dim pFClass As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim oWatershedPointLayer As ApLayer
        Dim pFClassPoint As IFeatureClass

        Try

            pApProgworkMgr = ApConfigWork.apProgMgr
            ApConfigBasic.HashtableAddValue(htParams, "DateTime", Date.Now.ToString, False)
            Dim xmlConfigNode As String = ApHydro.ApConfig.ConfigNodeName(ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG"))
            ' An empty result falls back to ConfigNodeName(""). A non-empty one is written back
            ' under the empty key, so later lookups with an empty name resolve to this node.
            If xmlConfigNode = "" Then
                xmlConfigNode = ApHydro.ApConfig.ConfigNodeName("")
            Else
                ApHydro.ApConfig.ConfigNodeName("") = xmlConfigNode
            End If
            If bNeedProjection Then
                sFromProjSys = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "FromProjectionFileName")
                ApConfigBasic.HashtableAddValue(htParams, "FromProjectionFileName", sFromProjSys, False)
            End If
            ' Each tolerance uses the same pattern: a non-numeric value or a failed lookup yields
            ' the default. For example, a setting of "abc" gives 6 snap cells, while "8" gives 8.
            Try
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", K_SNAPTOLERANCENUMCELLS)
                If IsNumeric(ApConfigWork.s) Then
                    snapToleranceNumCells = CInt(ApConfigWork.s)
                Else
                    snapToleranceNumCells = 6
                End If
            Catch ex As Exception
                snapToleranceNumCells = 6
            End Try
            Try
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "SearchToleranceNumCells")
                If IsNumeric(ApConfigWork.s) Then
                    searchToleranceNumCells = CDbl(ApConfigWork.s)
                Else
                    searchToleranceNumCells = 0.5
                End If
            Catch ex As Exception
                searchToleranceNumCells = 0.5
            End Try
            Try
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "LinearRefSearchToleranceNumCells")
                If IsNumeric(ApConfigWork.s) Then
                    linearRefSearchToleranceNumCells = CDbl(ApConfigWork.s)
                Else
                    linearRefSearchToleranceNumCells = 10
                End If
            Catch ex As Exception
                linearRefSearchToleranceNumCells = 10
            End Try
            ' WebDebug is treated as a bit mask: bit 1 enables most trace logging and bit 2 the
            ' ForWS log. A missing or non-numeric value leaves the current WebDebug unchanged.
            ' nFields is only used here as a scratch integer.
            Try
                ApConfigWork.s = ApConfigBasic.HashtableGetString(htParams, "WebDebug")
                If IsNumeric(ApConfigWork.s) Then
                    nFields = CInt(ApConfigWork.s)
                    ApConfigBasic.WebDebug = nFields
                End If
            Catch ex As Exception

            End Try
            Try
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "CleanupThresholdNumCells")
                If IsNumeric(ApConfigWork.s) Then
                    cleanupThresholdNumCells = CDbl(ApConfigWork.s)
                Else
                    cleanupThresholdNumCells = 0
                End If
            Catch ex As Exception
                cleanupThresholdNumCells = 0
            End Try
            ' The resolved tolerances travel to doDelineationWork inside htParams rather than as
            ' arguments.
            ApConfigBasic.HashtableAddValue(htParams, K_SNAPTOLERANCENUMCELLS, snapToleranceNumCells, False)
            ApConfigBasic.HashtableAddValue(htParams, "SearchToleranceNumCells", searchToleranceNumCells, False)
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefSearchToleranceNumCells", linearRefSearchToleranceNumCells, False)
            ApConfigBasic.HashtableAddValue(htParams, "CleanupThresholdNumCells", cleanupThresholdNumCells, False)
            ' A custom function node, when given, replaces the standard config section for
            ' DataPath, GlobalLayers and DataLayers, but not for TargetLayers. If its DataPath
            ' node is missing, sDataPath stays Nothing.
            Dim sCustomFunctionNode As String = Trim(ApConfigBasic.HashtableGetString(htParams, k_CUSTOMFUNCTIONNODE))
            If sCustomFunctionNode <> "" Then
                pXMLNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath", Nothing)
                If Not pXMLNode Is Nothing Then
                    sDataPath = pXMLNode.InnerText
                End If
            Else
                sDataPath = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "DataPath")
            End If

            ' Guarantees a trailing backslash, so "C:\data" becomes "C:\data\" and "C:\data\" is
            ' kept as is. A Nothing path becomes "\".
            sPath = CStr(IIf(Microsoft.VisualBasic.Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\"))
            ApConfigBasic.HashtableAddValue(htParams, "DataPath", sDataPath, True)

            ' sDataPath is reused for the global workspace path, so the later CUPolygon error
            ' message reports this path and not DataPath.
            sDataPath = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "GlobalDataPath")
            pFGDB = pApProgworkMgr.pUtils.OpenFeatureWorkspace(sDataPath)
            ' Returning here still runs the Finally block. No edit session exists yet, so only
            ' pFGDB, which is Nothing, is checked there.
            If pFGDB Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace from " & sDataPath, True)
                ApHydro.ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sDataPath, True, -1L, True, "", Nothing)
                Return htParams
            Else
                ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pFGDB, False)
            End If
            ' Layers already supplied in htParams under GLOBALLAYERS take precedence. In that case
            ' the CUPolygon feature class comes from the supplied layer object rather than being
            ' opened by name from the global workspace.
            pMsgLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "GLOBALLAYERS", Nothing, True), ApLayers)
            If Not pMsgLayers Is Nothing Then
                oApLayer = pMsgLayers.GetApLayerByTagName("CUPolygon")
                fc = CType(oApLayer.pLayer, IFeatureLayer).FeatureClass
            Else
                If sCustomFunctionNode <> "" Then
                    pXMLNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='GlobalPointDelineation']/" & ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", Nothing)
                Else
                    pXMLNode = pApProgworkMgr.GetFunctionParamNode(xmlConfigNode, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
                End If
                If Not pXMLNode Is Nothing Then
                    pMsgLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                    oApLayer = pMsgLayers.GetApLayerByTagName("CUPolygon")
                    fc = pApProgworkMgr.pUtils.OpenFeatureClass(pFGDB, Trim(oApLayer.Name))
                End If
            End If
            ' When no global layer set is found, the hydrologic unit lookup is skipped entirely
            ' and sfGdbPath stays Nothing for doDelineationWork.
            If Not pMsgLayers Is Nothing Then
                If fc Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find " & oApLayer.Name & " from " & sDataPath, True)
                    ApHydro.ApConfig.Write2Log("CUPolygon_ERR Cannot find " & oApLayer.Name & " from " & sDataPath, True, -1L, True, "", Nothing)
                    Return htParams
                End If
                ' The point is later projected into this CUPolygon spatial reference so the
                ' containment search compares like coordinates.
                outSpatialRef = CType(CType(fc, IGeoDataset).SpatialReference, ISpatialReference2)
                ' Field indexes are refreshed against the opened table before the "Name" field's
                ' index is read, so getHucIndex reads the right column.
                oApLayer.Fields.UpdateFieldsIndex(CType(fc, ITable))
                pGlblWsFClassField = oApLayer.Fields.GetApFieldByName("Name")
                ApConfigBasic.HashtableAddValue(htParams, "CUPolygon", fc, False)
                oApLayer = pMsgLayers.GetApLayerByTagName("HUCEdge")
                ApConfigBasic.HashtableAddValue(htParams, "HUCEdge", oApLayer, False)
                oApLayer = pMsgLayers.GetApLayerByTagName("HUCJunction")
                ApConfigBasic.HashtableAddValue(htParams, "HUCJunction", oApLayer, False)
                oApLayer = pMsgLayers.GetApLayerByTagName("ExcludePoly")
                ApConfigBasic.HashtableAddValue(htParams, "ExcludePoly", oApLayer, False)

                oApLayer = pMsgLayers.GetApLayerByTagName("LinearRefLayer")
                ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", oApLayer, False)

                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "LinearRefNetworkName")
                ApConfigBasic.HashtableAddValue(htParams, "LinearRefNetworkName", ApConfigWork.s, False)
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "NetworkName")
                ApConfigBasic.HashtableAddValue(htParams, "NetworkName", ApConfigWork.s, False)
                ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "GlobalPointDelineation", "RelationshipName")
                ApConfigBasic.HashtableAddValue(htParams, "RelationshipName", ApConfigWork.s, False)
                ' X and Y are recorded before projection, so they hold the caller's original
                ' coordinates.
                If pPoint IsNot Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "X", pPoint.X, False)
                    ApConfigBasic.HashtableAddValue(htParams, "Y", pPoint.Y, False)
                End If
                ' Without a map, inSpatialRef stays Nothing, and doProjection relies on the
                ' projection text or file instead.
                If Not pMap Is Nothing Then inSpatialRef = CType(pMap.SpatialReference, ISpatialReference2)
                pPoint = doProjection(pPoint, outSpatialRef, inSpatialRef, CStr(htParams("FromProjectionText")), sFromProjSys)

                sfGdbPath = getHucIndex(pPoint, fc, pGlblWsFClassField.index)
                If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("Point.x, Point.y=" & pPoint.X & ", " & pPoint.Y & " hucindex, " & sfGdbPath, False, -1L, True, "", Nothing)
                ' A blank or whitespace-only unit identifier means the point fell outside every
                ' CUPolygon feature, so processing stops with "HucUnitNotFound".
                If Trim(sfGdbPath) = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "HucUnitNotFound", False)
                    Return htParams
                End If
            End If
            If sCustomFunctionNode <> "" Then
                pXMLNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sCustomFunctionNode & "/ApFunction[@TagName='GlobalPointDelineation']/" & ApConfigWork.K_LayersNode & "[@TagName='DataLayers']", Nothing)
            Else
                pXMLNode = pApProgworkMgr.GetFunctionParamNode(xmlConfigNode, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            End If
            If Not pXMLNode Is Nothing Then
                ' pDataLayers stays Nothing when no DataLayers node exists, and is passed on as
                ' Nothing.
                pDataLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                nFields = pDataLayers.Count
            End If
            ' A second RelationshipName, read from a function section named RelationshipName, is
            ' added under the same key used earlier.
            ApConfigWork.s = pApProgworkMgr.GetFunctionParam(xmlConfigNode, "RelationshipName", "RelationshipName")
            ApConfigBasic.HashtableAddValue(htParams, "RelationshipName", ApConfigWork.s, False)
            pXMLNode = pApProgworkMgr.GetFunctionParamNode(xmlConfigNode, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']")
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("pXMLNode is nothing=" & (pXMLNode Is Nothing) & "(pMap is Nothing)=" & (pMap Is Nothing), True, lTickcount, True, "", Nothing)
            ' As with the global layers, a GLOBALLAYERS set in htParams is preferred over the
            ' TargetLayers node.
            pApLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "GLOBALLAYERS", Nothing, True), ApLayers)
            If pApLayers Is Nothing Then
                If Not pXMLNode Is Nothing Then
                    pApLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                    If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("(pMap is Nothing)=" & (pMap Is Nothing), True, lTickcount, True, "", Nothing)
                End If
            End If
            If Not pApLayers Is Nothing Then
                ' Layers are resolved through GetPLayers before publication. Each ApLayer is then
                ' stored in htParams under its TagName so later steps can look it up by tag.
                nFields = ApHydro.ApConfig.GetPLayers(pMap, pApLayers, pApProgworkMgr)
                For Each oApLayer In pApLayers.Values
                    ApConfigBasic.HashtableAddValue(htParams, oApLayer.TagName, oApLayer, False)
                    If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("(oApLayer.pLayer is Nothing)=" & (oApLayer.pLayer Is Nothing) & oApLayer.TagName & " , " & oApLayer.Name & ", " & oApLayer.AliasName, True, lTickcount, True, "", Nothing)
                Next
            Else
                ' A missing TargetLayers definition is reported under its own key, not RETURNMSG,
                ' and ends processing.
                ApConfigBasic.HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined", False)
                Return htParams
            End If
            ' Lookup by tag first, then by layer name, so either configuration style finds the
            ' watershed layer.
            oWatershedLayer = pApLayers.GetApLayerByTagName("GlobalWatershed")
            If oWatershedLayer Is Nothing Then
                oWatershedLayer = pApLayers.GetApLayerByName("GlobalWatershed")
            End If
            If Not oWatershedLayer Is Nothing Then
                pFLayer = CType(oWatershedLayer.pLayer, IFeatureLayer)
                If Not pFLayer Is Nothing Then
                    pFClass = pFLayer.FeatureClass
                    If Not pFClass Is Nothing Then
                        ' Refreshing field indexes against the real table keeps the configured
                        ' field positions valid for writing watershed features.
                        oWatershedLayer.Fields.UpdateFieldsIndex(CType(pFClass, ITable))
                    End If
                End If
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("fcWatershed is nothing=" & (pFClass Is Nothing), False, -1L, True, "", Nothing)
            oWatershedPointLayer = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
            If oWatershedPointLayer Is Nothing Then
                oWatershedPointLayer = pApLayers.GetApLayerByName("GlobalWatershedPoint")
            End If
            If Not oWatershedPointLayer Is Nothing Then
                pFLayer = CType(oWatershedPointLayer.pLayer, IFeatureLayer)
                If Not pFLayer Is Nothing Then
                    pFClassPoint = pFLayer.FeatureClass
                    If Not pFClassPoint Is Nothing Then
                        oWatershedPointLayer.Fields.UpdateFieldsIndex(CType(pFClassPoint, ITable))
                    End If
                End If
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("fcWatershedPoint is nothing=" & (pFClassPoint Is Nothing), False, -1L, True, "", Nothing)
            ' Both the polygon and the point feature classes are required. If only the point class
            ' is missing, no RETURNMSG is added.
            If Not (pFClass Is Nothing Or pFClassPoint Is Nothing) Then
                If Not pPoint Is Nothing Then
                    ' The edit session is opened on the watershed class's workspace. bSession is
                    ' always False here, so StartEditing without undo/redo and StartEditOperation
                    ' always run before delineation.
                    pWSpc = CType(CType(pFClass, IDataset).Workspace, IWorkspaceEdit)
                    bSession = False
                    If Not bSession Then
                        pWSpc.StartEditing(False)
                        pWSpc.StartEditOperation()
                    End If

                    ' Receives the projected point, the hydrologic unit identifier and the open
                    ' global workspace, so the delineation runs inside the edit operation opened
                    ' above.
                    htParams = ApConfigImpact.doDelineationWork(pPoint, pMap, pDataLayers, sPath, sfGdbPath, pFClass, pFClassPoint, pFGDB, False, htParams)
                Else
                    ApConfigBasic.HashtableAddValue(htParams, "pPoint is Nothing", pPoint Is Nothing, False)
                End If

            Else
                If pFClass Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", If(oWatershedLayer Is Nothing, "GlobalWatershed", oWatershedLayer.Name) & " layer not found.", False)
                End If
            End If

            Try
                nFields = ApConfigBasic.HashtableGetInteger(htParams, "ForWS", 0)
                If (ApConfigBasic.WebDebug And 2) = 2 Then ApHydro.ApConfig.Write2Log("ForWS=" & nFields, False, -1L, True, "", Nothing)
                ' When ForWS is positive, WSMsg receives whatever string was last assigned to the
                ' shared ApConfigWork.s.
                If nFields > 0 Then
                    ApConfigBasic.HashtableAddValue(htParams, "WSMsg", ApConfigWork.s, True)
                End If
            Catch ex As Exception
                ApConfigBasic.HashtableAddValue(htParams, "WSMsg", ex.Message & "," & ex.StackTrace, False)

            End Try
            ' Set True only when the whole Try body finished without an exception. It then acts as
            ' the save flag when editing stops.
            IsWorkspaceAvail = True
        Catch ex As Exception
            ApHydro.ApConfig.Write2Log("err_doGlobalDelineationWork:" & ex.ToString, True, lTickcount, True, "", Nothing)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.ToString, False)
            IsWorkspaceAvail = False
        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("ds_doGlobalDelineationWork", True, lTickcount, True, "", Nothing)
            Try
                ' pWSpc is set only when delineation was attempted, so early returns skip the edit
                ' cleanup.
                If Not pWSpc Is Nothing Then


                    Try
                        If Not bSession Then
                            pWSpc.StopEditOperation()
                        End If
                    Catch ex As Exception
                        IsWorkspaceAvail = False
                        ApHydro.ApConfig.Write2Log("err_SavingEdit:" & ex.Message & ", " & ex.StackTrace, True, lTickcount, True, "", Nothing)
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Watershed could not be saved. \n" & DateTime.Now, False)
                    End Try
                    ' bSession is always False at this point, so the ApHydro.ApConfig.StopEditing
                    ' helper is the path taken.
                    If Not bSession Then
                        ApHydro.ApConfig.StopEditing(pWSpc, IsWorkspaceAvail)
                    Else
                        pWSpc.StopEditing(IsWorkspaceAvail)
                    End If
                End If

                ' Releasing the COM references explicitly frees the CUPolygon class and the global
                ' workspace without waiting for finalization.
                If Not fc Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(fc)
                    fc = Nothing
                End If
                If Not pFGDB Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFGDB)
                    pFGDB = Nothing
                End If

            Catch ex As Exception
                MsgBox("DoGlobalDelineationWork: " & ex.ToString)
                ApHydro.ApConfig.Write2Log("err_Finally:" & ex.Message & ", " & ex.StackTrace, True, lTickcount, True, "", Nothing)
            End Try
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApHydro.ApConfig.Write2Log("ds_doGlobalDelineationWork_AfterStopEditing", True, lTickcount, True, "", Nothing)
            ' A forced collection follows the COM releases so any remaining runtime-callable
            ' wrappers are finalized promptly.
            GC.Collect()

        End Try
        Return htParams
    End Function

End Class
