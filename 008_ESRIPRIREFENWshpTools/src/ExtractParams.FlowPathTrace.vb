' Runs StreamStats batch operations over the points of the BatchPoint layer, using only the
' selected points when any are selected, and writes the resulting lines into the Line3D feature
' class. The flow-path method traces one path per point, optionally bounded by the point's
' watershed polygon. The profile method pairs inlet points with outlet points of the same group
' and stores each merged profile line. ComputeParams resolves the drain ID and latitude/longitude,
' then computes basin parameters and builds the result XML. The 3D-line method builds Line3D lines
' and can then smooth them.
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApUtils
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

    ''' <summary>
    ''' Traces a flow path from each batch point and replaces any Line3D row whose FEATUREID matches
    ''' the point's drain ID. Each point's result table from doFlowPathTrace is added to htReturn
    ''' under the point's OID. Errors on one point are appended to exMessage and the loop moves on
    ''' to the next point.
    ''' </summary>
    Public Shared Function doStreamstatsFlowPathTrace(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal pMap As IMap = Nothing, Optional ByVal pMapNet As IMap = Nothing) As Hashtable
        Dim htRtn As Hashtable
        Dim pFCur As IFeatureCursor = Nothing
        Dim pFtr As IFeature
        Dim pSelSet As ISelectionSet
        Dim pBatchPointsFC As IFeatureClass
        Dim pWatershedFC As IFeatureClass
        Dim pWatershedPolygon As IPolygon
        Dim pWatershedFilter As IQueryFilter
        Dim tBatchPointLayer As IFeatureLayer
        Dim strMsg As String
        Dim cMsg As String
        Dim tApLayer As ApLayer
        Dim idxDrainId As Integer
        Dim idxHydroId As Integer = -1
        Dim pApLayer2 As ApLayer
        Try
            Dim idxFeatureId As Integer
            Dim pLine3DWbd As IFeatureClass
            With apLayers
                ' Every output line goes to Line3D, keyed by its FEATUREID field.
                pLine3DWbd = CType(.GetApLayerByTagName("Line3D").pLayer, IFeatureLayer).FeatureClass
            End With

            idxFeatureId = pLine3DWbd.FindField("FEATUREID")

            tApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            tBatchPointLayer = CType(tApLayer.pLayer, IFeatureLayer)

            pBatchPointsFC = tBatchPointLayer.FeatureClass
            ' Field indexes must be refreshed against this table before GetApFieldByTagName can
            ' return a usable DRAINID index.
            tApLayer.Fields.UpdateFieldsIndex(CType(pBatchPointsFC, ITable))
            idxDrainId = tApLayer.Fields.GetApFieldByTagName("DRAINID").index

            ' The watershed layer is optional. idxHydroId stays -1 when the layer is absent, and
            ' that disables the polygon lookup below.
            pApLayer2 = apLayers.GetApLayerByTagName(WSHPARAMLYR)
            If Not pApLayer2 Is Nothing Then
                pWatershedFC = CType(pApLayer2.pLayer, IFeatureLayer).FeatureClass
                pApLayer2.Fields.UpdateFieldsIndex(CType(pWatershedFC, ITable))
                idxHydroId = pApLayer2.Fields.GetApFieldByTagName("HYDROID").index
            End If

            ' With no selection every batch point is traced. Otherwise only the selected ones are,
            ' read through the refreshed selection set.
            pSelSet = CType(tBatchPointLayer, IFeatureSelection).SelectionSet
            If pSelSet.Count = 0 Then
                pFCur = pBatchPointsFC.Search(Nothing, False)
            Else
                pSelSet.Refresh()
                pSelSet.Search(Nothing, False, pFCur)
            End If

            pFtr = pFCur.NextFeature


            ' htReturn doubles as the input settings bag (XMLCONFIG, GeoTransformationArea,
            ' NetworkName) and as the output keyed by OID, so it is created here if the caller
            ' passed none.
            If htReturn Is Nothing Then htReturn = New Hashtable
            Dim sXmlConfigFile As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG", "")
            If sXmlConfigFile <> "" Then
                ApConfig.initConfig(sXmlConfigFile, False, "Ap", 0, "")
            End If
            ' The caller's node name applies only when no configuration node has been set yet.
            If ApConfig.ConfigNodeName("") = "" Then
                ApConfig.ConfigNodeName("") = m_ConfigNodeName
            End If

            Dim sAreaGeoTransformation As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea", "")
            Dim sNetworkName As String = ApConfigBasic.HashtableGetString(htReturn, "NetworkName", "")

            While Not pFtr Is Nothing
                Try
                    Dim vDrainid As Object = Nothing
                    Dim otRtn As Hashtable
                    pWatershedPolygon = Nothing
                    ' The drain ID falls back to the OID when the DRAINID field is missing or
                    ' holds a non-numeric value. For example, a null DRAINID on OID 37 gives
                    ' FEATUREID=37, and no watershed polygon is looked up.
                    If idxDrainId > -1 Then vDrainid = pFtr.Value(idxDrainId)
                    If Not IsNumeric(vDrainid) Then
                        vDrainid = pFtr.OID
                    Else
                        If idxHydroId > -1 Then
                            pWatershedFilter = New QueryFilter
                            ' With DRAINID 12 the filter is "DRAINID=12". Only the first matching
                            ' watershed is used, and its ShapeCopy keeps the polygon apart from
                            ' the cursor.
                            pWatershedFilter.WhereClause = "DRAINID=" & vDrainid

                            Dim pFCur2 As IFeatureCursor
                            Dim pFtr2 As IFeature
                            pFCur2 = pWatershedFC.Search(pWatershedFilter, False)
                            pFtr2 = pFCur2.NextFeature
                            If Not pFtr2 Is Nothing Then pWatershedPolygon = CType(pFtr2.ShapeCopy, IPolygon)
                            ' The cursor and filter are released as soon as the polygon has been
                            ' read. The Finally below releases the filter only if an exception
                            ' skipped this line.
                            If Not pFCur2 Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur2) : pFCur2 = Nothing
                            If Not pWatershedFilter Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pWatershedFilter) : pWatershedFilter = Nothing
                        End If

                    End If

                    ' A fresh settings table is built per point so one trace's results cannot leak
                    ' into the next.
                    htRtn = New Hashtable
                    ApConfigBasic.HashtableAddValue(htRtn, "GlobalWatershedPoint", tApLayer.Name, False)
                    'Xml Config File
                    ApConfigBasic.HashtableAddValue(htRtn, "XMLCONFIG", sXmlConfigFile, False)
                    ApConfigBasic.HashtableAddValue(htRtn, "TARGETLAYERS", apLayers, False)
                    ApConfigBasic.HashtableAddValue(htRtn, "GeoTransformationArea", sAreaGeoTransformation, True)
                    ApConfigBasic.HashtableAddValue(htRtn, "NetworkName", sNetworkName, True)

                    ' pWatershedPolygon is Nothing whenever no matching watershed was found or the
                    ' layer is absent.
                    otRtn = ArcHydroOp.doFlowPathTrace(CType(pFtr.ShapeCopy, IPoint), pWatershedPolygon, htRtn, messages)
                    Dim pRowFilter As IQueryFilter
                    pRowFilter = New QueryFilter
                    pRowFilter.WhereClause = "FEATUREID=" & vDrainid
                    Try

                        ' The traced path is made Z-aware with every Z set to 0 so it can be
                        ' stored in the 3D Line3D class.
                        Dim pPath As IPolyline = CType(ApConfigBasic.HashtableGetValue(otRtn, "FLOWPATH", Nothing, True), IPolyline)
                        If Not pPath Is Nothing Then
                            Dim pZAware As IZAware
                            Dim pZ As IZ
                            pZAware = pPath
                            pZAware.ZAware = True
                            pZ = pPath
                            pZ.SetConstantZ(0)
                        End If


                        ' Deleting before creating keeps at most one line per drain ID when a
                        ' point is traced again.
                        If pLine3DWbd.FeatureCount(pRowFilter) > 0 Then CType(pLine3DWbd, ITable).DeleteSearchedRows(pRowFilter)

                        Dim pFt4 As IFeature = pLine3DWbd.CreateFeature()
                        pFt4.Value(idxFeatureId) = vDrainid
                        pFt4.Shape = pPath
                        pFt4.Store()
                    Catch ex As Exception
                        ' A failure while writing the line only becomes a warning. The point's
                        ' RETURNMSG and result table are still recorded below.
                        If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
                    End Try


                    cMsg = ApConfigBasic.HashtableGetString(otRtn, "RETURNMSG", "")
                    If strMsg = "" Then
                        strMsg = cMsg
                    Else
                        strMsg &= vbCrLf & cMsg
                    End If

                    ' Results are keyed by the batch point's OID, not by its drain ID.
                    ApConfigBasic.HashtableAddValue(htReturn, pFtr.OID, otRtn, False)
                Catch ex As Exception
                    If exMessage = "" Then
                        exMessage = ex.ToString
                    Else
                        exMessage = exMessage & vbCrLf & ex.ToString
                    End If


                Finally
                    If Not pWatershedFilter Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pWatershedFilter)
                        pWatershedFilter = Nothing
                    End If
                End Try

                pFtr = pFCur.NextFeature
            End While

        Catch ex As Exception
            ' An error outside the per-point loop replaces exMessage rather than appending to it.
            exMessage = ex.ToString
        Finally
            If Not pFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds one profile line for each inlet/outlet pair of batch points and stores it in Line3D.
    ''' Inlets are SRCTYPE=1 points. Each inlet is paired with every SRCTYPE=0 outlet sharing its
    ''' GROUPID. The hashtable returned by each doZProfilePoints call is passed into the next call,
    ''' and the last one is returned.
    ''' </summary>
    Public Shared Function doStreamstatsShowNetworkPathandProfile(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable, ByVal debug As Integer, Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef exMessage As String = "", Optional ByVal pMap As IMap = Nothing, Optional ByVal pMapNet As IMap = Nothing) As Hashtable
        doStreamstatsShowNetworkPathandProfile = htReturn

        Dim pFCur As IFeatureCursor
        Dim pFtr As IFeature
        Dim pBatchPointFC As IFeatureClass

        Dim pfQry2 As IQueryFilter
        Dim pfQry3 As IQueryFilter
        Dim tptStart As IPoint
        Dim tptEnd As IPoint
        Dim tBatchPointLayer As IFeatureLayer
        Dim tApLayer As ApLayer
        Dim pSP As IPolyline
        Dim pFCur8 As IFeatureCursor
        Dim tFtr8 As IFeature
        Dim idxGroupId, idxGroupId2 As Integer
        Dim igroupid As Object
        Dim pFtr4 As IFeature
        Dim pSelSet As ISelectionSet
        Dim numSelected As Integer

        Dim pLine3DWbd As IFeatureClass
        Dim PointCounter1 As Integer = 0
        Dim PointCounter2 As Integer = 0

        Try
            With apLayers
                pLine3DWbd = CType(.GetApLayerByTagName("Line3D").pLayer, IFeatureLayer).FeatureClass
            End With

            idxGroupId = pLine3DWbd.FindField("GROUPID")

            tApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            tBatchPointLayer = CType(tApLayer.pLayer, IFeatureLayer)

            pBatchPointFC = tBatchPointLayer.FeatureClass
            ' GROUPID is optional on the batch layer. Without it no group filter is added, so each
            ' inlet is paired with every outlet.
            idxGroupId2 = pBatchPointFC.Fields.FindField("GROUPID")

            pSelSet = CType(tBatchPointLayer, IFeatureSelection).SelectionSet
            numSelected = pSelSet.Count
            pfQry2 = New QueryFilter
            pfQry2.WhereClause = "SRCTYPE=1"

            ' When points are selected, both inlets and outlets are read from the selection. An
            ' outlet must therefore also be selected to be paired.
            If numSelected = 0 Then
                pFCur = pBatchPointFC.Search(pfQry2, False)
            Else
                pSelSet.Refresh()
                pSelSet.Search(pfQry2, False, pFCur)
            End If

            pFtr = pFCur.NextFeature

            While Not pFtr Is Nothing
                ' The counter includes inlets with empty geometry. It only decides which warning
                ' is raised at the end.
                PointCounter1 += 1
                tptStart = pFtr.ShapeCopy
                ' An empty inlet jumps straight to the cleanup, skipping the outlet search
                ' entirely.
                If tptStart.IsEmpty Then GoTo continue_while1

                pfQry3 = New QueryFilter
                pfQry3.WhereClause = "SRCTYPE=0"
                ' -9999 marks "no group field", which keeps GROUPID from being written on the
                ' output line.
                igroupid = -9999
                If idxGroupId2 > -1 Then
                    igroupid = pFtr.Value(idxGroupId2)
                    If IsDBNull(igroupid) Then
                        ' A null inlet group matches only outlets whose group is also null. For
                        ' example, GROUPID 5 gives "SRCTYPE=0 AND GROUPID=5". A non-numeric,
                        ' non-null value adds no clause at all.
                        pfQry3.WhereClause &= " AND GROUPID IS NULL"
                    ElseIf IsNumeric(igroupid) Then
                        pfQry3.WhereClause &= " AND GROUPID=" & igroupid
                    End If
                End If


                If numSelected = 0 Then
                    pFCur8 = pBatchPointFC.Search(pfQry3, False)
                Else
                    pSelSet.Refresh()
                    pSelSet.Search(pfQry3, False, pFCur8)
                End If

                tFtr8 = pFCur8.NextFeature()
                While Not tFtr8 Is Nothing
                    PointCounter2 += 1
                    tptEnd = tFtr8.ShapeCopy
                    If tptEnd.IsEmpty Then GoTo continue_while2


                    ' The profile is computed between the two points, and the merged line is read
                    ' from the returned table under MERGEDLINE.
                    doStreamstatsShowNetworkPathandProfile = ArcHydroOp.doZProfilePoints(tptStart, tptEnd, m_ConfigNodeName, pMap, True, doStreamstatsShowNetworkPathandProfile, Nothing, debug, trackcancel, messages, exMessage)
                    pSP = ApConfigBasic.HashtableGetValue(doStreamstatsShowNetworkPathandProfile, "MERGEDLINE", Nothing, True)


                    pFtr4 = pLine3DWbd.CreateFeature()
                    ' The group is copied only when it is a real number. Lines from ungrouped or
                    ' null-group inlets are stored with no GROUPID.
                    If Not IsDBNull(igroupid) AndAlso IsNumeric(igroupid) AndAlso igroupid <> -9999 Then
                        pFtr4.Value(idxGroupId) = igroupid
                    End If
                    pFtr4.Shape = pSP
                    pFtr4.Store()

