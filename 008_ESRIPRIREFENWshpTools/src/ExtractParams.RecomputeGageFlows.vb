' For one point feature in the watershed point layer, gathers linear-reference codes, basin
' parameters and regression flows, then tests an upstream and/or downstream gaging station and,
' when at least one qualifies, computes region gage flows and possibly station-weighted flows.
' Every step reads and writes the htParams hashtable, and each helper's returned table replaces
' it, so later steps see earlier results. Layer and field settings come from configuration nodes
' fetched through ApConfigWork.apProgMgr. Configuration problems set RETURNCODE and RETURNMSG and
' leave the Try early. A failed linear reference returns at once. Exceptions are stored under the
' _ClassName key and logged.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams


    ''' <summary>
    ''' Recomputes the gage flows for a watershed point and returns the parameters in the hashtable.
    ''' </summary>
    ''' <param name="pntOID">int64: point OID in the Watershed point layer. </param>
    ''' <param name="htParams">Hashtable: Hashtable for parameters to be set and returned</param>
    Public Shared Function RecomputeGageFlows( _
    ByVal pntOID As Int64, ByVal loid As Int64, ByVal moid As Int64, _
    ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
    ByVal htParams As Hashtable, _
    Optional ByVal upstationid As String = "", _
    Optional ByVal downstationid As String = "", _
    Optional ByVal bUseRegulatedStation As Boolean = False, _
    Optional ByVal pMapNet As ESRI.ArcGIS.Carto.IMap = Nothing, _
    Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Hashtable

        Dim testLevel As Int64
        Dim bPourPointFound As Boolean

        Dim pLayer As IFeatureLayer
        Dim LinearRefLayerName As String
        Dim MinDARatio As Double
        Dim MaxDARatio As Double
        Dim LinearRefMsg As String
        Dim sLabelMsg As String

        Dim pProgMgr As ApProgworkMgr
        ' Start time in ticks, passed to the log and timing calls in Finally so they can report
        ' elapsed time.
        Dim jtothour As Int64 = DateTime.Now.Ticks
        Dim pApLayer As ApLayer
        Dim pXmlNode As Xml.XmlNode
        Dim sGlobalWatershedLayer As String
        Dim pApLayers As ApFramework.ApLayers
        Dim sNetworkName As String
        Dim bTreatAsDAwithin50Percent As Boolean
        Dim areafld As String
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature

        Dim bUseUpstreamStation As Boolean = False
        Dim bUseDownstreamStation As Boolean = False

        Dim pwshName As String

        Dim sAreatag As String
        Dim strHUCID As String

        Dim pPoint As IPoint
        Dim pTargetLayers As ApLayers

        Dim pXmlNodeParentLayer As Xml.XmlNode

        Dim flowlyrs As ApLayers

        Dim pseudotarget As String
        Dim pRegion As ApLayer
        Dim region As String
        ' Starts True and is cleared only when a station that was found came back flagged by
        ' CheckSimilarGage; when False, the weighted-flow step at the end is skipped.
        Dim bAllowDAdiffmorethan50percent As Boolean = True

        Try

            bPourPointFound = False

            Dim pXmlNodeEdit As Xml.XmlNode

            pProgMgr = ApConfigWork.apProgMgr

            ' The GageFlows layers node supplies the network name from its first attribute and the
            ' LinearRefLayer definition used below.
            pXmlNodeEdit = pProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GageFlows", ApConfigWork.K_LayersNode, "", "")

            pApLayers = Nothing

            If pXmlNodeEdit Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkName & " not found.", False)
                Exit Try
            Else
                sNetworkName = pXmlNodeEdit.Attributes(0).InnerXml
            End If

            pApLayer = ApConfigWork.apProgMgr.GetApLayers(pXmlNodeEdit, "TagName").GetApLayerByTagName("LinearRefLayer")
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pApLayer, False)

            ' The name is captured before the loop below, because that loop reuses pApLayer as its
            ' iteration variable and leaves it pointing at the last child layer.
            LinearRefLayerName = pApLayer.Name

            ApConfigBasic.HashtableAddValue(htParams, "NetworkName", sNetworkName, False)

            Dim InFlowLayers As String = ""

            If Not pApLayer.ApLayers Is Nothing Then
                For Each pApLayer In pApLayer.ApLayers.Values
                    ' Builds a comma-separated list of the child layer names; children A, B and C
                    ' give "A,B,C".
                    If InFlowLayers = "" Then
                        InFlowLayers = pApLayer.Name
                    Else
                        InFlowLayers = InFlowLayers & "," & pApLayer.Name
                    End If
                Next
            End If

            ' The caller may name the point layer in htParams; otherwise the default layer name is
            ' used.
            sGlobalWatershedLayer = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")
            If sGlobalWatershedLayer = "" Then
                sGlobalWatershedLayer = "GlobalWatershedPoint"
            End If

            pProgMgr = ApConfigWork.apProgMgr
            ' Looks the layer up first by layer name, then by dataset name, and accepts it only if
            ' it is valid; with no map, bPourPointFound stays False and the search falls through
            ' to the target layers.
            If Not pMap Is Nothing Then
                pLayer = pProgMgr.pUtils.GetpLayerByName(pMap, sGlobalWatershedLayer, False)
                If pLayer Is Nothing Then
                    pLayer = pProgMgr.pUtils.GetpLayerByDatasetName(pMap, sGlobalWatershedLayer, "")
                End If

                bPourPointFound = True
                If pLayer Is Nothing Then
                    bPourPointFound = False
                Else
                    If Not pLayer.Valid Then
                        bPourPointFound = False
                    End If
                End If
            End If

            ' Fallback: takes the GlobalWatershedPoint layer from an ApLayers collection stored in
            ' htParams under TARGETLAYERS.
            If Not bPourPointFound Then
                bPourPointFound = True
                pTargetLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True), ApLayers)
                If Not (pTargetLayers Is Nothing) Then
                    pApLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershedPoint")
                    If Not (pApLayer Is Nothing) Then
                        pLayer = pApLayer.pLayer
                    End If

                    If pLayer Is Nothing Then
                        bPourPointFound = False
                    Else
                        If Not pLayer.Valid Then
                            bPourPointFound = False
                        End If
                    End If
                Else
                    bPourPointFound = False
                End If
            End If

            If Not bPourPointFound Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Layernotfound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1, True, "", Nothing)
                Exit Try
            End If


            ' pntOID must be an object ID in the layer just resolved; ShapeCopy yields a separate
            ' geometry to use for the point queries below.
            pFeature = pLayer.FeatureClass.GetFeature(pntOID)
            pPoint = pFeature.ShapeCopy


            Dim pApPField As ApFramework.ApField

            ' The TargetLayers definition under GlobalPointDelineation tells which fields of the
            ' point layer hold latitude and longitude.
            pXmlNodeParentLayer = pProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']", "", "")

            ' Bit 1 of WebDebug turns on these diagnostic log lines.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("pXmlNodeTarget is nothing=" & CStr(pXmlNodeParentLayer Is Nothing) & "(pMap is Nothing)=" & CStr(pMap Is Nothing), True, jtothour, True, "", Nothing)
            End If

            If Not (pXmlNodeParentLayer Is Nothing) Then
                pApLayers = ApConfigWork.apProgMgr.GetApLayers(pXmlNodeParentLayer, "TagName")
                If (ApConfigBasic.WebDebug And 1) = 1 Then
                    ApConfig.Write2Log("(pMap is Nothing)=" & CStr(pMap Is Nothing), True, jtothour, True, "", Nothing)
                End If
            Else
                ApConfigBasic.HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined", False)
            End If

            If Not pApLayers Is Nothing Then
                Dim pApLayer2 As ApFramework.ApLayer
                pApLayer2 = pApLayers.GetApLayerByTagName("GlobalWatershedPoint")
                pApPField = pApLayer2.Fields.GetApFieldByTagName("Latitude")
                Dim pApPFieldLon As ApFramework.ApField
                pApPFieldLon = pApLayer2.Fields.GetApFieldByTagName("Longitude")
                ' Both the Latitude and Longitude tags must be configured before the feature's
                ' fields are searched.
                If Not pApPField Is Nothing And Not pApPFieldLon Is Nothing Then
                    Dim pPFieldIdxLat As Integer
                    Dim pPFieldIdxLon As Integer
                    pPFieldIdxLat = pFeature.Fields.FindField(pApPField.Name)
                    pPFieldIdxLon = pFeature.Fields.FindField(pApPFieldLon.Name)
                    Dim FNValueLat As String
                    Dim FNValueLon As String
                    ' FindField returns -1 for a missing field, so LAT and LON are written only
                    ' when both fields exist on the feature.
                    If pPFieldIdxLat > -1 And pPFieldIdxLon > -1 Then
                        ' Prefixing with an empty string turns the field value into a String
                        ' before it is stored.
                        FNValueLat = "" & pFeature.Value(pPFieldIdxLat)
                        FNValueLon = "" & pFeature.Value(pPFieldIdxLon)
                        ApConfigBasic.HashtableAddValue(htParams, "LAT", FNValueLat, True)
                        ApConfigBasic.HashtableAddValue(htParams, "LON", FNValueLon, True)
                    End If
                End If
            End If


            'Get Linear reference codes and measures.
            htParams = ArcHydroOp.GetLinearRefCodeAndMeasure(pPoint, pMap, htParams, LinearRefLayerName, "GageFlows", LinearRefMsg, messages)
            ' A non-empty message means the point could not be referenced on the network; the
            ' function returns without the basin or gage steps, although Finally still runs.
            If LinearRefMsg <> "" Then
                Return htParams
            End If

            pwshName = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershed", "")
            If pwshName = "" Then
                pwshName = "GlobalWatershed"
            End If
            ' Scans the configured ApFields for the one whose additional parameters set
            ' ISWATERSHEDAREA to "1"; if several do, the last one found wins, and if none do, the
            ' area tag stays unset.
            pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")

            If pXmlNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), CStr(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"), False)
                ApConfig.Write2Log("doComputeGageFlows: ApFields node not found.", True, -1, True, "", Nothing)
                Exit Try
            End If

            Dim pFields As ApFramework.ApFields
            pFields = ApConfigWork.apProgMgr.GetApFields(pXmlNode)
            Dim pF As ApFramework.ApField

            Dim pGParams As ApFramework.dCollection

            For Each pF In pFields.Values
                pGParams = pF.GetAdditionalParams()
                If Not pGParams Is Nothing Then
                    If Trim(pGParams.GetValueString("ISWATERSHEDAREA", "")) = "1" Then
                        sAreatag = pF.TagName
                    End If
                End If
            Next
            areafld = sAreatag
            ApConfigBasic.HashtableAddValue(htParams, "AREATAG", areafld, False)

            ' The HUCID value read from the point feature is handed to ComputeBasinParams along
            ' with the linear-reference IDs.
            strHUCID = ApConfigWork.apProgMgr.pUtils.GetValue(pFeature, "HUCID")

            bPourPointFound = ComputeBasinParams(pMap, loid, moid, pwshName, areafld, htParams, strHUCID)


            ' Regression flows are looked up with moid and added to htParams ahead of the gage
            ' checks.
            htParams = ApHydro.ArcHydroOp.GetRegressionFlowsandYears(pMap, moid, pwshName, htParams)

            Dim bUseArea As Int32

            ' bUseArea selects the side being tested: 1 for the upstream gage, 2 for the
            ' downstream gage.
            bUseArea = 1
            bTreatAsDAwithin50Percent = False

            If upstationid <> "" Then '2 means downstream gage. 1 means upstream gage.

                ' CheckSimilarGage receives bTreatAsDAwithin50Percent and LinearRefMsg, and both
                ' are read after the call.
                htParams = CheckSimilarGage(pMap, bUseArea, htParams, upstationid, bUseRegulatedStation, bTreatAsDAwithin50Percent, LinearRefMsg, messages)
                ' Problems reported by the gage check become warnings only; LinearRefMsg is
                ' cleared so the downstream check starts with an empty message.
                If LinearRefMsg <> "" Then
                    If messages IsNot Nothing Then messages.AddWarning(LinearRefMsg)
                    LinearRefMsg = ""
                End If

                ' A station counts as usable only if the check left a non-blank UpstreamStationID
                ' in htParams.
                If Trim(ApConfigBasic.HashtableGetString(htParams, "UpstreamStationID", "")) <> "" Then
                    bUseUpstreamStation = True
                    If bTreatAsDAwithin50Percent Then
                        bAllowDAdiffmorethan50percent = False
                    End If
                End If


            End If

            bUseArea = 2
            If downstationid <> "" Then '2 means downstream gage. 1 means upstream gage.

                htParams = CheckSimilarGage(pMap, bUseArea, htParams, downstationid, bUseRegulatedStation, bTreatAsDAwithin50Percent, LinearRefMsg, messages)


                If LinearRefMsg <> "" Then
                    If messages IsNot Nothing Then messages.AddWarning(LinearRefMsg)
                    LinearRefMsg = ""
                End If

                ' Same rule for the downstream side: a non-blank DownstreamStationID marks the
                ' station usable, and a within-50-percent flag disables the weighted flows.
                If Trim(ApConfigBasic.HashtableGetString(htParams, "DownstreamStationID", "")) <> "" Then
                    bUseDownstreamStation = True
                    If bTreatAsDAwithin50Percent Then
                        bAllowDAdiffmorethan50percent = False
                    End If
                End If

            End If


            ' With no usable station, only an explanatory LABELMSG is stored and the region
            ' computations are skipped.
            If bUseDownstreamStation = False And bUseUpstreamStation = False Then



                ' A ratio stays 0 when its value is missing or not numeric.
                Dim sMinDa As String = ApConfigBasic.HashtableGetValue(htParams, "MINDARATIO", Nothing, True)
                If IsNumeric(sMinDa) = True Then
                    MinDARatio = CDbl(sMinDa)
                End If

                Dim sMaxDa As String = ApConfigBasic.HashtableGetValue(htParams, "MAXDARATIO", Nothing, True)
                If IsNumeric(sMaxDa) = True Then
                    MaxDARatio = CDbl(sMaxDa)
                End If

                ' The fixed 50-percent text is used only for the symmetric 0.5/1.5 pair, where 1 -
                ' 0.5 equals 1.5 - 1.
                If 1 - MinDARatio = MaxDARatio - 1 And MinDARatio = 0.5 Then
                    sLabelMsg = "No upstream or downstream gaging station has a drainage area that is within 50 percent of the drainage area for the selected ungaged site, thus no further computations can be completed."
                    ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", sLabelMsg, False)
                Else
                    ' Other ratios are turned into percents; for example, MINDARATIO 0.75 and
                    ' MAXDARATIO 1.25 give "within 25 percent" for both the upstream and the
                    ' downstream station.
                    sLabelMsg = "No upstream gaging station has a drainage area that is within MINDAPERCENT percent and no downstream gaging station has an area that is within MAXDAPERCENT percent of the drainage area for the selected ungaged site, thus no further computations can be completed."
                    sLabelMsg = Replace(sLabelMsg, "MINDAPERCENT", (1 - MinDARatio) * 100)
                    sLabelMsg = Replace(sLabelMsg, "MAXDAPERCENT", (MaxDARatio - 1) * 100)
                    ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", sLabelMsg, False)
                End If

                Exit Try
            End If

            '*****************************************************
            'Get the regions of the point and compute the region gage flows.
            '*****************************************************
            pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_LayersNode & "[@TagName='RegionLayers']", "", "")

            If pXmlNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Region layers node not found.", False)
                Exit Try
            End If

            flowlyrs = pProgMgr.GetApLayers(pXmlNode, "TagName")

            ' If no region layers are configured, neither region flows nor weighted flows are
            ' computed.
            If flowlyrs.Count > 0 Then


                For Each pRegion In flowlyrs.Values

                    '*****************************************************
                    'Get the region of the point in this region layer.
                    '*****************************************************
                    htParams = ArcHydroOp.GetRegionForPoint(pMap, pPoint, pRegion, htParams)
                    pseudotarget = ApConfigBasic.HashtableGetValue(htParams, pRegion.Name, Nothing, True)

                    ' A String that was never assigned compares equal to "" in VB, so the first
                    ' region value starts the comma-separated list.
                    If region = "" Then
                        region = pseudotarget
                    Else
                        region = region & "," & pseudotarget
                    End If

                Next
                ' An empty region list only adds a warning; ComputeRegionGageFlows is still called
                ' with the empty string.
                If region = "" Then
                    If messages IsNot Nothing Then
                        messages.AddWarning("No region grid identified. Using id=320 for testing gage flows computations.")
                    End If
                End If


                htParams = ComputeRegionGageFlows(pMap, region, htParams, messages)
                ' Weighted flows use only the stations marked usable above, and they are skipped
                ' when a found station was flagged as within 50 percent.
                If bAllowDAdiffmorethan50percent Then
                    '*****************************************************
                    'Compute the weighted flows from the gaging stations.
                    '*****************************************************
                    htParams = ComputeGagesWeightedFlows(pMap, bUseUpstreamStation, bUseDownstreamStation, htParams, messages)
                End If
            End If


        Catch ex As Exception
            ' The exception message and stack trace go into htParams under the class name, so the
            ' caller can see the failure in the returned table.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doComputeGageFlows: " & ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' testLevel is a bit mask: bit 1 writes a timing log line, and bit 8 adds the elapsed
            ' seconds to htParams.
            If (testLevel And 1) = 1 Then ApConfig.Write2Log(_ClassName, True, jtothour, True, "", Nothing)
            If (testLevel And 8) = 8 Then ApConfigBasic.HashtableAddValue(htParams, _ClassName & "_ds:", ApConfigBasic.GetDSMsg(jtothour, -1, 10000000, "0.00", "s"), False)
        End Try

        ' Returns the latest table, which is the one returned by the last helper that ran,
        ' together with any codes or messages added along the way.
        Return htParams

    End Function


End Class
