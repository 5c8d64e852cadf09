' Computes flow estimates at an ungaged site. It locates a chosen watershed point, derives its
' basin parameters and regression flows, and then looks for comparable gaging stations upstream
' and downstream on the stream network. ComputeGageFlows is the single entry point and reads its
' layer and field definitions from the application's XML configuration. One Hashtable, htParams,
' passes through each helper in turn; each helper reads its inputs from it and writes its results
' back. The steps run in a fixed sequence: linear referencing, basin and regression flows,
' upstream and downstream traces with gage matching, then region flows and weighting.
' Configuration and layer failures are recorded as RETURNCODE and RETURNMSG entries, and caught
' exceptions under the class name key, so callers inspect the returned table rather than catching
' errors.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Xml


Partial Public Class ExtractParams

#Region " globals "

#End Region

#Region "GageFlows(for Script Tools) "


  ''' <summary>
  ''' pntOID selects the feature in the watershed point layer. loid and moid go to
  ''' ComputeBasinParams, and moid also goes to GetRegressionFlowsandYears. pMap may be Nothing, in
  ''' which case the point layer can come only from the TARGETLAYERS entry in htParams. The same
  ''' table is returned, enriched with results or with RETURNCODE and RETURNMSG set.
  ''' </summary>
  Public Shared Function ComputeGageFlows(ByVal pntOID As Long, ByVal loid As Long, ByVal moid As Long, ByVal pMap As IMap, ByVal htParams As Hashtable, Optional ByVal bUseRegulatedStation As Boolean = False, Optional ByVal pMapNet As IMap = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Hashtable
    Dim bFound As Boolean
    Dim lKeepDebugMode As Long
    Dim strNetworkName As String
    Dim pFeatLyr As ESRI.ArcGIS.Carto.IFeatureLayer
    Dim targetLayers As ApLayers
    Dim strErrMsg As String
    Dim strAreaFieldTag As String
    Dim strRegions As String
    Dim dMinValue As Double
    Dim dMaxValue As Double
    Dim pApProgMgr As ApProgworkMgr
    Dim pPoint As IPoint
    Dim sGlbWshPntName As String
    Dim sGlbWshName As String
    ' Start time in ticks, used by the elapsed-time output in the Finally block.
    Dim lBenchmarkStartTime As Long = Date.Now.Ticks
    Dim pApLayer As ApLayer
    Dim pXmlNode As XmlNode
    Dim strLinearRefLayerName As String
    Dim strLayerNames As String
    Dim pFeature As IFeature
    Dim pTargetLayers As ApLayers
    Dim pTargetLayer As ApLayer
    Dim iDirection As Integer
    Dim sAreaTag As String
    Dim bHasUpGage As Boolean
    Dim bHasDownGage As Boolean
    ' Passed into both FindSimilarGage calls. When it is True after a gage has been found, the
    ' final gage weighting step is skipped.
    Dim bUseGageFromDifferentNetwork As Boolean = False
    Dim bAdjustFinalFlowForUpstreamGages As Boolean = True
    Try
      bHasUpGage = False
      bHasDownGage = False
      pApProgMgr = ApConfigWork.apProgMgr
      ' Network definition under the GageFlows function node. Its first attribute supplies the
      ' network name, and its LinearRefLayer entry drives the referencing and both traces.
      pXmlNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GageFlows", ApConfigWork.K_LayersNode, "", "")
      If pXmlNode Is Nothing Then
        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & strNetworkName & " not found.", False)
        Exit Try
      End If
      strNetworkName = pXmlNode.Attributes(0).InnerXml
      pApLayer = ApConfigWork.apProgMgr.GetApLayers(pXmlNode, "TagName").GetApLayerByTagName("LinearRefLayer")
      ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pApLayer, False)
      strLinearRefLayerName = pApLayer.Name
      ApConfigBasic.HashtableAddValue(htParams, "NetworkName", strNetworkName, False)
      strLayerNames = ""
      ' The sublayers of the linear reference layer are joined into a comma list, e.g. layers A
      ' and B give "A,B", which is handed to FindSimilarGage. The loop reuses pApLayer, so the
      ' linear reference layer name is captured before it runs.
      If pApLayer.ApLayers IsNot Nothing Then
        For Each pApLayer In pApLayer.ApLayers.Values
          If strLayerNames = "" Then
            strLayerNames = pApLayer.Name
          Else
            strLayerNames = strLayerNames & "," & pApLayer.Name
          End If
        Next
      End If
      sGlbWshPntName = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")
      If sGlbWshPntName = "" Then
        sGlbWshPntName = "GlobalWatershedPoint"
      End If
      pApProgMgr = ApConfigWork.apProgMgr
      ' Looks the layer up by display name first, then by dataset name. bFound stays False when
      ' pMap is Nothing, which forces the fallback below.
      If pMap IsNot Nothing Then
        pFeatLyr = CType(pApProgMgr.pUtils.GetpLayerByName(pMap, sGlbWshPntName, False), IFeatureLayer)
        If pFeatLyr Is Nothing Then
          pFeatLyr = CType(pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, sGlbWshPntName, ""), IFeatureLayer)
        End If
        bFound = True
        If pFeatLyr Is Nothing Then
          bFound = False
        ElseIf Not pFeatLyr.Valid Then
          bFound = False
        End If
      End If
      If Not bFound Then
        bFound = True
        ' Fallback when no usable map layer was found: the GlobalWatershedPoint entry of the
        ' ApLayers object stored under TARGETLAYERS.
        pTargetLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True), ApLayers)
        If pTargetLayers IsNot Nothing Then
          pTargetLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershedPoint")
          If pTargetLayer IsNot Nothing Then
            pFeatLyr = CType(pTargetLayer.pLayer, IFeatureLayer)
          End If
          If pFeatLyr Is Nothing Then
            bFound = False
          ElseIf Not pFeatLyr.Valid Then
            bFound = False
          End If
        Else
          bFound = False
        End If
      End If
      If Not bFound Then
        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
        ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1, True, "", Nothing)
        Exit Try
      End If
      ' CInt narrows the Long OID. ShapeCopy gives later steps a point geometry separate from the
      ' stored feature's shape.
      pFeature = pFeatLyr.FeatureClass.GetFeature(CInt(pntOID))
      pPoint = CType(pFeature.ShapeCopy, IPoint)

      Dim llat As String
      Dim llon As String
      Dim pLatField As ApField
      Dim pLonField As ApField
      Dim Latfldidx As Integer
      Dim Lonfldidx As Integer
      ' Optional step. If GlobalPointDelineation defines target layers whose Latitude and
      ' Longitude fields exist on the feature, their values are copied as strings into LAT and
      ' LON; otherwise those keys are left untouched.
      Dim targetLayersNode As XmlNode = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']", "", "")
      If (ApConfigBasic.WebDebug And 1) = 1 Then
        ApConfig.Write2Log("pXmlNodeTarget is nothing=" & CStr(targetLayersNode Is Nothing) & "(pMap is Nothing)=" & CStr(pMap Is Nothing), True, lBenchmarkStartTime, True, "", Nothing)
      End If
      If targetLayersNode IsNot Nothing Then
        targetLayers = ApConfigWork.apProgMgr.GetApLayers(targetLayersNode, "TagName")
        If (ApConfigBasic.WebDebug And 1) = 1 Then
          ApConfig.Write2Log("(pMap is Nothing)=" & CStr(pMap Is Nothing), True, lBenchmarkStartTime, True, "", Nothing)
        End If
      Else
        ApConfigBasic.HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined", False)
      End If
      If targetLayers IsNot Nothing Then
        With targetLayers.GetApLayerByTagName("GlobalWatershedPoint")
          pLatField = .Fields.GetApFieldByTagName("Latitude")
          pLonField = .Fields.GetApFieldByTagName("Longitude")
        End With
        If pLatField IsNot Nothing And pLonField IsNot Nothing Then
          Latfldidx = pFeature.Fields.FindField(pLatField.Name)
          Lonfldidx = pFeature.Fields.FindField(pLonField.Name)
          If Latfldidx > -1 And Lonfldidx > -1 Then
            llat = CStr("" & pFeature.Value(Latfldidx))
            llon = CStr("" & pFeature.Value(Lonfldidx))
            ApConfigBasic.HashtableAddValue(htParams, "LAT", llat, True)
            ApConfigBasic.HashtableAddValue(htParams, "LON", llon, True)
          End If
        End If
      End If

      ' Adds the route code and measure for the point. A non-empty strErrMsg ends the computation
      ' at once, returning htParams as it stands; the Finally block still runs.
      htParams = ArcHydroOp.GetLinearRefCodeAndMeasure(pPoint, pMap, htParams, strLinearRefLayerName, "GageFlows", strErrMsg, messages)
      If strErrMsg <> "" Then Return htParams

      sGlbWshName = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershed", "")
      If sGlbWshName = "" Then sGlbWshName = "GlobalWatershed"

      pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
      If pXmlNode Is Nothing Then
        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), CStr(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"), False)
        ApConfig.Write2Log("doComputeGageFlows: ApFields node not found.", True, -1, True, "", Nothing)
        Exit Try
      End If
      Dim cApFields As ApFields = ApConfigWork.apProgMgr.GetApFields(pXmlNode)
      Dim pApField As ApField
      Dim dParams As dCollection
      Dim strHUCID As String
      Dim pRegionLayers As ApLayers
      Dim pRegionLayer As ApLayer
      Dim strRegion As String
      ' The area tag comes from the last field whose additional params carry ISWATERSHEDAREA=1. If
      ' no field has it, AREATAG is stored as Nothing.
      For Each pApField In cApFields.Values
        With pApField
          dParams = .GetAdditionalParams("", ";", "=", False)
        End With
        If dParams IsNot Nothing AndAlso Trim(CStr(dParams.GetValueString("ISWATERSHEDAREA", ""))) = "1" Then
          strAreaFieldTag = pApField.TagName
        End If
      Next
      sAreaTag = strAreaFieldTag
      ApConfigBasic.HashtableAddValue(htParams, "AREATAG", sAreaTag, False)
      strHUCID = ApConfigWork.apProgMgr.pUtils.GetValue(pFeature, "HUCID")

      ' Adds basin parameters, then regression flows and years, for the watershed named
      ' sGlbWshName, using the area tag and the point's HUCID.
      bFound = ComputeBasinParams(pMap, loid, moid, sGlbWshName, sAreaTag, htParams, strHUCID, Nothing, False, "", "", "")
      htParams = ArcHydroOp.GetRegressionFlowsandYears(pMap, moid, sGlbWshName, htParams)

      ' Find Upstream Gage Flows
      iDirection = 1
      ' Direction 1 traces upstream. The trace leaves an Integer array under the linear reference
      ' layer's name, and gage matching runs only when that array is present.
      htParams = ArcHydroOp.doNHDTrace(pPoint, pMap, strLinearRefLayerName, iDirection, htParams, "GageFlows", pMapNet, strErrMsg, messages)
      If CType(ApConfigBasic.HashtableGetValue(htParams, strLinearRefLayerName, Nothing, True), Integer()) IsNot Nothing Then
        htParams = FindSimilarGage(pMap, iDirection, htParams, strLayerNames, bUseRegulatedStation, bUseGageFromDifferentNetwork, strErrMsg, messages)
        ' FindSimilarGage errors are downgraded to warnings. strErrMsg is then cleared so the
        ' downstream step does not start with a stale error.
        If strErrMsg <> "" Then
          If messages IsNot Nothing Then messages.AddWarning(strErrMsg)
          strErrMsg = ""
        End If
        If Trim(ApConfigBasic.HashtableGetString(htParams, "UpstreamStationID", "")) <> "" Then
          bHasUpGage = True
          If bUseGageFromDifferentNetwork Then
            bAdjustFinalFlowForUpstreamGages = False
          End If
        End If
      End If

      ' Find Downstream Gage Flows
      iDirection = 2
      ' Same sequence with direction 2, downstream. A non-blank DownstreamStationID marks a
      ' downstream gage.
      htParams = ArcHydroOp.doNHDTrace(pPoint, pMap, strLinearRefLayerName, iDirection, htParams, "GageFlows", pMapNet, strErrMsg, messages)
      If CType(ApConfigBasic.HashtableGetValue(htParams, strLinearRefLayerName, Nothing, True), Integer()) IsNot Nothing Then
        htParams = FindSimilarGage(pMap, iDirection, htParams, strLayerNames, bUseRegulatedStation, bUseGageFromDifferentNetwork, strErrMsg, messages)
        If strErrMsg <> "" Then
          If messages IsNot Nothing Then messages.AddWarning(strErrMsg)
          strErrMsg = ""
        End If
        If Trim(ApConfigBasic.HashtableGetString(htParams, "DownstreamStationID", "")) <> "" Then
          bHasDownGage = True
          If bUseGageFromDifferentNetwork Then
            bAdjustFinalFlowForUpstreamGages = False
          End If
        End If
      End If

      ' With no gage in either direction, LABELMSG explains why and the region computations are
      ' skipped. If MINDARATIO or MAXDARATIO is missing or non-numeric, its bound stays at 0.
      If Not bHasDownGage And Not bHasUpGage Then
        Dim sMessage As String = CStr(ApConfigBasic.HashtableGetValue(htParams, "MINDARATIO", Nothing, True))
        If IsNumeric(sMessage) Then
          dMinValue = CDbl(sMessage)
        End If
        sMessage = CStr(ApConfigBasic.HashtableGetValue(htParams, "MAXDARATIO", Nothing, True))
        If IsNumeric(sMessage) Then
          dMaxValue = CDbl(sMessage)
        End If
        ' Symmetric 50 percent bounds get the fixed message: with 0.5 and 1.5, 1-0.5 equals 1.5-1.
        ' Any other bounds fill in the percentages, e.g. 0.75 and 1.25 give 25 and 25.
        If 1 - dMinValue = dMaxValue - 1 And dMinValue = 0.5 Then
          ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", "No upstream or downstream gaging station has a drainage area that is within 50 percent of the drainage area for the selected ungaged site, thus no further computations can be completed.", False)
        Else
          sMessage = "No upstream gaging station has a drainage area that is within MINDAPERCENT percent and no downstream gaging station has an area that is within MAXDAPERCENT percent of the drainage area for the selected ungaged site, thus no further computations can be completed."
          sMessage = Replace(sMessage, "MINDAPERCENT", CStr((1 - dMinValue) * 100))
          sMessage = Replace(sMessage, "MAXDAPERCENT", CStr((dMaxValue - 1) * 100))
          ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", sMessage, False)
        End If
        Exit Try
      End If

      pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_LayersNode & "[@TagName='RegionLayers']", "", "")
      If pXmlNode Is Nothing Then
        ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Region layers node not found.", False)
        Exit Try
      End If
      pRegionLayers = ApConfigWork.apProgMgr.GetApLayers(pXmlNode, "TagName")
      If pRegionLayers.Count > 0 Then
        For Each pRegionLayer In pRegionLayers.Values
          htParams = ArcHydroOp.GetRegionForPoint(pMap, pPoint, pRegionLayer, htParams)
          ' The value read back under each region layer's name is appended to a comma list, e.g.
          ' regions 12 and 7 give "12,7". strRegions starts as Nothing, which compares equal to ""
          ' in VB, so the first value is taken without a leading comma.
          strRegion = CStr(ApConfigBasic.HashtableGetValue(htParams, pRegionLayer.Name, Nothing, True))
          If strRegions = "" Then
            strRegions = strRegion
          Else
            strRegions = strRegions & "," & strRegion
          End If
        Next
        ' An empty region list only raises a warning; ComputeRegionGageFlows still runs with it.
        If strRegions = "" AndAlso messages IsNot Nothing Then
          messages.AddWarning("No region grid identified. Using id=320 for testing gage flows computations.")
        End If
        htParams = ComputeRegionGageFlows(pMap, strRegions, htParams, messages)
        ' The gage weighting step runs unless a gage from a different network was used. When there
        ' are no region layers, neither step runs and no return code is set.
        If bAdjustFinalFlowForUpstreamGages Then
          htParams = ComputeGagesWeightedFlows(pMap, bHasUpGage, bHasDownGage, htParams, messages)
        End If
      End If

    Catch ex As Exception
      ' Exceptions are recorded in htParams under the class name, with message and stack trace,
      ' and also logged. The partly filled table is still returned.
      ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
      ApConfig.Write2Log("doComputeGageFlows: " & ex.ToString, False, -1, True, "", Nothing)
    Finally
      ' Timing output is controlled by bits 1 and 8 of lKeepDebugMode. Since 10000000 is the
      ' number of ticks per second, the elapsed time is reported in seconds.
      If (lKeepDebugMode And 1) = 1 Then ApConfig.Write2Log(_ClassName, True, lBenchmarkStartTime, True, "", Nothing)
      If (lKeepDebugMode And 8) = 8 Then
        ApConfigBasic.HashtableAddValue(htParams, _ClassName & "_ds:", ApConfigBasic.GetDSMsg(lBenchmarkStartTime, -1, 10000000, "0.00", "s"), False)
      End If
    End Try
    Return htParams
  End Function

#End Region

End Class