continue_while2:
                    tFtr8 = pFCur8.NextFeature()

                End While

continue_while1:
                ' Reached both after the outlet loop and from an empty inlet. It frees the
                ' per-inlet filter and cursor before the next inlet creates new ones.
                If Not pfQry3 Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pfQry3) : pfQry3 = Nothing
                End If
                If Not pFCur8 Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur8) : pFCur8 = Nothing
                End If
                pFtr = pFCur.NextFeature

            End While

            If Not messages Is Nothing Then
                ' A missing-inlet warning takes precedence. The outlet warning is raised only when
                ' inlets existed but no outlet was ever read for any of them.
                If PointCounter1 = 0 Then
                    messages.AddWarning("There is no input " & tApLayer.Name & " point having SRCTYPE = 1 (Inlet).")
                ElseIf PointCounter2 = 0 Then
                    messages.AddWarning("There is no input " & tApLayer.Name & " point having SRCTYPE = 0 (Outlet).")
                End If
            End If

        Catch ex As Exception
            ' Any failure ends the whole run with a warning and returns whatever result table was
            ' built so far.
            If Not messages Is Nothing Then messages.AddWarning(ex.ToString)

        Finally
            If Not pFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' Computes basin parameters for one point and returns htParams with the result XML built from
    ''' it. When lOID differs from mOID, the watershed-area parameter is computed first, followed by
    ''' the parameters in sParams.
    ''' </summary>
    Public Function ComputeParams(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal lOID As Long, ByVal mOID As Long, ByVal LayerName As String, ByVal sParams As String, _
                                        ByVal htParams As Hashtable) As Hashtable
        Dim tStart As Long = DateTime.Now.Ticks
        Dim iDebug As Integer
        Try
            Try
                ' Bit 1 of ApDebug turns on logging and bit 8 records the elapsed time. A missing
                ' or unreadable value disables both.
                iDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                iDebug = 0
            End Try

            ' The drain ID is looked up from mOID, and sLatLon is filled by ComputeLatLon for the
            ' basin computations below.
            htParams = ArcHydroOp.GetDrainID(pMap, mOID, LayerName, htParams)
            Dim sLatLon As String
            htParams = ArcHydroOp.ComputeLatLon(pMap, htParams, sLatLon)

            If lOID <> mOID Then
                Dim xNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode( _
                        CStr(ApConfig.ConfigNodeName("StreamStats.xml")), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
                ' Without the WshParams field list the method returns early with a LayerNotFound
                ' code and message in htParams, and skips BuildParamsResultXML.
                If xNode Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), CStr(ApHydroConfig.EnumReturns.LayerNotFound) & ",WshParams"), False)
                    ApConfig.Write2Log("ComputeParams: ApFields node not found.", True, -1L, True, "", Nothing)

                    Return htParams
                End If
                Dim tfields As ApFields = ApConfigWork.apProgMgr.GetApFields(xNode)
                Dim wtrShdTagName As String
                Dim pField As ApField
                For Each pField In tfields.Values
                    Dim htField As dCollection = pField.GetAdditionalParams("", ";", "=", False)
                    With pField
                        ' The field whose additional parameters include ISWATERSHEDAREA=1 names
                        ' the watershed area. If several fields match, the last one found wins.
                        If Not htField Is Nothing AndAlso Trim(CStr(htField.GetValueString("ISWATERSHEDAREA", ""))) = "1" Then
                            wtrShdTagName = .TagName
                        End If
                    End With
                Next

                ComputeBasinParams(pMap, lOID, mOID, LayerName, wtrShdTagName, htParams, sLatLon, Nothing, False, "", "", "")
            End If

            ComputeBasinParams(pMap, lOID, mOID, LayerName, sParams, htParams, sLatLon, Nothing, False, "", "", "")

            htParams = BuildParamsResultXML(htParams, sParams, lOID, mOID)
        Catch ex As Exception
            If htParams Is Nothing Then htParams = New Hashtable
            If Not htParams Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "ComputeParams", ex.Message, False)
            End If

        Finally
            ' Ticks are divided by 10000000, so the elapsed time is recorded in seconds with two
            ' decimals.
            If (iDebug And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "ds_ComputeParams", ApConfigBasic.GetDSMsg(tStart, -1L, 10000000L, "0.00", "s"), False)
            End If
            If (iDebug And 1) = 1 Then ApConfig.Write2Log("ComputeParams: ", False, tStart, True, "", Nothing)
        End Try

        Return htParams
    End Function
    ' Names part 004 uses.
    ''' <summary>
    ''' Builds the 3D lines of the StreamStats session (the Line3D layer of apLayers) from the lines
    ''' and the elevation layer, smoothing them when bSmooth. exMessage is empty on success, else
    ''' the reason it failed.
    ''' </summary>
    Public Shared Function doStreamstatsCreate3DLine(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htParams As Hashtable, ByVal iSessionID As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, ByVal bSmooth As Boolean) As String
        Dim sBack As String = ESRI.PRIREFEN.ApHydro.ArcHydroOp.Construct3DLine(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, messages, exMessage)
        ' Smoothing runs only when construction left exMessage empty, and the string returned is
        ' then the one from smoothing.
        If exMessage = "" AndAlso bSmooth Then
            sBack = ESRI.PRIREFEN.ApHydro.ArcHydroOp.Smooth3DLine(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, messages, exMessage)
        End If
        Return sBack
    End Function
End Class
