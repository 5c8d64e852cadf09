' Runs StreamStats NHD network traces that start either from a clicked map point or from a
' watershed point feature found by object ID. Each entry point passes one Hashtable through a
' fixed chain of steps: find the linear reference code and measure, run doNHDTrace, then build the
' trace report. Each step gets the table the previous step returned, so later steps see what
' earlier ones added, such as LinearRefLayer. The OID paths find the watershed point layer by
' display name and then by dataset name; if it is missing they write RETURNCODE and RETURNMSG and
' stop. Exceptions are logged, not rethrown.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

#Region "Call ArcHydro GPTools through python script"

#Region "Streamstats NHD tracing related"

    ''' <summary>
    ''' Run NHD Trace from user defined click point location
    ''' </summary>
    ''' <param name="pPoint"></param>
    ''' <param name="pMap"></param>
    ''' <param name="sLayers"></param>
    ''' <param name="intDir"></param>
    ''' <param name="htParams"></param>
    ''' <param name="sRelatedLayers"></param>
    ''' <param name="sUploadedLayer"></param>
    ''' <param name="pMapNet"></param>
    ''' <param name="debug"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="messages"></param>
    ''' <param name="exMessage"></param>
    ''' <returns></returns>
    Public Shared Function doStreamstatsNHDTrace( _
            ByVal pPoint As IPoint, _
            ByVal pMap As IMap, _
            ByVal sLayers As String, _
            ByVal intDir As Integer, _
            ByVal htParams As Hashtable, _
            Optional ByVal sRelatedLayers As String = "", _
            Optional ByVal sUploadedLayer As String = "", _
            Optional ByVal pMapNet As IMap = Nothing, _
            Optional ByVal debug As Integer = 0, _
            Optional ByRef trackcancel As ITrackCancel = Nothing, _
            Optional ByRef messages As IGPMessages = Nothing, _
            Optional ByRef exMessage As String = "") As Hashtable
        ' Start time in ticks for the timing entries written in Finally; 10000000 is the number of
        ' .NET ticks in one second, which matches the "s" unit passed to GetDSMsg.
        Dim dsStart As Long = Date.Now.Ticks
        ' Bit flags: bit 1 writes a timing line to the log and bit 8 adds an "ArcHydroOp_ds:"
        ' entry to htParams. With the value 0, neither Finally branch runs.
        Dim ApDebug As Integer = 0
        Const _Source As String = _ClassName & ".doStreamStatsNHDTraceFromPoint"
        Try
            ' The order matters: the click point's code and measure are found first, then the
            ' trace runs, then the report is built. Each call is given the table the previous call
            ' returned.
            htParams = ArcHydroOp.GetLinearRefCodeAndMeasure(pPoint, pMap, htParams, "", "NHDTrace", "", Nothing)
            htParams = ArcHydroOp.doNHDTrace(pPoint, pMap, sLayers, intDir, htParams, "NHDTrace", pMapNet, exMessage, messages)
            htParams = ArcHydroOp.BuildTraceReport(pMap, sLayers, intDir, htParams, sRelatedLayers, sUploadedLayer, Nothing)
        Catch ex As Exception
            ' On failure the message and stack trace are stored under the class name key.
            ' exMessage is passed back ByRef, and the caller still gets the table as it stood
            ' after the last step that finished.
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            exMessage = ex.Message
            ApConfig.Write2Log("doStreamstatsNHDTrace: " & ex.Message, False, -1L, True, "", Nothing)
        Finally
            If (ApDebug And 1) = 1 Then
                ApConfig.Write2Log(_ClassName, True, dsStart, True, "", Nothing)
            End If
            If (ApDebug And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(dsStart, -1L, 10000000L, "0.00", "s"), False)
            End If
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Run NHD Trace from a watershed point feature
    ''' </summary>
    ''' <param name="pntOID"></param>
    ''' <param name="pMap"></param>
    ''' <param name="sLayers"></param>
    ''' <param name="intDir"></param>
    ''' <param name="htParams"></param>
    ''' <param name="sRelatedLayers"></param>
    ''' <param name="pMapNet"></param>
    ''' <returns></returns>
    Public Function doNHDTraceFromOID( _
        ByVal pntOID As Long, _
        ByVal pMap As IMap, _
        ByVal sLayers As String, _
        ByVal intDir As Integer, _
        ByVal htParams As Hashtable, _
        Optional ByVal sRelatedLayers As String = "", _
        Optional ByVal pMapNet As IMap = Nothing) As Hashtable

        Dim ApDebug As Integer
        Dim dsStart As Long = Date.Now.Ticks
        Try
            Try
                ' Debug flags come from the caller's "ApDebug" entry. Any exception during the
                ' lookup or the CInt conversion falls back to ApConfigBasic.WebDebug.
                ApDebug = CInt(ApConfigBasic.HashtableGetValue(htParams, "ApDebug", Nothing, True))
            Catch ex As Exception
                ApDebug = ApConfigBasic.WebDebug
            End Try

            Dim GlobalWatershedPointLayerName As String = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")
            ' An empty or missing "GlobalWatershedPoint" entry falls back to the layer name
            ' "GlobalWatershedPoint".
            If GlobalWatershedPointLayerName = "" Then GlobalWatershedPointLayerName = "GlobalWatershedPoint"
            Dim pProgworkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim pLayer As IFeatureLayer
            ' Searches by display name first (False) and only then by dataset name. This lets a
            ' layer that was renamed in the map still be found.
            pLayer = pProgworkMgr.pUtils.GetpLayerByName(pMap, GlobalWatershedPointLayerName, False)
            If pLayer Is Nothing Then
                pLayer = pProgworkMgr.pUtils.GetpLayerByDatasetName(pMap, GlobalWatershedPointLayerName, "")
            End If
            ' The layer counts only if it exists and is Valid, which means its data source could
            ' be opened. Otherwise GetFeature below could not be used.
            Dim bLayerExists As Boolean
            bLayerExists = True
            If pLayer Is Nothing Then
                bLayerExists = False
            ElseIf pLayer.Valid = False Then
                bLayerExists = False
            End If

            If bLayerExists = False Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1L, True, "", Nothing)
                ' Exit Try jumps straight to Finally, so the caller gets htParams with RETURNCODE
                ' set to LayerNotFound and no trace results.
                Exit Try
            End If

            ' An OID that is not in the class makes GetFeature throw, and the outer Catch handles
            ' it. ShapeCopy gives the trace its own geometry, so the stored feature is never
            ' changed.
            Dim pWsPoint As IPoint = pLayer.FeatureClass.GetFeature(pntOID).ShapeCopy

            Dim sNetworkTagname As String = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            ' The network tag comes from the caller's "NetworkName" entry first, then from the
            ' NHDNetwork parameter of the NHDTrace function in the configuration.
            If sNetworkTagname = "" Then
                sNetworkTagname = ApConfigWork.apProgMgr.GetFunctionParam(pProgworkMgr.ConfigNodeName, "NHDTrace", "NHDNetwork", "", "")
            End If
            If sNetworkTagname = "" Then
                s = "The name of the network to trace is not defined in the configuration XML."
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", s, True)
                ApConfig.Write2Log(s, False, -1L, True, "", Nothing)
                Exit Try
            End If

            ' Picks the layers node whose TagName attribute equals the network tag. For example,
            ' tag "NHD" builds the path K_LayersNode[@TagName='NHD'].
            Dim xNetworkLayersNode As System.Xml.XmlNode = pProgworkMgr.GetFunctionParamNode(pProgworkMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkTagname & "']", "", "")
            If xNetworkLayersNode Is Nothing Then
                s = "NetworkLayers node defining the configuration for the network " & sNetworkTagname & " is not found in the XML."
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", s, False)
                Exit Try
            End If

            Dim pLinearRefLayer As ApLayer = ApConfigWork.apProgMgr.GetApLayers(xNetworkLayersNode, "TagName").GetApLayerByTagName("LinearRefLayer")
            ' The ApLayer object itself is stored for later steps. If the network defines no
            ' LinearRefLayer, Nothing is stored.
            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pLinearRefLayer, False)
            ' A caller that passes no layer list traces on the linear reference layer's name.
            ' sLayers is left unchanged when that layer is not configured.
            If sLayers = "" Then If Not pLinearRefLayer Is Nothing Then sLayers = pLinearRefLayer.Name

            htParams = ArcHydroOp.doNHDTrace(pWsPoint, pMap, sLayers, intDir, htParams, pMapNet, Nothing, "", Nothing)

        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doNHDTraceFromOID: " & ex.ToString, False, -1L, True, "", Nothing)
        Finally
            If (ApDebug And 1) = 1 Then
                ApConfig.Write2Log(_ClassName, True, dsStart, True, "", Nothing)
            End If
            If (ApDebug And 8) = 8 Then
                HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(dsStart, -1L, 10000000L, "0.00", "s"), False)
            End If
            ' Forces a garbage collection on every exit path, including the early Exit Try returns
            ' and the error returns.
            GC.Collect()
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Run NHD Trace from a watershed point feature
    ''' </summary>
    ''' <param name="pntOID"></param>
    ''' <param name="pMap"></param>
    ''' <param name="sLayers"></param>
    ''' <param name="intDir"></param>
    ''' <param name="htParams"></param>
    ''' <param name="sRelatedLayers"></param>
    ''' <param name="pMapNet"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Condensed on 08/30/2018
    ''' </remarks>
    Public Function doStreamstatsNHDTraceFromOID( _
        ByVal pntOID As Long, _
        ByVal pMap As IMap, _
        ByVal sLayers As String, _
        ByVal intDir As Integer, _
        ByVal htParams As Hashtable, _
        Optional ByVal sRelatedLayers As String = "", _
        Optional ByVal sUploadedLayer As String = "", _
        Optional ByVal pMapNet As IMap = Nothing) As Hashtable

        Dim ApDebug As Long
        Dim dsStart As Long = Date.Now.Ticks
        Const _Source As String = _ClassName & ".doStreamStatsNHDTraceFromOID"
        Try

            ' The same three-step order as doStreamstatsNHDTrace, but here the start point is the
            ' watershed point feature given by pntOID, not a clicked point.
            htParams = GetLinearRefCodeAndMeasurefromOID(pntOID, pMap, htParams, "")
            htParams = doNHDTraceFromOID(pntOID, pMap, sLayers, intDir, htParams, sRelatedLayers, pMapNet)
            htParams = ArcHydroOp.BuildTraceReport(pMap, sLayers, intDir, htParams, sRelatedLayers, sUploadedLayer, Nothing)

        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, _ClassName, ex.Message & "," & ex.StackTrace, False)
            ApConfig.Write2Log("doNHDTraceFromOID: " & ex.ToString, False, -1L, True, "", Nothing)
        Finally
            ' Long bit flags, tested the same way as in the other entry points: bit 1 logs timing
            ' and bit 8 stores the duration in htParams.
            If (ApDebug And 1L) = 1L Then
                ApConfig.Write2Log(_ClassName, True, dsStart, True, "", Nothing)
            End If
            If (ApDebug And 8L) = 8L Then
                HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(dsStart, -1L, 10000000L, "0.00", "s"), False)
            End If
        End Try
        Return htParams

    End Function

    ''' <summary>
    ''' Get the linear reference code and measure of a watershed point feature
    ''' </summary>
    ''' <param name="pntOID"></param>
    ''' <param name="pMap"></param>
    ''' <param name="htParams"></param>
    ''' <param name="sLinearRefLayer"></param>
    ''' <returns></returns>
    Public Function GetLinearRefCodeAndMeasurefromOID( _
        ByVal pntOID As Long, _
        ByVal pMap As IMap, _
        ByVal htParams As Hashtable, _
        Optional ByVal sLinearRefLayer As String = "") As Hashtable


        Try
            Dim pLayer As IFeatureLayer
            ' Finds the watershed point layer with the same name fallback and validity check as
            ' doNHDTraceFromOID, then passes the feature's point to GetLinearRefCodeAndMeasure.
            Dim GlobalWatershedPointLayerName As String = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")
            If GlobalWatershedPointLayerName = "" Then GlobalWatershedPointLayerName = "GlobalWatershedPoint"
            Dim pProgworkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            pLayer = pProgworkMgr.pUtils.GetpLayerByName(pMap, GlobalWatershedPointLayerName, False)
            If pLayer Is Nothing Then
                pLayer = pProgworkMgr.pUtils.GetpLayerByDatasetName(pMap, GlobalWatershedPointLayerName, "")
            End If
            Dim bLayerExists As Boolean
            bLayerExists = True
            If pLayer Is Nothing Then
                bLayerExists = False
            ElseIf pLayer.Valid = False Then
                bLayerExists = False
            End If

            If bLayerExists = False Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1L, True, "", Nothing)
                Exit Try
            End If

            Dim pWsPoint As IPoint = pLayer.FeatureClass.GetFeature(pntOID).ShapeCopy

            ' The "NHDTrace" function name tells the shared routine which configuration section to
            ' read for its network and layers.
            htParams = ArcHydroOp.GetLinearRefCodeAndMeasure(pWsPoint, pMap, htParams, "", "NHDTrace", "", Nothing)

        Catch ex As Exception
            ' Errors here are only logged. Unlike the trace methods, nothing is added to htParams,
            ' so the caller sees only the missing result entries.
            ApConfig.Write2Log("GetLinearRefCodeAndMeasurefromOID: " & ex.ToString, True, -1L, True, "", Nothing)
        Finally
            GC.Collect()
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Finds the reach code and measure directly: reads the network's LinearRefLayer from the
    ''' configuration, snaps the watershed point to the nearest line within a search tolerance, and
    ''' writes REACHCODE and Measure into htParams.
    ''' </summary>
    Public Function GetLinearRefCodeAndMeasurefromOIDold( _
        ByVal pntOID As Long, _
        ByVal pMap As IMap, _
        ByVal htParams As Hashtable, _
        Optional ByVal sLinearRefLayer As String = "") As Hashtable


        Dim sCode As String
        Dim dMeasure As Double

        Try
            Dim pLayer As IFeatureLayer
            Dim pProgworkMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim GlobalWatershedPointLayerName As String = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")
            Dim bLayerExists As Boolean
            If GlobalWatershedPointLayerName = "" Then GlobalWatershedPointLayerName = "GlobalWatershedPoint"
            pLayer = pProgworkMgr.pUtils.GetpLayerByName(pMap, GlobalWatershedPointLayerName, False) 'flase uses display name
            If pLayer Is Nothing Then
                pLayer = pProgworkMgr.pUtils.GetpLayerByDatasetName(pMap, GlobalWatershedPointLayerName, "")
            End If
            bLayerExists = True
            If pLayer Is Nothing Then
                bLayerExists = False
            ElseIf pLayer.Valid = False Then
                bLayerExists = False
            End If

            If bLayerExists = False Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)
                ApConfig.Write2Log("doNHDTraceFromOID: Watershed Point layer not found.", False, -1L, True, "", Nothing)
                Exit Try
            End If

            Dim pWsPoint As IPoint = pLayer.FeatureClass.GetFeature(pntOID).ShapeCopy

            Dim lpFeature As IPoint = Nothing
            Dim FromMeasure As Double

            Dim SearchTolScale As Double
            Try
                ' The search tolerance comes from the caller's "SearchTolScale" entry. If reading
                ' or converting it throws, 80 is used.
                SearchTolScale = ApConfigBasic.HashtableGetValue(htParams, "SearchTolScale", Nothing, True)
            Catch ex As Exception
                SearchTolScale = 80
            End Try

            ' There is no configuration fallback for the network tag here. An empty entry builds
            ' the path [@TagName=''] and usually ends in ConfigNodeNotFound.
            Dim sNetworkTagname = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
            Dim xNetworkLayersNode As System.Xml.XmlNode = pProgworkMgr.GetFunctionParamNode(pProgworkMgr.ConfigNodeName, "NHDTrace", ApConfigWork.K_LayersNode & "[@TagName='" & sNetworkTagname & "']", "", "")
            If xNetworkLayersNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sNetworkTagname & " not found.", False)
                Exit Try
            End If

            Dim pLinearRefLayer As ApLayer = ApConfigWork.apProgMgr.GetApLayers(xNetworkLayersNode, "TagName").GetApLayerByTagName("LinearRefLayer")

            ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", pLinearRefLayer, False)

            Dim pFeatureClass As IFeatureClass
            Dim CodeFldIdx As Long
            Dim bLinearRefLayer As Boolean
            If Not pLinearRefLayer Is Nothing Then
                Dim pLayer1 As ILayer
                ' The configured layer is searched by its Name first and then by its AliasName.
                ' When the alias matches, the "LinearRefLayerName" entry is written again with the
                ' alias.
                pLayer1 = pProgworkMgr.pUtils.GetpLayerByName(pMap, pLinearRefLayer.Name, False)

                ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pLinearRefLayer.Name, False)
                Dim LinearRefLayerName = pLinearRefLayer.Name
                If pLayer1 Is Nothing Then
                    pLayer1 = pProgworkMgr.pUtils.GetpLayerByName(pMap, pLinearRefLayer.AliasName, False)
                    ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", pLinearRefLayer.AliasName, True)
                    LinearRefLayerName = pLinearRefLayer.Name
                End If

                If Not pLayer1 Is Nothing Then
                    If pLayer1.Valid Then
                        pFeatureClass = CType(pLayer1, IFeatureLayer).FeatureClass
                        ' Maps the configured fields to this feature class's field indexes, so the
                        ' LinearRefCode index below matches the rows that GetLinearReference
                        ' returns.
                        pLinearRefLayer.Fields.UpdateFieldsIndex(pFeatureClass)
                        Dim pLinearRefCodefld = pLinearRefLayer.Fields.GetApFieldByTagName("LinearRefCode")
                        If pLinearRefCodefld IsNot Nothing Then
                            CodeFldIdx = pLinearRefCodefld.index
                            ' The lookup goes ahead only when the layer is found, is Valid and has
                            ' a LinearRefCode field at index zero or higher. Otherwise REACHCODE
                            ' and Measure are never written.
                            If CodeFldIdx > -1 Then bLinearRefLayer = True
                        End If

                    End If
                End If
            End If

            If bLinearRefLayer Then

                'Use the stream line's extent to determine search tolerance
                Dim ToleranceLimit = Double.MaxValue

                ' Only a geographic coordinate system narrows the tolerance: one tenth of the
                ' layer's extent width, capped at 0.08 degrees. For example, a width of 0.5 gives
                ' 0.05, and a width of 2 gives 0.2, which is capped to 0.08. Projected data keeps
                ' Double.MaxValue.
                Dim spatialRef2 As ISpatialReference
                Try
                    Dim dset = CType(pFeatureClass, IGeoDataset)
                    spatialRef2 = dset.SpatialReference
                    If Not spatialRef2 Is Nothing Then
                        If TypeOf spatialRef2 Is IGeographicCoordinateSystem Or TypeOf spatialRef2 Is IGeographicCoordinateSystem2 Then
                            ToleranceLimit = dset.Extent.Width
                            ToleranceLimit = ToleranceLimit / 10

                            If ToleranceLimit > 0.08 Then ToleranceLimit = 0.08
                        End If
                    End If
                Catch ex As Exception
                    'use default
                End Try
                ' The smaller value wins. A SearchTolScale of 80 against a limit of 0.05 becomes
                ' 0.05, while projected data keeps 80.
                SearchTolScale = IIf(SearchTolScale < ToleranceLimit, SearchTolScale, ToleranceLimit)

                ' The point is projected into the line class's spatial reference before the
                ' search, so point and tolerance use the line layer's units.
                pWsPoint = doProjection1(pWsPoint, spatialRef2, pWsPoint.SpatialReference, "", "")
                ' Returns the nearest line feature within the tolerance, and fills FromMeasure and
                ' lpFeature (the located point on that line) through its reference arguments.
                Dim pFeature = ApHydroConfig.GetLinearReference(pWsPoint, pFeatureClass, SearchTolScale, FromMeasure, lpFeature)

                If Not pFeature Is Nothing Then
                    ' The code is read from the configured LinearRefCode field, and the measure is
                    ' the M value of the located point, not of the original watershed point.
                    sCode = pFeature.Value(CodeFldIdx)
                    dMeasure = lpFeature.M
                    ApConfigBasic.HashtableAddValue(htParams, "REACHCODE", sCode, False)
                    ApConfigBasic.HashtableAddValue(htParams, "Measure", dMeasure, False)
                End If

            End If

        Catch ex As Exception
            ApConfig.Write2Log("GetLinearRefCodeAndMeasurefromOID: " & ex.ToString, True, -1L, True, "", Nothing)
        Finally
            GC.Collect()
        End Try
        Return htParams
    End Function

#End Region 'Streamstats NHD tracing related

#End Region 'Call ArcHydro GPTools through python script

End Class
