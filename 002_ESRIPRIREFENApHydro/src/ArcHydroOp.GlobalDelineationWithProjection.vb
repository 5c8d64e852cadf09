' Runs a global watershed delineation for one input point. It reads tolerances, paths and layer
' lists from the current configuration node, projects the point into the spatial reference of the
' HUC polygon class, finds the HUC unit under it, and then calls doDelineationWork inside an edit
' session on the GlobalWatershed class. Inputs, intermediate objects, error keys and results all
' travel through the one htParams Hashtable, which is returned to the caller. doProjection1 and
' doProjection2 pick the source spatial reference from an explicit reference, then PRJ text, then
' a PRJ file. GetApWebLayers serializes the output watershed and point records, and
' CheckExcludeZone gathers reasons and codes from exclusion polygons under a point.
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Partial Public Class ArcHydroOp

#Region "Global Variables"
#End Region

    ''' <summary>
    ''' Main entry for global delineation. It does not throw: every failure is recorded as a key in
    ''' htParams (for example GlobalDataPath_ERR, HUCPoly_ERR, RETURNCODE/RETURNMSG,
    ''' TargetLayersNotDefined or an ERR: entry with the exception text), and the same table,
    ''' possibly replaced by doDelineationWork, is returned. bNeedProjection is not read here,
    ''' because projection is always attempted.
    ''' </summary>
    Public Function doGlobalDelineationWork(pPoint As IPoint, _
                                            pMap As IMap, _
                                            bNeedProjection As Boolean, _
                                            htParams As Hashtable) As Hashtable

        ' Start time passed to Write2Log so that debug entries can report elapsed time for this
        ' call.
        Dim ticks As Long = Date.Now.Ticks
        Dim oApLayers As ApLayers
        Dim oApGlobalLayers As ApLayers
        Dim pXMLNode As XmlNode
        Dim icnt As Integer
        Dim pToprojection As ISpatialReference2
        Dim pFromProjection As ISpatialReference2
        Dim sBasinPath As String
        Dim lret As Boolean
        Dim pFCHUC, pFCWatershed, pFCWatershedPoint As IFeatureClass
        Dim sHUCDataPath, sMOID As String
        Dim pFWS As IWorkspace
        Dim pApField As ApField
        Dim sWatershedGlobalDataPath As String
        Dim pGPUtility As IGPUtilities3
        Dim nSnapToleranceNumCells As Integer
        Dim dSearchToleranceNumCells As Double
        Dim dLinearRefSearchToleranceNumCells As Double
        Dim dCleanupThresholdNumCells As Double
        Dim oApProgMGR As ApProgworkMgr
        Dim sBasinDataLayers As String
        Dim oApTempLayers As ApLayers
        Dim oApWatershedLayer As ApLayer
        Dim oApWatershedPointLayer As ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pFWSInput As IFeatureWorkspace
        Dim sConfigNodeName As String
        Dim sXmlConfig As String
        Try
            pGPUtility = New GPUtilities
            oApProgMGR = ApConfigWork.apProgMgr
            ' Stamps the request time into the parameter table before any work, so it is present
            ' even when the call exits early.
            HashtableAddValue(htParams, "DateTime", Date.Now.ToString)
            ' An XMLCONFIG entry in the request can choose which configuration node supplies every
            ' GetFunctionParam lookup below.
            sXmlConfig = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG")

            sConfigNodeName = oApProgMGR.ConfigNodeName(sXmlConfig)
            ' If the request names no usable node, the manager's current node is reused. Otherwise
            ' the named node becomes the manager's current node, which is shared state that later
            ' calls on the same manager will also see.
            If sConfigNodeName = "" Then
                sConfigNodeName = oApProgMGR.ConfigNodeName
            Else
                oApProgMGR.ConfigNodeName = sConfigNodeName
            End If

            ' The FromProjectionFileName value is stored in sBasinDataLayers and is later passed
            ' to doProjection1 as the PRJ-file fallback for the source spatial reference.
            sBasinDataLayers = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "FromProjectionFileName")
            ApConfigBasic.HashtableAddValue(htParams, "FromProjectionFileName", sBasinDataLayers)
            Try
                ' Each tolerance falls back to a fixed default when the setting is missing, not
                ' numeric, or its lookup throws. For example, a SnapToleranceNumCells value of
                ' "abc" gives 6.
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "SnapToleranceNumCells")
                If IsNumeric(s) Then
                    nSnapToleranceNumCells = CInt(s)
                Else
                    nSnapToleranceNumCells = 6
                End If
            Catch ex As Exception
                nSnapToleranceNumCells = 6
            End Try

            Try
                ' Search tolerance defaults to 0.5 cells. Unlike the snap tolerance, it is parsed
                ' as Double, so fractional values are kept.
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "SearchToleranceNumCells")
                If IsNumeric(s) Then
                    dSearchToleranceNumCells = CDbl(s)
                Else
                    dSearchToleranceNumCells = 0.5
                End If
            Catch ex As Exception
                dSearchToleranceNumCells = 0.5
            End Try
            Try
                ' Linear-referencing search tolerance defaults to 10 cells.
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "LinearRefSearchToleranceNumCells")
                If IsNumeric(s) Then
                    dLinearRefSearchToleranceNumCells = CDbl(s)
                Else
                    dLinearRefSearchToleranceNumCells = 10
                End If
            Catch ex As Exception
                dLinearRefSearchToleranceNumCells = 10
            End Try

            Try
                ' WebDebug is a bit mask kept in shared configuration state. Bit 1 enables the
                ' general trace lines in this file and bit 2 enables the ForWS trace. A
                ' non-numeric value leaves the current setting unchanged.
                s = ApConfigBasic.HashtableGetString(htParams, "WebDebug")
                If IsNumeric(s) Then
                    icnt = CInt(s)
                    ApConfigBasic.WebDebug = icnt
                End If
            Catch ex As Exception
            End Try

            Try
                ' Cleanup threshold defaults to 0.0 cells when not configured.
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "CleanupThresholdNumCells")
                If IsNumeric(s) Then
                    dCleanupThresholdNumCells = CDbl(s)
                Else
                    dCleanupThresholdNumCells = 0.0
                End If
            Catch ex As Exception
                dCleanupThresholdNumCells = 0.0
            End Try
            ' The resolved tolerances, not the raw strings, are written back so that
            ' doDelineationWork and later readers see the final numbers.
            HashtableAddValue(htParams, "SnapToleranceNumCells", nSnapToleranceNumCells)
            HashtableAddValue(htParams, "SearchToleranceNumCells", dSearchToleranceNumCells)
            HashtableAddValue(htParams, "LinearRefSearchToleranceNumCells", dLinearRefSearchToleranceNumCells)
            HashtableAddValue(htParams, "CleanupThresholdNumCells", dCleanupThresholdNumCells)
            sWatershedGlobalDataPath = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "DataPath")
            ' Guarantees a trailing backslash so file names can be appended directly. For example,
            ' D:\Hydro becomes D:\Hydro\, and D:\Hydro\ is left unchanged.
            sBasinPath = CStr(IIf(Right(sWatershedGlobalDataPath, 1) = "\", sWatershedGlobalDataPath, sWatershedGlobalDataPath & "\"))
            HashtableAddValue(htParams, "DataPath", sWatershedGlobalDataPath)
            ' The same variable is reused here. From this point it holds the GlobalDataPath
            ' setting, not DataPath, and it is used in the error messages below.
            sWatershedGlobalDataPath = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "GlobalDataPath")
            pFWSInput = oApProgMGR.pUtils.OpenFeatureWorkspace(sWatershedGlobalDataPath)
            ' Without the global workspace, neither the HUC polygons nor the point lookup can
            ' work. The call records the error and leaves through Exit Try, so lret stays False.
            If pFWSInput Is Nothing Then
                HashtableAddValue(htParams, "GlobalDataPath_ERR", "Cannot load global workspace from " & sWatershedGlobalDataPath)
                ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sWatershedGlobalDataPath, True)
                Exit Try
            End If
            HashtableAddValue(htParams, "GlobalDataPath", pFWSInput)
            ' The GlobalLayers block is optional. If it is absent, the point is not projected, no
            ' HUC index is looked up, and sMOID stays empty when doDelineationWork is called.
            pXMLNode = oApProgMGR.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']")
            If Not pXMLNode Is Nothing Then
                oApGlobalLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                oApWatershedLayer = oApGlobalLayers.GetApLayerByTagName("HUCPoly")
                ' HUCPoly is opened by its configured layer name from the global workspace. If the
                ' tag itself is missing, the error message falls back to the literal name HUCPoly.
                If Not oApWatershedLayer Is Nothing Then pFCHUC = oApProgMGR.pUtils.OpenFeatureClass(pFWSInput, Trim(oApWatershedLayer.Name))
                If pFCHUC Is Nothing Then
                    sHUCDataPath = "HUCPoly"
                    If Not oApWatershedLayer Is Nothing Then
                        sHUCDataPath = oApWatershedLayer.Name
                    End If
                    HashtableAddValue(htParams, "HUCPoly_ERR", "Cannot find " & sHUCDataPath & " from path " & sWatershedGlobalDataPath & ".", True)
                    ApConfig.Write2Log("HUCPoly_ERR Cannot find " & sHUCDataPath & " from path " & sWatershedGlobalDataPath & ".", True)
                    Exit Try
                End If
                ' The HUC polygon class's spatial reference becomes the target projection for the
                ' input point, so the later spatial lookup compares coordinates in one system.
                pToprojection = DirectCast(DirectCast(pFCHUC, IGeoDataset).SpatialReference, ESRI.ArcGIS.Geometry.ISpatialReference2)
                ' Field indexes must be refreshed against the actual table before
                ' GetApFieldByName, because the index of the Name field is what getHucIndex reads.
                oApWatershedLayer.Fields.UpdateFieldsIndex(DirectCast(pFCHUC, ITable))
                pApField = oApWatershedLayer.Fields.GetApFieldByName("Name")
                HashtableAddValue(htParams, "HUCPoly", pFCHUC)

                ' HUCEdge, HUCJunction, ExcludePoly and LinearRefLayer are passed along as layer
                ' definitions only, not opened here. Any of them may be Nothing if its tag is not
                ' configured.
                oApWatershedLayer = oApGlobalLayers.GetApLayerByTagName("HUCEdge")
                ApConfigBasic.HashtableAddValue(htParams, "HUCEdge", oApWatershedLayer)
                oApWatershedLayer = oApGlobalLayers.GetApLayerByTagName("HUCJunction")
                ApConfigBasic.HashtableAddValue(htParams, "HUCJunction", oApWatershedLayer)

                oApWatershedLayer = oApGlobalLayers.GetApLayerByTagName("ExcludePoly")
                ApConfigBasic.HashtableAddValue(htParams, "ExcludePoly", oApWatershedLayer)

                oApWatershedLayer = oApGlobalLayers.GetApLayerByTagName("LinearRefLayer")
                ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", oApWatershedLayer)
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "LinearRefNetworkName")
                HashtableAddValue(htParams, "LinearRefNetworkName", s)

                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "NetworkName")
                HashtableAddValue(htParams, "NetworkName", s)
                ' This RelationshipName is written again further down from a separate
                ' RelationshipName function node. The value that remains depends on how
                ' HashtableAddValue treats an existing key.
                s = oApProgMGR.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "RelationshipName")
                HashtableAddValue(htParams, "RelationshipName", s)

                ' Records the caller's original coordinates before projection replaces pPoint.
                If Not pPoint Is Nothing Then
                    HashtableAddValue(htParams, "X", pPoint.X)
                    HashtableAddValue(htParams, "Y", pPoint.Y)
                End If
                ' With a map, the map's spatial reference is the source. Without one,
                ' doProjection1 falls back to FromProjectionText from the request and then to the
                ' configured PRJ file.
                If Not pMap Is Nothing Then
                    pFromProjection = DirectCast(pMap.SpatialReference, ISpatialReference2)
                End If
                ' pPoint is replaced by the projected copy. If no source projection can be
                ' resolved, doProjection1 logs the error and returns Nothing.
                pPoint = doProjection1(pPoint, pToprojection, pFromProjection, CStr(htParams("FromProjectionText")), sBasinDataLayers)
                sMOID = getHucIndex(pPoint, pFCHUC, pApField.index)
                If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("Point.x, Point.y=" & pPoint.X & ", " & pPoint.Y & " hucindex, " & sMOID)
                ' A point that falls outside every HUC polygon yields an empty index. The call
                ' then reports HucUnitNotFound with its stock message and stops before any
                ' editing.
                If Trim(sMOID) = "" Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.HucUnitNotFound)
                    s = ApConfigBasic.HashtableGetString(ApHydroConfig.htReturnMsg, ApHydroConfig.EnumReturns.HucUnitNotFound)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", s)
                    Exit Try
                End If
            End If
            ' DataLayers is optional. When it is absent, oApTempLayers stays Nothing and is passed
            ' to doDelineationWork as such.
            pXMLNode = oApProgMGR.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='DataLayers']")
            If Not pXMLNode Is Nothing Then
                oApTempLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                icnt = oApTempLayers.Count
            End If
            s = oApProgMGR.GetFunctionParam(sConfigNodeName, "RelationshipName", "RelationshipName")
            HashtableAddValue(htParams, "RelationshipName", s)
            ' TargetLayers
            pXMLNode = oApProgMGR.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']")
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("pXMLNode is nothing=" & (pXMLNode Is Nothing) & "(pMap is Nothing)=" & ((pMap Is Nothing)), True, ticks, True)
            ' GetPLayers is called before the loop so that each ApLayer's pLayer is filled from
            ' the map. Each target layer is then published in htParams under its own TagName.
            If Not pXMLNode Is Nothing Then
                oApLayers = ApConfigWork.apProgMgr.GetApLayers(pXMLNode)
                If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("(pMap is Nothing)=" & ((pMap Is Nothing)), True, ticks, True)
                icnt = ApConfig.GetPLayers(pMap, oApLayers, oApProgMGR)
                For Each oApLayer In oApLayers.Values
                    HashtableAddValue(htParams, oApLayer.TagName, oApLayer)
                    If (ApConfigBasic.WebDebug And 1) = 1 Then
                        ApConfig.Write2Log("(oApLayer.pLayer is Nothing)=" & (oApLayer.pLayer Is Nothing) & oApLayer.TagName & " , " & oApLayer.Name & ", " & oApLayer.AliasName, True, ticks, True)
                    End If
                Next
            Else
                ' TargetLayers is required, because the output feature classes come from it.
                ' Without it the call ends here with lret False.
                HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined")
                Exit Try
            End If

            ' The output layer is found by tag first and then by name, so either a TagName or a
            ' layer name of GlobalWatershed works. The same lookup is used for
            ' GlobalWatershedPoint below.
            oApWatershedLayer = oApLayers.GetApLayerByTagName("GlobalWatershed")
            If oApWatershedLayer Is Nothing Then
                oApWatershedLayer = oApLayers.GetApLayerByName("GlobalWatershed")
            End If
            If Not oApWatershedLayer Is Nothing Then
                pFLayer = oApWatershedLayer.pLayer
                If Not pFLayer Is Nothing Then
                    pFCWatershed = pFLayer.FeatureClass
                    If Not pFCWatershed Is Nothing Then
                        ' Refreshes cached field indexes against the live feature class so later
                        ' attribute writes use the right positions.
                        oApWatershedLayer.Fields.UpdateFieldsIndex(DirectCast(pFCWatershed, ITable))
                    End If
                End If
            End If

            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("fcWatershed is nothing=" & (pFCWatershed Is Nothing))

            oApWatershedPointLayer = oApLayers.GetApLayerByTagName("GlobalWatershedPoint")
            If oApWatershedPointLayer Is Nothing Then
                oApWatershedPointLayer = oApLayers.GetApLayerByName("GlobalWatershedPoint")
            End If
            If Not oApWatershedPointLayer Is Nothing Then
                pFLayer = oApWatershedPointLayer.pLayer
                If Not pFLayer Is Nothing Then
                    pFCWatershedPoint = pFLayer.FeatureClass
                    If Not pFCWatershedPoint Is Nothing Then
                        oApWatershedPointLayer.Fields.UpdateFieldsIndex(DirectCast(pFCWatershedPoint, ITable))
                    End If
                End If
            End If

            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("fcWatershedPoint is nothing=" & (pFCWatershedPoint Is Nothing))

            ' Delineation needs both output classes. The edit session is opened on the watershed
            ' class only after both are known to exist, and the Finally block closes it.
            If Not (pFCWatershed Is Nothing Or pFCWatershedPoint Is Nothing) Then
                pGPUtility.SetupEditSession(DirectCast(pFCWatershed, IClass))
                If Not pPoint Is Nothing Then
                    pFWS = DirectCast(pFCWatershed, IDataset).Workspace
                    ' doDelineationWork may return a different table, so htParams is reassigned.
                    ' The final flag passed is False.
                    htParams = doDelineationWork(pPoint, pMap, oApTempLayers, sBasinPath, sMOID, pFCWatershed, pFCWatershedPoint, pFWSInput, False, htParams)
                Else
                    HashtableAddValue(htParams, "pPoint is Nothing", pPoint Is Nothing)
                End If

            ElseIf pFCWatershed Is Nothing Then
                ' Only a missing watershed class produces a RETURNMSG here. If the watershed class
                ' exists but the point class is missing, nothing is delineated and no message is
                ' added.
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", If(oApWatershedLayer Is Nothing, "GlobalWatershed", oApWatershedLayer.Name) & " layer not found.")
            End If
            Try
                ' A positive ForWS value asks for a serialized copy of the result records. Errors
                ' in this optional step are stored in WSMsg instead of failing the whole call.
                icnt = ApConfigBasic.HashtableGetInteger(htParams, "ForWS")
                If (ApConfigBasic.WebDebug And 2) = 2 Then ApConfig.Write2Log("ForWS=" & icnt)
                If icnt > 0 Then
                    Dim pWebLayers As ApWebLayers = GetApWebLayers(htParams, pFCWatershed, pFCWatershedPoint)
                    ApConfigBasic.HashtableAddValue(htParams, "ApWebLayers", pWebLayers, True)
                    s = pWebLayers.ToXMLString
                    ApConfigBasic.HashtableAddValue(htParams, "WSMsg", s, True)

                End If
            Catch ex As Exception
                ApConfigBasic.HashtableAddValue(htParams, "WSMsg", ex.Message & "," & ex.StackTrace)
            End Try
            ' lret becomes True only here, at the end of the body.
            lret = True
        Catch ex As Exception
            ApConfig.Write2Log("err_doGlobalDelineationWork:" & ex.ToString, True, ticks, True)
            HashtableAddValue(htParams, "ERR: ApHydroServer.ApHydroFunctions.doGlobalDelineationWork", ex.ToString)
            lret = False
        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("ds_doGlobalDelineationWork", True, ticks, True)
            ' lret is True only when the body ran to the end, so an early exit or exception
            ' reaches cleanup as False and its edits are aborted.
            If Not pFCWatershed Is Nothing Then
                pGPUtility.CleanupEditSession(Not lret)
            End If
            ' The HUC class and global workspace are the same objects stored in htParams under
            ' HUCPoly and GlobalDataPath. A caller should therefore not rely on those entries
            ' after this returns.
            Try
                If Not pFCHUC Is Nothing Then
                    Marshal.ReleaseComObject(pFCHUC)
                    pFCHUC = Nothing
                End If
                If Not pFWSInput Is Nothing Then
                    Marshal.ReleaseComObject(pFWSInput)
                    pFWSInput = Nothing
                End If
            Catch ex As Exception
                ApConfig.Write2Log("err_Finally:" & ex.Message & ", " & ex.StackTrace, True, ticks, True)
            End Try
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("ds_doGlobalDelineationWork_AfterStopEditing", True, ticks, True)
            ' Forces collection and waits for finalizers so that COM wrappers left unreferenced by
            ' this call are finalized before it returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Builds a web layer collection holding one serialized record set for the watershed and one
    ''' for the watershed point. They are keyed by each class's alias name and tagged
    ''' GlobalWatershed and GlobalWatershedPoint. Any exception is swallowed, so the collection
    ''' returned holds only the layers added before the failure. sProj is not read.
    ''' </summary>
    Public Function GetApWebLayers(htParams As Hashtable, _
                                   fcWatershed As IFeatureClass, _
                                   fcWatershedPoint As IFeatureClass, Optional sProj As String = "") As ApWebLayers
        Dim oApLayers As New ApWebLayers
        Dim oApWebLayer As ApWebLayer
        Dim pQueryFilter As IQueryFilter
        Dim pRecSetInit As IRecordSetInit
        Try

            oApWebLayer = New ApWebLayer
            oApWebLayer.Name = fcWatershed.AliasName
            oApWebLayer.TagName = "GlobalWatershed"
            pQueryFilter = New QueryFilterClass
            ' Selects the single watershed row whose object id equals the MOID entry. If that
            ' entry is not numeric, CLng throws and the result is empty.
            pQueryFilter.WhereClause = fcWatershed.OIDFieldName & "=" & CLng(ApConfigBasic.HashtableGetString(htParams, "MOID"))
            pRecSetInit = New RecordSet
            pRecSetInit.SetSourceTable(fcWatershed, pQueryFilter)
            ' SetSourceTable with the filter copies only the matching rows into the record set,
            ' which is then serialized to XML for the web layer.
            s = ApConfig.SerializeObject(pRecSetInit, False)
            oApWebLayer.RecordSetXML = s
            oApLayers.Add(oApWebLayer.Name, oApWebLayer)

            oApWebLayer = New ApWebLayer
            oApWebLayer.Name = fcWatershedPoint.AliasName
            oApWebLayer.TagName = "GlobalWatershedPoint"
            pQueryFilter = New QueryFilterClass
            ' The point record is selected by the PNTOID entry in the same way. A failure here
            ' still returns the watershed layer already added.
            pQueryFilter.WhereClause = fcWatershedPoint.OIDFieldName & "=" & CLng(ApConfigBasic.HashtableGetString(htParams, "PNTOID"))
            pRecSetInit = New RecordSet
            pRecSetInit.SetSourceTable(fcWatershedPoint, pQueryFilter)
            s = ApConfig.SerializeObject(pRecSetInit, False)
            oApWebLayer.RecordSetXML = s
            oApLayers.Add(oApWebLayer.Name, oApWebLayer)

        Catch ex As Exception
        Finally
        End Try
        Return oApLayers
    End Function

    ''' <summary>
    ''' Projects any geometry. The source reference is chosen in this order: the ipFromSpRef
    ''' argument, then a reference built from FromProjText as PRJ content, then a PRJ file at
    ''' FromProjFileName as given, then that name prefixed with the application path. If none can be
    ''' resolved, the exception is logged and Nothing is returned.
    ''' </summary>
    Public Function doProjection2(pGeom As IGeometry, ipToSpRef As ISpatialReference, Optional ipFromSpRef As ISpatialReference2 = Nothing, Optional FromProjText As String = "", Optional FromProjFileName As String = _
                                  "") As IGeometry
        Dim ticks As Long
        Dim pGeomTemp As IGeometry
        Dim pSpatialRefFact As ISpatialReferenceFactory
        Dim bFILExist As Boolean
        ticks = Date.Now.Ticks
        Try
            If ipFromSpRef Is Nothing Then 'This doProjection function was called from agsServer.
                pSpatialRefFact = New SpatialReferenceEnvironment
                If FromProjText <> "" Then
                    ipFromSpRef = DirectCast(pSpatialRefFact.CreateESRISpatialReferenceFromPRJ(FromProjText),  _
                        ISpatialReference2)
                End If
                If ipFromSpRef Is Nothing Then 'This code is used offline.
                    bFILExist = False

                    ' A file name that is not found as given is retried under the application
                    ' folder. For example, proj.prj is first checked as is and then as AppPath()
                    ' followed by proj.prj.
                    If ApConfigBasic.fileExist(FromProjFileName) = False Then
                        FromProjFileName = ApConfig.AppPath() & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName) = True Then
                            bFILExist = True
                        Else
                            bFILExist = False
                        End If
                    Else
                        bFILExist = True
                    End If
                    If bFILExist Then
                        ipFromSpRef = DirectCast(pSpatialRefFact.CreateESRISpatialReferenceFromPRJFile(FromProjFileName), ISpatialReference2)
                    End If
                End If


            End If
            If ipFromSpRef Is Nothing Then
                Throw New ApplicationException("FromProjection is not defined.")
            End If
            ' Works on a clone, so the caller's geometry keeps its own coordinates and spatial
            ' reference.
            pGeomTemp = DirectCast(DirectCast(pGeom, IClone).Clone, IGeometry)
            ' Assigning the source reference before Project tells ArcObjects which system the raw
            ' coordinates are in. Without it, Project has no known source to transform from.
            pGeomTemp.SpatialReference = ipFromSpRef
            pGeomTemp.Project(ipToSpRef)

        Catch ex As Exception
            ApConfig.Write2Log("doProjection:" & ex.ToString, True)
        End Try
        Return pGeomTemp
    End Function

    ''' <summary>
    ''' Point version of doProjection2 with the same source-reference fallback order. It is Shared,
    ''' so it can be called without an ArcHydroOp instance. On any failure, including a Nothing
    ''' input point, it logs the error and returns Nothing.
    ''' </summary>
    Public Shared Function doProjection1(ppoint As IPoint, _
                                  ipToSpRef As ISpatialReference, _
                                  Optional ipFromSpRef As ISpatialReference2 = Nothing, _
                                  Optional FromProjText As String = "", _
                                  Optional FromProjFileName As String = _
                                  "") As IPoint
        Dim ticks As Long
        Dim pGeomTemp As IGeometry
        Dim pSpatialRefFact As ISpatialReferenceFactory
        Dim bFILexist As Boolean
        ticks = Date.Now.Ticks
        Try
            If ipFromSpRef Is Nothing Then 'This doProjection function was called from agsServer.
                pSpatialRefFact = New SpatialReferenceEnvironment
                If FromProjText <> "" Then
                    ipFromSpRef = DirectCast(pSpatialRefFact.CreateESRISpatialReferenceFromPRJ(FromProjText),  _
                        ISpatialReference2)
                End If

                If ipFromSpRef Is Nothing Then 'This code is used offline.
                    bFILexist = False
                    If ApConfigBasic.fileExist(FromProjFileName) = False Then
                        FromProjFileName = ApConfig.AppPath() & FromProjFileName
                        If ApConfigBasic.fileExist(FromProjFileName) = True Then
                            bFILexist = True
                        Else
                            bFILexist = False
                        End If
                    Else
                        bFILexist = True
                    End If
                    If bFILexist Then
                        ipFromSpRef = DirectCast(pSpatialRefFact.CreateESRISpatialReferenceFromPRJFile(FromProjFileName), ISpatialReference2)
                    End If
                End If


            End If
            If ipFromSpRef Is Nothing Then
                Throw New ApplicationException("FromProjection is not defined.")
            End If
            ' A fresh point is built from X and Y only, so the caller's point is never changed and
            ' only its X and Y are projected.
            Dim pPntTemp As New PointClass
            pPntTemp.PutCoords(ppoint.X, ppoint.Y)
            pGeomTemp = pPntTemp
            pGeomTemp.SpatialReference = ipFromSpRef
            pGeomTemp.Project(ipToSpRef)

        Catch ex As Exception
            ApConfig.Write2Log("doProjection:" & ex.ToString, True)
        End Try
        Return pGeomTemp
    End Function

    ''' <summary>
    ''' Finds every exclusion polygon that intersects pPoint and returns their reason values joined
    ''' with semicolons. iExcludeCode receives the last non-null numeric code seen and bDelineate is
    ''' cleared if any polygon has code 1. For example, polygons (A, code 2) then (B, code 1) give
    ''' "A;B", code 1, bDelineate False. If no code is found, iExcludeCode keeps the caller's value.
    ''' </summary>
    Private Function CheckExcludeZone(pPoint As IPoint, _
                                      pExcludePolyFC As IFeatureClass, _
                                      ExcludeReasonFieldIndex As Integer, _
                                      ExcludeCodeFieldIndex As Integer, _
                                 ByRef bDelineate As Boolean, _
                                 ByRef iExcludeCode As Integer) As String
        Dim pFeature As IFeature
        Dim pFeatCursor As IFeatureCursor
        Dim sExcludeCode As String
        Dim CurExcludeReason As String = ""
        Dim ticks As Long = Date.Now.Ticks
        Dim sreason As String
        Try
            sExcludeCode = ""
            sreason = ""
            CurExcludeReason = ""
            ' Delineation is allowed by default. Only a matching polygon with code 1 turns it off.
            bDelineate = True
            Dim pSpFilter As ISpatialFilter = New SpatialFilter
            pSpFilter.Geometry = pPoint
            pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpFilter.GeometryField = pExcludePolyFC.ShapeFieldName
            ' A non-recycling cursor returns a separate feature object on each NextFeature call.
            pFeatCursor = pExcludePolyFC.Search(pSpFilter, False)
            pFeature = pFeatCursor.NextFeature
            While Not pFeature Is Nothing
                If CurExcludeReason <> "" Then
                    CurExcludeReason = CurExcludeReason & ";" & pFeature.Value(ExcludeReasonFieldIndex)
                Else
                    CurExcludeReason = pFeature.Value(ExcludeReasonFieldIndex)
                End If
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) Then
                    sExcludeCode = pFeature.Value(ExcludeCodeFieldIndex)
                End If

                ' The code value is checked for DBNull before the comparison, since comparing a
                ' DBNull value with 1 would throw.
                If Not IsDBNull(pFeature.Value(ExcludeCodeFieldIndex)) AndAlso pFeature.Value(ExcludeCodeFieldIndex) = 1 Then
                    bDelineate = False
                End If
                pFeature = pFeatCursor.NextFeature
            End While
            sreason = CurExcludeReason
            If IsNumeric(sExcludeCode) Then
                iExcludeCode = CInt(sExcludeCode)
            End If
        Catch ex As Exception
            ' On any error, the reason is cleared and the code reset to 0. bDelineate keeps
            ' whatever value it had reached before the failure.
            sreason = ""
            iExcludeCode = 0
        Finally
            ' After a normal loop pFeature is already Nothing. This release only matters when an
            ' exception left a feature in hand.
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("CheckExcludeZone: ", False, ticks, True)
        End Try
        Return sreason
    End Function

End Class
