' Runs a trace on the NHD network from one stored watershed point, in the direction given by
' intdir, and gathers everything needed to build the result layer and its report into the
' parameter hashtable. The network's configured layer group supplies the linear reference layer.
' The ';' list of report tag names is sorted into network layers, layers related to the linear
' reference layer, and uploaded layers written as two '|' parts. The start point is read by OID
' from the GlobalWatershedPoint layer, found in the map or else in the TARGETLAYERS entry. It is
' then located on the linear reference layer and traced, and the returned OIDs feed
' BuildTraceReport. Failures are recorded in the hashtable rather than thrown.
Option Strict Off
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports System.Runtime
Imports System.StringSplitOptions
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.ArcMapUI
Partial Public Class ExtractParams

#Region "Network"

    ''' <summary>
    ''' This routine builds a NHD trace
    ''' </summary>
    ''' <param name="pntOID">NHD starting point OID</param>
    ''' <param name="pMap">iMap if running from gui</param>
    ''' <param name="htParams">Hashtable with parameters</param>
    ''' <param name="intdir">Trace direction</param>
    ''' <param name="reportlayers">A ';' delimited string with layer tagnames</param>
    ''' <param name="messages">Error messages</param>
    ''' <returns>Hash table with all information required to build the layer, NHD features, and the report</returns>
    Public Overloads Shared Function PerformNHDTrace(ByVal pntOID As Long, ByVal pMap As IMap, ByVal htParams As Hashtable, Optional ByVal intdir As Integer = 1, Optional ByVal reportLayers As String = "", Optional ByVal pMapNet As IMap = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        ' Start time taken once here; the log calls and the Finally block report elapsed time
        ' against it.
        Dim ticks As Long = DateTime.Now.Ticks
        Dim ds As Int64
        Try
            Dim pXmlNode As XmlNode

            Dim applProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim networkName As String = ApConfigBasic.HashtableGetString(htParams, EnumWshdParam.NetworkName.ToString, "")
            ' The network's layer group is looked up under the NHDTrace tool node by the
            ' NetworkName parameter; without it no layer names are known, so the routine stops
            ' with ConfigNodeNotFound.
            pXmlNode = applProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, ApHydroConfig.EnumToolName.NHDTrace.ToString, ApConfigWork.K_LayersNode & "[@TagName='" & networkName & "']")
            If pXmlNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNCODE.ToString, ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNMSG.ToString, "NetworkLayers node for network " & networkName & " not found.")
                Exit Try
            End If
            ' The name is replaced by the node's first attribute value and written back, so later
            ' steps read the name as it appears in the configuration.
            networkName = pXmlNode.Attributes(0).InnerXml
            Dim lyrNetwork As ApLayers = ApConfigWork.apProgMgr.GetApLayers(pXmlNode, "TagName")
            Dim linearRefLayer As ApLayer = lyrNetwork.GetApLayerByTagName("LinearRefLayer")

            ' The linear reference layer is stored in htParams and its name captured now, because
            ' the variable is reused as a loop cursor further down and no longer points at this
            ' layer after that loop.
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", linearRefLayer)
            Dim linearRefLayerName As String = linearRefLayer.Name

            ApConfigBasic.HashtableAddValue(htParams, EnumWshdParam.NetworkName.ToString, networkName, True)

            Dim nhdLayerstr As String = ""
            Dim uploadedLayerstr As String = ""


            Dim rptLayers() As String
            Dim htRel As New Hashtable
            ' Example: "Gages;Dams|Owner" gives two tag names; both become keys of htRel, which
            ' serves as a lookup set for the three lists built below.
            rptLayers = (reportLayers.Split(";"c))
            Dim lyrtagname As String

            Dim lyrList As Generic.Dictionary(Of String, ApLayer).ValueCollection.Enumerator

            For Each lyrtagname In rptLayers
                ApConfigBasic.HashtableAddValue(htRel, lyrtagname, lyrtagname)
            Next

            Dim relaterdLayers As String = ""
            ' Related layers are the child layers of the linear reference layer whose names were
            ' requested; they are joined with commas, so "A;B" with a child named B yields "B".
            If Not linearRefLayer.ApLayers Is Nothing Then
                Dim lyr As ApLayer

                For Each lyr In linearRefLayer.ApLayers.Values
                    If ApConfigBasic.HashtableGetString(htRel, lyr.Name) <> "" Then
                        If relaterdLayers = "" Then
                            relaterdLayers = lyr.Name
                        Else
                            relaterdLayers = relaterdLayers & "," & lyr.Name
                        End If
                    End If
                Next
            End If
            uploadedLayerstr = ""
            ' Only entries that split into exactly two parts on '|' count as uploaded layers;
            ' "Dams|Owner" qualifies, while "Gages" and "a|b|c" do not.
            For Each lyrtagname In rptLayers
                If lyrtagname.Split("|"c).Length = 2 Then
                    ApConfigBasic.HashtableAddValue(htRel, lyrtagname, lyrtagname)
                    If uploadedLayerstr = "" Then
                        uploadedLayerstr = lyrtagname
                    Else
                        uploadedLayerstr = uploadedLayerstr & "," & lyrtagname
                    End If
                End If
            Next

            nhdLayerstr = ""

            lyrList = lyrNetwork.Values.GetEnumerator


            ' Every layer of the network group whose name was requested is added to the
            ' comma-separated NHD layer list, in the enumeration order of the group.
            While lyrList.MoveNext

                linearRefLayer = lyrList.Current
                If ApConfigBasic.HashtableGetString(htRel, linearRefLayer.Name) <> "" Then

                    If nhdLayerstr = "" Then
                        nhdLayerstr = linearRefLayer.Name
                    Else
                        nhdLayerstr = nhdLayerstr & "," & linearRefLayer.Name
                    End If
                End If
            End While


            Dim GlobalWatershedDefined As Boolean = False
            'We have to find the WatershedPoint Layer
            Dim layerName As String = ApConfigBasic.HashtableGetString(htParams, enumGDBFeatureClassNames.GlobalWatershedPoint.ToString, "")
            If layerName = "" Then
                layerName = enumGDBFeatureClassNames.GlobalWatershedPoint.ToString
            End If

            applProgMgr = ApConfigWork.apProgMgr
            Dim pRefLayer As IFeatureLayer

            ' With a map, the layer is searched first by layer name and then by dataset name, and
            ' it counts as found only if it is also valid.
            If Not pMap Is Nothing Then
                pRefLayer = applProgMgr.pUtils.GetpLayerByName(pMap, layerName, False)
                If pRefLayer Is Nothing Then
                    pRefLayer = applProgMgr.pUtils.GetpLayerByDatasetName(pMap, layerName)
                End If
                GlobalWatershedDefined = True
                If pRefLayer Is Nothing Then
                    GlobalWatershedDefined = False
                Else
                    If Not pRefLayer.Valid Then
                        GlobalWatershedDefined = False
                    End If
                End If
            End If


            ' Without a map, or if the map lookup failed, the TARGETLAYERS object in htParams is
            ' searched by tag name first and then by layer name.
            If Not GlobalWatershedDefined Then
                GlobalWatershedDefined = True

                Dim TargetLayers As ApLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing)
                If Not TargetLayers Is Nothing Then
                    Dim pApLayer As ApLayer = TargetLayers.GetApLayerByTagName("GlobalWatershedPoint")

                    If pApLayer Is Nothing Then
                        pApLayer = TargetLayers.GetApLayerByName(layerName)
                    End If

                    If Not pApLayer Is Nothing Then
                        pRefLayer = CType(pApLayer.pLayer, IFeatureLayer)
                    End If

                    If pRefLayer Is Nothing Then
                        GlobalWatershedDefined = False
                    Else
                        If Not pRefLayer.Valid Then
                            GlobalWatershedDefined = False
                        End If
                    End If

                Else
                    GlobalWatershedDefined = False
                End If
            End If

            ' Without a usable point layer there is no start geometry, so the routine stops with
            ' LayerNotFound.
            If GlobalWatershedDefined = False Then
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNCODE.ToString, ApHydroConfig.EnumReturns.LayerNotFound)
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNMSG.ToString, "WatershedPoint layer not found.")
                ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1)
                Exit Try
            End If

            Dim fclass As IFeatureClass = pRefLayer.FeatureClass

            ' A missing OID raises an error that ends up in the Catch block. ShapeCopy gives a
            ' geometry that later steps can use without touching the stored feature.
            Dim pFeature As IFeature = fclass.GetFeature(pntOID)
            Dim pPoint As IPoint = pFeature.ShapeCopy

            ' The target layer definitions are read only to find which fields hold latitude and
            ' longitude; when the node is missing, this is noted in htParams and the coordinates
            ' are simply not copied.
            pXmlNode = applProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, EnumToolNames.GlobalPointDelineation.ToString, ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']")

            If (ApConfigBasic.WebDebug And EnumDebugLevel.Basic) = EnumDebugLevel.Basic Then
                ApConfig.Write2Log("pXmlNodeTarget is nothing=" & (pXmlNode Is Nothing) & "(pMap is Nothing)=" & (pMap Is Nothing), True, ticks)
            End If

            Dim pTargetLayers As ApLayers
            If pXmlNode IsNot Nothing Then
                pTargetLayers = ApConfigWork.apProgMgr.GetApLayers(pXmlNode, "TagName")
                If (ApConfigBasic.WebDebug And EnumDebugLevel.Basic) = EnumDebugLevel.Basic Then
                    ApConfig.Write2Log("(pMap is Nothing)=" & (pMap Is Nothing), True, ticks)
                End If
            Else
                ApConfigBasic.HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined")
            End If

            Dim pLatField As ApField
            Dim pLonField As ApField
            If Not pTargetLayers Is Nothing Then

                Dim pApLayer As ApLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershedPoint")

                pLatField = pApLayer.Fields.GetApFieldByTagName("Latitude")
                pLonField = pApLayer.Fields.GetApFieldByTagName("Longitude")

                ' Both configured fields must exist on the feature (FindField returns -1
                ' otherwise); the values are copied as strings into LAT and LON.
                If Not pLatField Is Nothing And Not pLonField Is Nothing Then

                    Dim idxLat As Integer = pFeature.Fields.FindField(pLatField.Name)
                    Dim idxLon As Integer = pFeature.Fields.FindField(pLonField.Name)
                    If idxLat > -1 And idxLon > -1 Then

                        Dim strLat As String = "" & pFeature.Value(idxLat)
                        Dim strLon As String = "" & pFeature.Value(idxLon)
                        ApConfigBasic.HashtableAddValue(htParams, "LAT", strLat, True)
                        ApConfigBasic.HashtableAddValue(htParams, "LON", strLon, True)

                    End If
                End If
            End If

            Dim strError As String
            ' The point is located on the linear reference layer. A non-empty strError returns at
            ' once, with whatever that call put in htParams; the Finally block still runs.
            htParams = ArcHydroOp.GetLinearRefCodeAndMeasure(pPoint, pMap, htParams, linearRefLayerName, "GageFlows", strError, messages)

            If strError <> "" Then
                Return htParams
            End If

            ' The ApFields node of WshParams is required before tracing; its absence stops the
            ' routine with ConfigNodeNotFound plus the node name.
            pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']")
            If pXmlNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNCODE.ToString, ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                ApConfigBasic.HashtableAddValue(htParams, EnumApHydroParam.RETURNMSG.ToString, ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), ApHydroConfig.EnumReturns.ConfigNodeNotFound & ",WshParams"))
                ApConfig.Write2Log("PerformNHDTrace: ApFields node not found.", True, -1)
                Exit Try
            End If

            ' doNHDTrace returns the hashtable, in which the traced feature OIDs are stored under
            ' the linear reference layer's name as an Integer array.
            htParams = ArcHydroOp.doNHDTrace(pPoint, pMap, linearRefLayerName, intdir, htParams, ApHydroConfig.EnumToolName.NHDTrace.ToString, pMapNet, strError, messages)

            Dim oidArray() As Integer = CType(ApConfigBasic.HashtableGetValue(htParams, linearRefLayerName), Integer())

            'In this line we are assuming that the network layer has M-values, but may not be
            ApConfigBasic.HashtableAddValue(htParams, "NHDLAYERS", nhdLayerstr, True)

            ApConfigBasic.HashtableAddValue(htParams, "RELATEDLAYERS", relaterdLayers, True)
            ApConfigBasic.HashtableAddValue(htParams, "UPLOADEDLAYER", uploadedLayerstr, True)
            ' The report is built only when the trace produced an OID array; report errors become
            ' warnings in messages and do not fail the trace.
            If Not oidArray Is Nothing Then

                htParams = BuildTraceReport(pMap, nhdLayerstr, intdir, htParams, relaterdLayers, uploadedLayerstr, Nothing, strError, messages)

                If strError <> "" Then
                    If messages IsNot Nothing Then messages.AddWarning(strError)
                    strError = ""
                End If
            End If

        Catch ex As Exception
            ' Exceptions are not rethrown: message and stack trace are stored under the class name
            ' key and logged, and the hashtable is still returned.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace)
            ApConfig.Write2Log("PerformNHDTrace: " & ex.ToString, False, -1)
        Finally
            ' Flags in ds select a timed log entry and a diagnostic message stored in htParams,
            ' both measured from the start ticks.
            If (ds And EnumDSCode.Basic) = EnumDSCode.Basic Then
                ApConfig.Write2Log(_ClassName, True, ticks, True)
            End If
            If (ds And EnumDSCode.Advanced) = EnumDSCode.Advanced Then
                ApConfigBasic.HashtableAddValue(htParams, "ESRI.PRIREFEN.WshpTools.ExtractParams_ds:", ApConfigBasic.GetDSMsg(ticks))
            End If
        End Try
        ' The hashtable returned may be the one handed back by the ArcHydroOp and report calls,
        ' not the original argument.
        Return htParams
    End Function

#End Region
End Class
