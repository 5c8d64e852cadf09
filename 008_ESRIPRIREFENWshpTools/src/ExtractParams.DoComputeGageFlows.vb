' Computes or recomputes gage flows for each global watershed polygon, runs a network trace for
' each batch point, and serializes one station's parameters to XML. Each public entry point
' follows the same path: it resolves layers by tag from apLayers, refreshes their field indexes,
' and collects feature OIDs from the layer selection (or from the whole class when nothing is
' selected) into a hashtable. It then loads the XML configuration named in htReturn and loops over
' those OIDs. For each one it builds a per-feature parameter hashtable, hands it to a worker
' routine, and stores that table in htReturn under the feature's OID. Failures are gathered as
' text in exMessage instead of being thrown, so htReturn serves as both the input settings and the
' result container.
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

Imports System.Xml
Imports Microsoft.VisualBasic.FileIO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.ComTypes
Imports System.Environment


Partial Public Class ExtractParams

#Region "Compute Gage Flow"
    ''' <summary>
    ''' Programatic method to compute gage flows for each global watershed feature.
    ''' </summary>
    ''' <param name="apLayers">Reference to target svc layers. ApLayers object.</param>
    ''' <param name="m_ConfigNodeName">Value of the selected configuration. String.</param>
    ''' <param name="htReturn">Hashtable used to pass parameters to the function.</param>
    ''' <param name="bUseRegulatedStation">Whether regulated stations are used.</param>
    ''' <param name="debug">Debug flag.</param>
    ''' <param name="trackcancel">GPTrackCancel Object.</param>
    ''' <param name="messages">Geoprocessing messages Object.</param>
    ''' <param name="exMessage">Exception messages.</param>
    ''' <param name="pMap">Reference to IMap in ArcMap (ArcMap only)</param>
    ''' <param name="pMapNet">Reference to IMap that contains the catchment layers (ArcMap only)</param>
    Public Shared Function doComputeGageFlows(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable,
                              ByVal bUseRegulatedStation As Boolean, ByVal debug As Integer,
                              ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages,
                              ByRef exMessage As String,
                              Optional ByVal pMap As IMap = Nothing,
                              Optional ByVal pMapNet As IMap = Nothing) As Hashtable

        ' Starts each iteration as the global watershed's OID and is replaced by the OID of a
        ' non-global polygon with the same DRAINID when one exists.
        Dim intStationOID As Integer
        Dim intWshdOID As Integer

        Dim pFeatWshdLayer As IFeatureLayer
        Dim pFeatWshd_WshdFClass As IFeatureClass
        ' Reused first for the pass over global watersheds and then for the per-watershed polygon
        ' lookups; it is released after each use and again in the outer Finally.
        Dim pFeatWshd_Wshdcursor As IFeatureCursor 'Global feature class cursor
        ' Kept across loop iterations; the previous iteration's cursor is released just before
        ' each new point search and once more in the outer Finally.
        Dim pFeatPoint_Wshdcursor As IFeatureCursor
        Dim intWshdOID_Field As Integer
        Dim pFeature As IFeature 'Current Gloabl Feature
        Dim pWshdAtt_Cursor As IQueryFilter

        Dim strReturnMSG As String

        Try
            ' The tag names must be defined in apLayers; if a lookup yields Nothing, the member
            ' access that follows fails and the outer Catch records it.
            Dim pStremStationLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
            pFeatWshdLayer = CType(pStremStationLayer.pLayer, IFeatureLayer)
            pFeatWshd_WshdFClass = pFeatWshdLayer.FeatureClass

            ' Refreshing the field indexes against this feature class first means the .index read
            ' next gives the field's position in this class.
            pStremStationLayer.Fields.UpdateFieldsIndex(pFeatWshd_WshdFClass)
            ' Position of the field tagged WSHDID on the watershed polygons; its value is what
            ' links a global watershed to its DRAINID polygons and its point.
            Dim OIDfield_Stationz As Integer = pStremStationLayer.Fields.GetApFieldByTagName("WSHDID").index

            Dim pApHydroPointLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershedPoint")
            Dim pFeatPoint_Wshd_WshdFClass As IFeatureClass = CType(pApHydroPointLayer.pLayer, IFeatureLayer).FeatureClass
            pApHydroPointLayer.Fields.UpdateFieldsIndex(pFeatPoint_Wshd_WshdFClass)
            Dim OIDfield_Station As Integer = pApHydroPointLayer.Fields.GetApFieldByTagName("WSHDID").index
            Dim PointFeature As IFeature


            ' The selection sets the scope. An empty selection searches the whole class, otherwise
            ' only the selected features are searched, and in both cases only rows with
            ' GLOBALWSHD=1 are returned.
            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(pFeatWshdLayer, IFeatureSelection).SelectionSet
            Dim iSelectionCount As Integer = pSelectionSet.Count
            Dim pWshd_WshdAttributes As IQueryFilter = New QueryFilter
            pWshd_WshdAttributes.WhereClause = "GLOBALWSHD=1"
            If iSelectionCount = 0 Then
                pFeatWshd_Wshdcursor = pFeatWshd_WshdFClass.Search(pWshd_WshdAttributes, False)
            Else
                pSelectionSet.Refresh()
                pSelectionSet.Search(pWshd_WshdAttributes, False, pFeatWshd_Wshdcursor)
            End If

            ' The first feature is fetched here; the While loop below consumes the rest of the
            ' cursor after the configuration has been read.
            pFeature = pFeatWshd_Wshdcursor.NextFeature

            ''=========================================================================================
            '' get config file path
            ''=========================================================================================
            If htReturn Is Nothing Then htReturn = New Hashtable
            ' An empty XMLCONFIG leaves the existing ApConfig state as it is, and m_ConfigNodeName
            ' is applied only when no node name is set yet, so it never overrides an earlier
            ' choice.
            Dim strXMLConfig As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG")
            If strXMLConfig <> "" Then
                ApConfig.initConfig(strXMLConfig)
            End If
            If ApConfig.ConfigNodeName = "" Then ApConfig.ConfigNodeName = m_ConfigNodeName

            ' These three settings are read once from htReturn and copied into every per-watershed
            ' table built in the loop.
            Dim strTargetLocation As String = ApConfigBasic.HashtableGetString(htReturn, ApConfigWork.K_TargetLocation)
            Dim pAPRegionLayers As ApLayers = ApConfigBasic.HashtableGetValue(htReturn, "APREGIONSLAYERS")
            Dim sGeoTransformationArea As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea")

            ' Maps each global watershed OID to its WSHDID value. For example, global OID 12 with
            ' WSHDID 4501 gives 12→4501, which later produces the queries "GLOBALWSHD=0 AND
            ' DRAINID=4501" and "WSHDID=4501".
            Dim ht_Wshd2DRAINID As Hashtable = New Hashtable

            '' get needed watershed info from the feature layer


            While Not (pFeature Is Nothing)
                ' obtain information required for processing

                ApConfigBasic.HashtableAddValue(ht_Wshd2DRAINID, pFeature.OID, pFeature.Value(OIDfield_Stationz))

                ' Advancing the cursor ends the loop once NextFeature returns Nothing; an empty
                ' result leaves ht_Wshd2DRAINID empty.
                pFeature = pFeatWshd_Wshdcursor.NextFeature

            End While

            ' The scan cursor is released before the variable is reused for per-watershed searches
            ' inside the loop.
            If Not pFeatWshd_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatWshd_Wshdcursor)
                pFeatWshd_Wshdcursor = Nothing
            End If

            ' With zero watersheds only a warning is issued; the loop below then does nothing, and
            ' htReturn gains no entries.
            If ht_Wshd2DRAINID.Count = 0 Then
                If Not messages Is Nothing Then
                    messages.AddWarning("There are no valid global watershed features to process.")
                End If
            Else
                If Not messages Is Nothing Then messages.AddMessage("Computing flows for " & ht_Wshd2DRAINID.Count & " global watershed(s).")
            End If

            ' Each watershed runs in its own Try, so a failure is appended to exMessage and the
            ' next watershed is still processed.
            For Each intWshdOID In ht_Wshd2DRAINID.Keys
                Try
                    ' Per-watershed parameter table passed to the worker and then stored whole in
                    ' htReturn; it carries the configuration, target layers and location forward.
                    Dim ht_htslrc As New Hashtable
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "GlobalWatershedPoint", pApHydroPointLayer.Name)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "XMLCONFIG", strXMLConfig)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "TARGETLAYERS", apLayers)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, ApConfigWork.K_TargetLocation, strTargetLocation)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "GeoTransformationArea", sGeoTransformationArea, True)

                    ' Region layers are added only when they were supplied and contain at least
                    ' one key.
                    If Not pAPRegionLayers Is Nothing AndAlso pAPRegionLayers.Keys.Count > 0 Then
                        ApConfigBasic.HashtableAddValue(ht_htslrc, "APREGIONSLAYERS", pAPRegionLayers, True)
                    End If

                    '=========================================================================================
                    ' Find overlapping watershed polygon oid for DrainID
                    '========================================================================================
                    intStationOID = intWshdOID

                    ' If no non-global polygon matches, intStationOID keeps the global watershed's
                    ' own OID.
                    pWshdAtt_Cursor = New QueryFilter
                    ' The DRAINID value is appended unquoted, so the clause assumes a numeric
                    ' DRAINID field.
                    pWshdAtt_Cursor.WhereClause = "GLOBALWSHD=0 AND DRAINID=" & ApConfigBasic.HashtableGetInteger(ht_Wshd2DRAINID, intWshdOID)

                    pFeatWshd_Wshdcursor = pFeatWshd_WshdFClass.Search(pWshdAtt_Cursor, False)

                    ' Only the first matching polygon is used; any further matches are ignored.
                    pFeature = pFeatWshd_Wshdcursor.NextFeature

                    If Not pFeature Is Nothing Then
                        intStationOID = pFeature.OID
                    End If


                    If Not pFeatWshd_Wshdcursor Is Nothing Then
                        ReleaseComObject(pFeatWshd_Wshdcursor)
                        pFeatWshd_Wshdcursor = Nothing
                    End If

                    '=========================================================================================
                    ' Find matching HydroPoint point oid for Watershed DrainID
                    '========================================================================================
                    pWshdAtt_Cursor = New QueryFilter
                    ' Here the point is matched on its WSHDID field, whereas doReComputeGageFlows
                    ' matches points on DRAINID.
                    pWshdAtt_Cursor.WhereClause = "WSHDID=" & ApConfigBasic.HashtableGetInteger(ht_Wshd2DRAINID, intWshdOID)

                    If Not pFeatPoint_Wshdcursor Is Nothing Then
                        ReleaseComObject(pFeatPoint_Wshdcursor)
                        pFeatPoint_Wshdcursor = Nothing
                    End If

                    pFeatPoint_Wshdcursor = pFeatPoint_Wshd_WshdFClass.Search(pWshdAtt_Cursor, False)

                    ' Only the first matching point is used; its OID becomes both the PNTOID entry
                    ' and the first argument of the worker.
                    PointFeature = pFeatPoint_Wshdcursor.NextFeature

                    If Not PointFeature Is Nothing Then
                        intWshdOID_Field = PointFeature.OID
                        ApConfigBasic.HashtableAddValue(ht_htslrc, "PNTOID", intWshdOID_Field)

                        ' The worker receives the point OID, the polygon OID, the global watershed
                        ' OID and the shared parameter table; RETURNMSG is then read back from
                        ' that same table.
                        ComputeGageFlows(intWshdOID_Field, intStationOID, intWshdOID, pMap, ht_htslrc,
                                         bUseRegulatedStation, pMapNet, messages)

                        ' The message read back stays in this local variable; the caller sees it
                        ' only through ht_htslrc, which is stored in htReturn.
                        strReturnMSG = ApConfigBasic.HashtableGetString(ht_htslrc, "RETURNMSG")

                        If strReturnMSG = "" Then
                            strReturnMSG = strReturnMSG
                        Else
                            strReturnMSG = strReturnMSG & vbNewLine & strReturnMSG
                        End If

                        ' Results are keyed by the global watershed's OID (an Integer), alongside
                        ' the string setting keys the caller put into htReturn.
                        ApConfigBasic.HashtableAddValue(htReturn, intWshdOID, ht_htslrc)

                    Else
                        ' When no point matches, no flow is computed and the text names the query,
                        ' for example "Query WSHDID=4501 does not return any point."
                        If exMessage = "" Then
                            exMessage = "Query " & pWshdAtt_Cursor.WhereClause & " does not return any point."
                        Else
                            exMessage = exMessage & vbNewLine & "Query " & pWshdAtt_Cursor.WhereClause & " does not return any point."
                        End If
                    End If

                Catch ex As Exception
                    ' Messages accumulate one per line, so several failing watersheds all stay
                    ' visible to the caller.
                    If exMessage = "" Then
                        exMessage = ex.ToString
                    Else
                        exMessage = exMessage & vbNewLine & ex.ToString
                    End If
                Finally
                    ' The QueryFilter is a COM object and is released at the end of every
                    ' iteration, whether the iteration succeeded or failed.
                    If Not pWshdAtt_Cursor Is Nothing Then
                        ReleaseComObject(pWshdAtt_Cursor)
                        pWshdAtt_Cursor = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            ' A failure outside the per-watershed loop replaces everything already in exMessage;
            ' the Finally block still releases both cursors, and the function returns Nothing.
            exMessage = ex.ToString
            Exit Function
        Finally
            ' Releases any cursor left open when an exception interrupted the loop.
            If Not pFeatWshd_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatWshd_Wshdcursor)
                pFeatWshd_Wshdcursor = Nothing
            End If

            If Not pFeatPoint_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatPoint_Wshdcursor)
                pFeatPoint_Wshdcursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Programatic method to recompute gage flows for each global watershed feature between two stations.
    ''' </summary>
    ''' <param name="apLayers">Reference to target svc layers. ApLayers object.</param>
    ''' <param name="m_ConfigNodeName">Value of the selected configuration. String.</param>
    ''' <param name="htReturn">Hashtable used to pass parameters to the function.</param>
    ''' <param name="upstreamstationid">StationID to recompute from</param>
    ''' <param name="downstreamstationid">StationID to recompute to</param>
    ''' <param name="bUseRegulatedStation">Whether regulated stations are used.</param>
    ''' <param name="debug">Debug flag.</param>
    ''' <param name="trackcancel">GPTrackCancel Object.</param>
    ''' <param name="messages">Geoprocessing messages Object.</param>
    ''' <param name="exMessage">Exception messages.</param>
    ''' <param name="pMap">Reference to IMap in ArcMap (ArcMap only)</param>
    ''' <param name="pMapNet">Reference to IMap that contains the catchment layers (ArcMap only)</param>
    Public Shared Function doReComputeGageFlows(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable, ByVal upstreamstationid As String, ByVal downstreamstationid As String,
                              ByVal bUseRegulatedStation As Boolean, ByVal debug As Integer,
                              ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages,
                              ByRef exMessage As String,
                              Optional ByVal pMap As IMap = Nothing,
                              Optional ByVal pMapNet As IMap = Nothing) As Hashtable

        ' Same roles as in doComputeGageFlows; only the point query and the worker call differ.
        Dim intStationOID As Integer
        Dim intWshdOID As Integer

        Dim pFeatWshdLayer As IFeatureLayer
        Dim pFeatWshd_WshdFClass As IFeatureClass
        Dim pFeatWshd_Wshdcursor As IFeatureCursor 'Global feature class cursor
        Dim pFeatPoint_Wshdcursor As IFeatureCursor
        Dim intWshdOID_Field As Integer
        Dim pFeature As IFeature 'Current Gloabl Feature
        Dim pWshdAtt_Cursor As IQueryFilter

        Dim strReturnMSG As String

        Try
            Dim pStremStationLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
            pFeatWshdLayer = CType(pStremStationLayer.pLayer, IFeatureLayer)
            pFeatWshd_WshdFClass = pFeatWshdLayer.FeatureClass

            pStremStationLayer.Fields.UpdateFieldsIndex(pFeatWshd_WshdFClass)
            ' Index of the WSHDID-tagged field on the watershed polygons, read per global
            ' watershed exactly as in doComputeGageFlows.
            Dim OIDfield_Stationz As Integer = pStremStationLayer.Fields.GetApFieldByTagName("WSHDID").index

            Dim pApHydroPointLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershedPoint")
            Dim pFeatPoint_Wshd_WshdFClass As IFeatureClass = CType(pApHydroPointLayer.pLayer, IFeatureLayer).FeatureClass
            pApHydroPointLayer.Fields.UpdateFieldsIndex(pFeatPoint_Wshd_WshdFClass)
            Dim OIDfield_Station As Integer = pApHydroPointLayer.Fields.GetApFieldByTagName("WSHDID").index
            Dim PointFeature As IFeature


            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(pFeatWshdLayer, IFeatureSelection).SelectionSet
            Dim iSelectionCount As Integer = pSelectionSet.Count
            Dim pWshd_WshdAttributes As IQueryFilter = New QueryFilter
            pWshd_WshdAttributes.WhereClause = "GLOBALWSHD=1"
            ' Scope rule as in doComputeGageFlows: with no selection, every GLOBALWSHD=1 polygon
            ' is processed; otherwise only the selected ones are.
            If iSelectionCount = 0 Then
                pFeatWshd_Wshdcursor = pFeatWshd_WshdFClass.Search(pWshd_WshdAttributes, False)
            Else
                pSelectionSet.Refresh()
                pSelectionSet.Search(pWshd_WshdAttributes, False, pFeatWshd_Wshdcursor)
            End If

            pFeature = pFeatWshd_Wshdcursor.NextFeature

            ''=========================================================================================
            '' get config file path
            ''=========================================================================================
            If htReturn Is Nothing Then htReturn = New Hashtable
            ' Configuration handling matches doComputeGageFlows; m_ConfigNodeName is applied only
            ' when ApConfig has no node name yet.
            Dim strXMLConfig As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG")
            If strXMLConfig <> "" Then
                ApConfig.initConfig(strXMLConfig)
            End If
            If ApConfig.ConfigNodeName = "" Then ApConfig.ConfigNodeName = m_ConfigNodeName

            Dim strTargetLocation As String = ApConfigBasic.HashtableGetString(htReturn, ApConfigWork.K_TargetLocation)
            Dim pAPRegionLayers As ApLayers = ApConfigBasic.HashtableGetValue(htReturn, "APREGIONSLAYERS")
            Dim sGeoTransformationArea As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea")

            ' Global watershed OID → WSHDID value, used below both for the polygon lookup and for
            ' the point lookup.
            Dim ht_Wshd2DRAINID As Hashtable = New Hashtable

            '' get needed watershed info from the feature layer


            While Not (pFeature Is Nothing)
                ' obtain information required for processing

                ApConfigBasic.HashtableAddValue(ht_Wshd2DRAINID, pFeature.OID, pFeature.Value(OIDfield_Stationz))

                pFeature = pFeatWshd_Wshdcursor.NextFeature

            End While

            If Not pFeatWshd_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatWshd_Wshdcursor)
                pFeatWshd_Wshdcursor = Nothing
            End If

            ' An empty map produces only a warning, and the loop that follows makes no worker
            ' calls.
            If ht_Wshd2DRAINID.Count = 0 Then
                If Not messages Is Nothing Then
                    messages.AddWarning("There are no valid global watershed features to process.")
                End If
            Else
                If Not messages Is Nothing Then messages.AddMessage("Computing flows for " & ht_Wshd2DRAINID.Count & " global watershed(s).")
            End If

            ' Per-watershed Try blocks keep one failure from stopping the remaining watersheds.
            For Each intWshdOID In ht_Wshd2DRAINID.Keys
                Try
                    Dim ht_htslrc As New Hashtable
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "GlobalWatershedPoint", pApHydroPointLayer.Name)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "XMLCONFIG", strXMLConfig)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "TARGETLAYERS", apLayers)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, ApConfigWork.K_TargetLocation, strTargetLocation)
                    ApConfigBasic.HashtableAddValue(ht_htslrc, "GeoTransformationArea", sGeoTransformationArea, True)

                    If Not pAPRegionLayers Is Nothing AndAlso pAPRegionLayers.Keys.Count > 0 Then
                        ApConfigBasic.HashtableAddValue(ht_htslrc, "APREGIONSLAYERS", pAPRegionLayers, True)
                    End If

                    '=========================================================================================
                    ' Find overlapping watershed polygon oid for DrainID
                    '========================================================================================
                    intStationOID = intWshdOID

                    pWshdAtt_Cursor = New QueryFilter
                    pWshdAtt_Cursor.WhereClause = "GLOBALWSHD=0 AND DRAINID=" & ApConfigBasic.HashtableGetInteger(ht_Wshd2DRAINID, intWshdOID)

                    pFeatWshd_Wshdcursor = pFeatWshd_WshdFClass.Search(pWshdAtt_Cursor, False)

                    pFeature = pFeatWshd_Wshdcursor.NextFeature

                    If Not pFeature Is Nothing Then
                        intStationOID = pFeature.OID
                    End If


                    If Not pFeatWshd_Wshdcursor Is Nothing Then
                        ReleaseComObject(pFeatWshd_Wshdcursor)
                        pFeatWshd_Wshdcursor = Nothing
                    End If

                    '=========================================================================================
                    ' Find matching HydroPoint point oid for Watershed DrainID
                    '========================================================================================
                    pWshdAtt_Cursor = New QueryFilter
                    ' Unlike doComputeGageFlows, the point is found by its DRAINID field, compared
                    ' with the watershed's WSHDID value.
                    pWshdAtt_Cursor.WhereClause = "DRAINID=" & ApConfigBasic.HashtableGetInteger(ht_Wshd2DRAINID, intWshdOID)

                    If Not pFeatPoint_Wshdcursor Is Nothing Then
                        ReleaseComObject(pFeatPoint_Wshdcursor)
                        pFeatPoint_Wshdcursor = Nothing
                    End If

                    pFeatPoint_Wshdcursor = pFeatPoint_Wshd_WshdFClass.Search(pWshdAtt_Cursor, False)

                    ' Only the first point returned is used.
                    PointFeature = pFeatPoint_Wshdcursor.NextFeature

                    If Not PointFeature Is Nothing Then
                        intWshdOID_Field = PointFeature.OID
                        ApConfigBasic.HashtableAddValue(ht_htslrc, "PNTOID", intWshdOID_Field)

                        ' The two station IDs are passed through as strings without being checked
                        ' here; the worker receives them alongside the same OIDs and parameter
                        ' table as ComputeGageFlows.
                        RecomputeGageFlows(intWshdOID_Field,
                                         intStationOID,
                                         intWshdOID, pMap,
                                         ht_htslrc,
                                         upstreamstationid,
                                         downstreamstationid,
                                         bUseRegulatedStation,
                                         pMapNet,
                                         messages)

                        strReturnMSG = ApConfigBasic.HashtableGetString(ht_htslrc, "RETURNMSG")

                        If strReturnMSG = "" Then
                            strReturnMSG = strReturnMSG
                        Else
                            strReturnMSG = strReturnMSG & vbNewLine & strReturnMSG
                        End If

                        ' The per-watershed table, including anything the worker added to it,
                        ' becomes the result entry for that global watershed OID.
                        ApConfigBasic.HashtableAddValue(htReturn, intWshdOID, ht_htslrc)

                    Else
                        ' A missing point is reported with the exact where clause, for example
                        ' "Query DRAINID=4501 does not return any point."
                        If exMessage = "" Then
                            exMessage = "Query " & pWshdAtt_Cursor.WhereClause & " does not return any point."
                        Else
                            exMessage = exMessage & vbNewLine & "Query " & pWshdAtt_Cursor.WhereClause & " does not return any point."
                        End If
                    End If

                Catch ex As Exception
                    If exMessage = "" Then
                        exMessage = ex.ToString
                    Else
                        exMessage = exMessage & vbNewLine & ex.ToString
                    End If
                Finally
                    If Not pWshdAtt_Cursor Is Nothing Then
                        ReleaseComObject(pWshdAtt_Cursor)
                        pWshdAtt_Cursor = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            ' An outer failure overwrites exMessage and exits; the Finally block still releases
            ' both cursors.
            exMessage = ex.ToString
            Exit Function
        Finally
            If Not pFeatWshd_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatWshd_Wshdcursor)
                pFeatWshd_Wshdcursor = Nothing
            End If

            If Not pFeatPoint_Wshdcursor Is Nothing Then
                ReleaseComObject(pFeatPoint_Wshdcursor)
                pFeatPoint_Wshdcursor = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Create Network Trace for Watershed Delineation"
    ''' <summary>
    ''' Programatic method to perform a network trace for each batch point feature.
    ''' </summary>
    ''' <param name="apLayers">Reference to target svc layers. ApLayers object.</param>
    ''' <param name="m_ConfigNodeName">Value of the selected configuration. String.</param>
    ''' <param name="htReturn">Hashtable used to pass parameters to the function.</param>
    ''' <param name="intdir">Trace direction.</param>
    ''' <param name="debug">Debug flag.</param>
    ''' <param name="trackcancel">GPTrackCancel Object.</param>
    ''' <param name="messages">Geoprocessing messages Object.</param>
    ''' <param name="exMessage">Exception messages.</param>
    ''' <param name="pMap">Reference to IMap in ArcMap (ArcMap only)</param>
    ''' <param name="pMapNet">Reference to IMap that contains the catchment layers (ArcMap only)</param>
    Public Shared Function doStreamstatsNHDTrace(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable,
                              ByVal intdir As Integer, ByVal reportLayers As String, ByVal debug As Integer,
                              ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages,
                              ByRef exMessage As String, Optional ByVal pMap As IMap = Nothing, Optional ByVal pMapNet As IMap = Nothing) As Hashtable

        ' Each value is the OID of a batch point, taken from the map keys in the loop below.
        Dim intBatchPointOID As Integer

        Dim pFeatBatchPoint_FClass As IFeatureClass
        Dim pFeatBatchPoint_FCursor As IFeatureCursor 'Batch point feature class cursor
        Dim pstrNetworkclassname As String

        Dim pBatchPoint_Filter As IQueryFilter
        Dim strReturnMSG As String


        Try
            Dim pBatchPointLayer As ApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pFeatLayer As IFeatureLayer = CType(pBatchPointLayer.pLayer, IFeatureLayer)
            pFeatBatchPoint_FClass = pFeatLayer.FeatureClass

            pBatchPointLayer.Fields.UpdateFieldsIndex(pFeatBatchPoint_FClass)
            ' Position of the DRAINID-tagged field on the batch points; its value is stored per
            ' point but only the OIDs drive the loop.
            Dim OIDfield_Station As Integer = pBatchPointLayer.Fields.GetApFieldByTagName("DRAINID").index

            Dim pFeature As IFeature
            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(pFeatLayer, IFeatureSelection).SelectionSet
            ' There is no attribute filter here: all batch points are traced when none are
            ' selected, otherwise only the selected ones are.
            If pSelectionSet.Count = 0 Then
                pFeatBatchPoint_FCursor = pFeatBatchPoint_FClass.Search(Nothing, False)
            Else
                pSelectionSet.Refresh()
                pSelectionSet.Search(Nothing, False, pFeatBatchPoint_FCursor)
            End If

            pFeature = pFeatBatchPoint_FCursor.NextFeature

            ''=========================================================================================
            '' get config file path
            ''=========================================================================================
            If htReturn Is Nothing Then htReturn = New Hashtable
            ' Configuration handling matches the gage flow methods: XMLCONFIG comes from htReturn
            ' and the node name is set only if it is still empty.
            Dim strXMLConfig As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG")
            If strXMLConfig <> "" Then
                ApConfig.initConfig(strXMLConfig)
            End If
            If ApConfig.ConfigNodeName = "" Then ApConfig.ConfigNodeName = m_ConfigNodeName

            Dim sGeoTransformationArea As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea")
            ' The network name is read from htReturn and forwarded unchanged to every per-point
            ' table.
            pstrNetworkclassname = ApConfigBasic.HashtableGetString(htReturn, "NetworkName")

            ' Batch point OID → DRAINID value; an empty map only triggers the warning below.
            Dim ht_BatchPointLayer2DRAINID As Hashtable = New Hashtable

            '' get needed batch point info from the feature layer

            While Not (pFeature Is Nothing)
                ' obtain information required for processing

                ApConfigBasic.HashtableAddValue(ht_BatchPointLayer2DRAINID, pFeature.OID, pFeature.Value(OIDfield_Station))


                pFeature = pFeatBatchPoint_FCursor.NextFeature

            End While

            ' The scan cursor is released before tracing starts, so no cursor stays open during
            ' the traces.
            If Not pFeatBatchPoint_FCursor Is Nothing Then
                ReleaseComObject(pFeatBatchPoint_FCursor)
                pFeatBatchPoint_FCursor = Nothing
            End If

            If ht_BatchPointLayer2DRAINID.Count = 0 Then
                If Not messages Is Nothing Then
                    messages.AddWarning("There are no valid watershed point features to process.")
                End If
            Else
                If Not messages Is Nothing Then messages.AddMessage("Performing traces for " & ht_BatchPointLayer2DRAINID.Count & " point(s).")
            End If

            ' Each point is traced inside its own Try, so one failed trace is logged and the rest
            ' still run.
            For Each intBatchPointOID In ht_BatchPointLayer2DRAINID.Keys
                Try
                    Dim ht_BatchPointLayer As New Hashtable
                    ' The key is named GlobalWatershedPoint but holds the batch point layer's
                    ' name, giving the worker the same key it reads for gage flows.
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "GlobalWatershedPoint", pBatchPointLayer.Name)
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "XMLCONFIG", strXMLConfig)
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "TARGETLAYERS", apLayers)
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "GeoTransformationArea", sGeoTransformationArea, True)
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "NetworkName", pstrNetworkclassname, True)
                    ' PNTOID here is the batch point's own OID, whereas in the gage flow methods
                    ' it is a watershed point's OID.
                    ApConfigBasic.HashtableAddValue(ht_BatchPointLayer, "PNTOID", intBatchPointOID)

                    '=========================================================================================
                    ' create network trace
                    '=========================================================================================
                    PerformNHDTrace(intBatchPointOID, pMap, ht_BatchPointLayer, intdir, reportLayers, pMapNet, messages)

                    strReturnMSG = ApConfigBasic.HashtableGetString(ht_BatchPointLayer, "RETURNMSG")

                    If strReturnMSG = "" Then
                        strReturnMSG = strReturnMSG
                    Else
                        strReturnMSG = strReturnMSG & vbNewLine & strReturnMSG
                    End If


                    ' Each point's table is stored in htReturn under the batch point OID; that
                    ' table is the only place the results appear.
                    ApConfigBasic.HashtableAddValue(htReturn, intBatchPointOID, ht_BatchPointLayer)

                Catch ex As Exception
                    If exMessage = "" Then
                        exMessage = ex.ToString
                    Else
                        exMessage = exMessage & vbNewLine & ex.ToString
                    End If
                Finally
                    If Not pBatchPoint_Filter Is Nothing Then
                        ReleaseComObject(pBatchPoint_Filter)
                        pBatchPoint_Filter = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            ' Unlike the gage flow methods there is no Exit Function, but the result is the same:
            ' Finally runs and Nothing is returned.
            exMessage = ex.ToString
        Finally
            If Not pFeatBatchPoint_FCursor Is Nothing Then
                ReleaseComObject(pFeatBatchPoint_FCursor)
                pFeatBatchPoint_FCursor = Nothing
            End If
        End Try

        ' Results are delivered only through htReturn; the return value is always Nothing.
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Builds an xml string to store the input and output values from a single trace/station
    ''' </summary>
    ''' <param name="htparams">HashTable of parameters</param>
    ''' <param name="sParams">String of the raw input parameters, used to define the order of the parameters for printing</param>
    ''' <returns>Modifies htparams and adds the xml-formatted string value at key "RESULTXMLSTRING"</returns>
    Public Shared Function BuildParamsResultXML(ByRef htparams As Hashtable, ByVal sParams As String, ByVal lOID As Long, ByVal mOID As Long) As Hashtable
        ' The XML is built by plain string concatenation in sB and stored back into htparams
        ' rather than returned as a string.
        Dim sB As String, i As Integer, sX As String, sY As String, strHydroID As String, strOutputStatus As String
        Try
            ' The LAT entry goes into sX and the LON entry into sY, and each is written to the tag
            ' of the same name, so the output keeps latitude and longitude in their own tags.
            sX = CStr(ApConfigBasic.HashtableGetString(htparams, "LAT"))
            sY = CStr(ApConfigBasic.HashtableGetString(htparams, "LON"))
            strHydroID = CStr(ApConfigBasic.HashtableGetString(htparams, "DRAINID"))
            strOutputStatus = CStr(ApConfigBasic.HashtableGetString(htparams, "HASOUTPUT"))
            ' Missing keys are read through HashtableGetString and written into their tags as
            ' returned; the order of the tags is fixed.
            sB = "" ' Print ready xml

            'Wrap the header and the Job ID around inside a tag
            sB = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>" & vbNewLine & "<Streamstats>"
            ' lOID and mOID come from the caller and are written as decimal text in the OID and
            ' MOID elements.
            sB &= vbNewLine & "<OID>" & CStr(lOID) & "</OID>"
            sB &= vbNewLine & "<MOID>" & CStr(mOID) & "</MOID>"
            sB &= vbNewLine & "<HYDROID>" & strHydroID & "</HYDROID>"
            sB &= vbNewLine & "<HASOUTPUT>" & strOutputStatus & "</HASOUTPUT>"

            'Our input loc lat and long
            sB &= vbNewLine & "<LAT>" & sX & "</LAT>"
            sB &= vbNewLine & "<LON>" & sY & "</LON>"

            ' The PARAMETERS block keeps the order of the names in sParams rather than the
            ' hashtable's unordered key order.
            sB &= vbNewLine & "<PARAMETERS>"

            'loop through the parameters and get the values from the original string, appending the original order
            Dim sA() As String : sA = Nothing
            ' StringParser splits sParams on commas into sA and returns the count. For example,
            ' "DRNAREA,PRECIP" gives a count of 2, so i runs 0..1 and two PARAMETER elements are
            ' written, each value looked up under its own name.
            For i = 0 To CStr(ApConfigWork.apProgMgr.pUtilsSup.StringParser(sParams, ",", sA)) - 1
                sB = sB & vbNewLine & "<PARAMETER name= " & Chr(34) & sA(i) & Chr(34) & " value=" & Chr(34) & ApConfigBasic.HashtableGetValue(htparams, sA(i)) & Chr(34) & "/>"
            Next
            sB &= vbNewLine & "</PARAMETERS>"

            sB &= vbNewLine & "</Streamstats>"

            ' The finished XML is added under RESULTXMLSTRING in the same table the caller passed
            ' ByRef.
            ApConfigBasic.HashtableAddValue(htparams, "RESULTXMLSTRING", sB)
        Catch ex As Exception
        End Try

        ' If any step throws, the empty Catch means no RESULTXMLSTRING is added and htparams comes
        ' back as it was.
        Return htparams
    End Function

End Class
