' Runs the NSS regional regression over watershed polygons and writes the resulting peak flows
' back onto each polygon. DoNssBatch reads its settings from the tool configuration, resolves the
' Watershed and NSSIDRegions layers, the GISParameters table and the NSS database, and then loops
' over the selected (or all) watershed features. For each feature, GetAreaAndParams returns the
' basin parameters and the area falling in each region. Small region slivers are merged into the
' largest region, and GetRegions looks up the region names over the shared OleDb connection.
' CalculatePeakFlow then produces the return-period flows, which are stored in matching Q fields
' and collected into one report message.
Imports ESRI.ArcGIS.Geodatabase

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework
Partial Public Class ExtractParams
    ''' <summary>
    ''' Loop through NSS Regression method to calculate and store the peakflow values at 
    ''' referring Watershed features.
    ''' </summary>
    Public Shared Function DoNssBatch(ByRef capLayers As ApLayers, Optional ByRef exmessage As String = "") As Integer
        ' The default of 0 is also what the caller gets when the user cancels the prompt for an
        ' unselected multi-feature layer, because that path leaves through Exit Function.
        DoNssBatch = 0
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pMouseCursor As ESRI.ArcGIS.Framework.MouseCursor = Nothing
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pSelection As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim aYrs() As Double = Nothing, aPkFlows() As Double = Nothing, aErors() As Double = Nothing, aExtras() As Double = Nothing
        Dim pGISParamTbl As ITable = Nothing
        Dim s As String
        Dim constSQL As String
        Dim iStatus As Integer
        Dim dParams As ApFramework.dCollection
        Dim mpExtractParams As ExtractParams
        Dim pApLayer As ApFramework.ApLayer
        Dim pApFields As ApFields
        Dim pFeatClsWs As ESRI.ArcGIS.Geodatabase.IFeatureClass, pFeatSelWs As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim bFdCalculated As Boolean = False
        Dim pAdoCon As OleDbConnection = Nothing

        Try
            ' The wait cursor is set only when the debug level is 0; the Catch block restores it
            ' only if it was created.
            If ApConfigWork.pApProgMgr.GetProgDebug("", "") = 0 Then
                pMouseCursor = New MouseCursorClass()
                pMouseCursor.SetCursor(2)
            End If
            If ApConfigWork.pApProgMgr Is Nothing = False Then
                pMap = ApConfigWork.pApProgMgr.pMap
                'get the feature layer
                '
                mpExtractParams = New ExtractParams
                s = ApConfigWork.pApProgMgr.GetFunctionParam( _
                    ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                    "NSSParams", "RegionThresholdPct", "", "")
                ' The threshold stays 0 unless RegionThresholdPct is numeric and, once divided by
                ' 100, is below 0.5. For example, "10" gives 0.1, while "60" gives 0.6 and leaves
                ' 0. With a threshold of 0, no region part is ever merged below.
                Dim threshold As Double = 0.0
                If IsNumeric(s) Then
                    s = CDbl(s) / 100.0
                    If s < 0.5 Then threshold = CDbl(s)
                End If
                s = ApConfigWork.pApProgMgr.GetFunctionParam( _
                    ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                    "NSSParams", "NFFPWD", "", "")
                If Trim(s) <> "" Then
                End If
                s = ApConfigWork.pApProgMgr.GetFunctionParam( _
                    ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                    "NSSParams", WSHIGNORENODATA, "", "")
                ' Only an explicit "0" turns the ignore-NoData flag off, so an empty or missing
                ' setting leaves it on.
                mpExtractParams.bIgnoreNoData = IIf(Trim(s) = "0", False, True)
                If ApConfigWork.pApProgMgr.GetProgDebug("", "") = 1 Then
                    ApConfigWork.pApProgMgr.pUtils.ShowMsgBox("pExtractParams.bIgnoreNoData=" & mpExtractParams.bIgnoreNoData & ", s=" & s & ", NSSBatch", "", Nothing, 1)
                End If
                Dim regionIdField As String
                s = ApConfigWork.pApProgMgr.GetFunctionParam( _
                        ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                        "NSSParams", "REGIONIDFIELD", "", "")
                ' An empty setting falls back to the field name REGIONID. The name must exist on
                ' the region layer, or the run stops below with -1.
                If s = "" Then
                    regionIdField = "REGIONID"
                Else
                    regionIdField = s
                End If
                Dim pLayerParamsNode As Xml.XmlNode
                pLayerParamsNode = ApConfigWork.pApProgMgr.GetFunctionParamNode( _
                        ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                        "NSSParams", "ApFields[@TagName='NSSFIELDS']", "", "")
                ' Without the NSSFIELDS field definitions, GetAreaAndParams has nothing to read,
                ' so the run ends before any feature is touched.
                If Not pLayerParamsNode Is Nothing Then
                    pApFields = ApConfigWork.pApProgMgr.GetApFields(pLayerParamsNode)
                Else
                    exmessage = "Parameters not defined in the XML."
                    Return -1
                End If
                pFLayer = capLayers.GetApLayerByTagName("Watershed").pLayer
                pFeatClsWs = pFLayer.FeatureClass
                pFeatSelWs = pFLayer
                'Determine RegionID Field name
                Dim pFeatClsFl As ESRI.ArcGIS.Geodatabase.IFeatureClass
                Dim pRegionFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
                pRegionFLayer = capLayers.GetApLayerByTagName("NSSIDRegions").pLayer
                pFeatClsFl = pRegionFLayer.FeatureClass
                ' FindField returns -1 for a missing field, which is the only case rejected here.
                If pFeatClsFl.Fields.FindField(regionIdField) < 0 Then
                    exmessage = "RegionID Field [" & regionIdField & "] is not found in Region Layer: " & pRegionFLayer.Name & "."
                    Return -1
                End If
                '##########################################################################
                'Get the IfeatureSelection of the Watershed pFeatSelWs.SelectionSet
                'New in ver: 7.6.40
                '##########################################################################
                pSelection = pFeatSelWs.SelectionSet
                Dim cnt As Long = pSelection.Count
                ' With an empty selection, the whole class is processed. More than one feature
                ' needs the user's OK, a single feature runs silently, and an empty class returns
                ' -1.
                If cnt = 0 Then
                    cnt = pFeatClsWs.FeatureCount(Nothing)
                    If cnt > 1 Then
                        If MsgBox("No feature is selected in layer " & pFeatClsWs.AliasName _
                                  & vbCrLf & "The selected parameter(s) will be calculated for each feature.", _
                                  vbOKCancel, "Batch Regression Computation") = vbCancel Then
                            Exit Function
                        Else
                            pFeatCur = pFeatClsWs.Search(Nothing, False)
                        End If
                    ElseIf cnt = 1 Then
                        pFeatCur = pFeatClsWs.Search(Nothing, False)
                    Else
                        exmessage = "No feature exists in layer " & pFeatClsWs.AliasName & "."
                        '>>>write return -1 to release comobject in the finally clause and exit the IF loop.
                        Return -1
                    End If
                Else
                    ' The selection is refreshed before the cursor is opened so that the search
                    ' reflects the layer's current selection.
                    pSelection.Refresh()
                    pSelection.Search(Nothing, False, pFeatCur)
                End If
                '##########################################################################
                'get workspace
                pWorkspace = CType(pFeatClsFl, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                ' This workspace belongs to the region layer, and its path is where GISParameters
                ' is looked for when the layer list does not supply it.
                Dim fPath As String = pWorkspace.PathName
                pApLayer = capLayers.GetApLayerByTagName("GISParameters")
                If pApLayer Is Nothing = False Then pGISParamTbl = pApLayer.pTable
                ' The lookup order is: the GISParameters layer entry, then a table already in the
                ' map at that path, then opening it from the workspace. A newly opened table is
                ' added to the map so later lookups find it.
                If pGISParamTbl Is Nothing Then
                    pGISParamTbl = ApConfigWork.pApProgMgr.pUtils.GetpTable(pMap, "GISParameters", esriDatasetType.esriDTTable, fPath)
                End If
                If pGISParamTbl Is Nothing Then
                    pGISParamTbl = ApConfigWork.pApProgMgr.pUtils.OpenTable(pWorkspace, "GISParameters", "")
                    If Not pGISParamTbl Is Nothing Then
                        CType(pMap, ITableCollection).AddTable(pGISParamTbl)
                    End If
                End If

                Dim nssDbPath As String
                nssDbPath = ApConfigWork.pApProgMgr.GetFunctionParam( _
                        ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
                        "NSSParams", "NSSDatabasePath", "", "")
                ' With no configured path, the database is expected as StreamStatsDb.mdb in the
                ' application folder.
                If nssDbPath = "" Then
                    nssDbPath = IIf(Right(ApConfig.AppPath, 1) = "\", ApConfig.AppPath, ApConfig.AppPath & "\") & "StreamStatsDb.mdb"
                End If
                Dim pNss As New libStreamstatsDB.nssProject
                If pNss Is Nothing = False Then
                    ' Three locations are tried in order: the configured or default path, a fixed
                    ' install location, and the application folder with a differently cased file
                    ' name. nssDbPath is updated to whichever one loaded, because the OleDb
                    ' connection below opens that same file.
                    If TryToLoadNSSDB(pNss, nssDbPath) = False Then
                        s = "C:\Program Files (x86)\ESRI\WaterUtils\ArcHydro\Bin\StreamStatsDb.mdb"
                        If TryToLoadNSSDB(pNss, s) = False Then
                            If TryToLoadNSSDB(pNss, IIf(Right(ApConfig.AppPath, 1) = "\", ApConfig.AppPath, ApConfig.AppPath & "\") & "StreamStatsDB.mdb") = False Then
                                exmessage = "NSS Database not found or read-only in:" & vbCrLf & _
                                            nssDbPath & vbCrLf & " and " & s & "."
                                Return -1
                            Else
                                nssDbPath = IIf(Right(ApConfig.AppPath, 1) = "\", ApConfig.AppPath, ApConfig.AppPath & "\") & "StreamStatsDB.mdb"
                            End If
                        Else
                            nssDbPath = s
                        End If
                    End If
                    ' SuppressMessages is passed to the NSS project before the loop, so the
                    ' per-feature runs are not interrupted by it.
                    pNss.UserMessage("SuppressMessages", MsgBoxStyle.OkOnly, "NSS")
                End If

                Dim pVisibleExtent As ESRI.ArcGIS.Geodatabase.IGeoDataset = pFLayer

                'Make sure the feature class is versioned
                ApConfigWork.pApProgMgr.pUtils.Try2RegisterAsVersioned(pFeatClsWs, True)
                ' From here on, pWorkspace refers to the watershed class's workspace, which the
                ' Finally block releases.
                pWorkspace = CType(pFeatClsWs, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
                Dim ssql As String
                constSQL = "SELECT states.statecode, states.state, regions.name, regions.id From States, Regions WHERE (states.statecode = regions.statecode) and ((regions.id) =272);"
                ' The connection string overwrites the SQL assigned on the previous line. The Jet
                ' 4.0 provider is tried first.
                constSQL = "Provider=Microsoft.Jet.OLEDB.4.0;"
                constSQL = constSQL & "Data Source=" & nssDbPath

                pAdoCon = New OleDbConnection
                pAdoCon.ConnectionString = constSQL
                Try
                    pAdoCon.Open()
                Catch ex As Exception
                    ' If Jet fails to open, the connection is rebuilt with the ACE 12.0 provider.
                    ' Any error is swallowed here because the State check that follows decides the
                    ' outcome.
                    Try
                        constSQL = "Provider=Microsoft.ACE.OLEDB.12.0;"
                        constSQL = constSQL & "Data Source=" & nssDbPath
                        pAdoCon.Dispose()
                        pAdoCon = New OleDbConnection
                        pAdoCon.ConnectionString = constSQL
                        pAdoCon.Open()
                    Catch ex1 As Exception

                    End Try
                End Try
                If pAdoCon.State <> ConnectionState.Open Then
                    exmessage = "Connection to database " & nssDbPath & " failed."
                    Return -1
                End If
                'Loop to compute the NSS Peak Flow values
                Dim pSpFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
                ' The spatial filter is prepared for intersects against the region shape field.
                pFeat = pFeatCur.NextFeature
                pSpFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter

                pSpFilter.GeometryField = pFeatClsFl.ShapeFieldName
                pSpFilter.SpatialRel = _
                    ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                ' stateCode is declared outside the loop, so the state lookup runs only until a
                ' state code has been read, normally for the first feature only.
                Dim regionId As String = "", stateCode As String = "", regionPart As Double = 0.0, areaMainReg As Double
                ' mainRegionId is also declared outside the feature loop. It is reset for each
                ' feature and set from that feature's own region(s).
                Dim mainRegionId As String = "", dMainReg As ApFramework.dCollection, s12 As String = ""
                While Not pFeat Is Nothing
                    ' The flag marks whether any Q field was written, so that Store is called only
                    ' for changed features.
                    bFdCalculated = False
                    'Eval the pFeat to get its area and properities of Hu_Params
                    Dim dArea As New ApFramework.dCollection
                    dParams = New ApFramework.dCollection
                    ' dArea comes back keyed by region id, with each value being the watershed
                    ' area inside that region. regionId is the id reported for the feature and is
                    ' used by the state query.
                    iStatus = GetAreaAndParams(pFeat, _
                                   pApFields, pFeatClsFl, pGISParamTbl, _
                                   dParams, dArea, regionId, -1, exmessage)
                    If iStatus = -1 Then
                        Return iStatus
                    Else
                        'Handle if the watershed feature lays in more than one region
                        If stateCode <> "" Then GoTo skipGetState
                        ' OleDb binds ? placeholders by position, so the @REGIONID name is only a
                        ' label. A numeric id is sent as Double to match a numeric column.
                        ssql = "SELECT states.statecode, states.state, regions.name, regions.id From States, Regions WHERE (states.statecode = regions.statecode) and ((regions.id) =?);"
                        Dim pCmd As New OleDbCommand(ssql, pAdoCon)
                        pCmd.Parameters.AddWithValue("@REGIONID", If(IsNumeric(regionId), CObj(CDbl(regionId)), CObj(regionId)))
                        Dim DataReader As System.Data.OleDb.OleDbDataReader = pCmd.ExecuteReader()
                        If DataReader.HasRows Then GoTo gotRecs
                        exmessage = "Sql " & ssql & vbCrLf & "Returns no recs on " & constSQL & "."
                        DataReader.Close()
                        Return -1
nextrecord:
                        ' Only the first row's state code is kept, and the reader is closed before
                        ' the jump so the connection is free for the next command.
                        stateCode = "" & DataReader("STATECODE")
                        DataReader.Close()
                        GoTo skipGetState
gotRecs:
                        ' If HasRows was true but Read still fails, the reader is closed and
                        ' stateCode stays empty, so the lookup repeats for the next feature.
                        If Not DataReader.Read Then DataReader.Close() : GoTo skipgetstate
                        GoTo nextrecord
                    End If
skipGetState:
                    ' Both values are reset for every feature so that region data never carries
                    ' over from the previous polygon.
                    regionPart = 0.0
                    mainRegionId = ""
                    'Get the regionId from dArea
                    If dArea.Count > 1 Then
                        ' This pass finds the largest region and the total area, skipping
                        ' non-numeric values. With A=8 and B=2, mainRegionId is A, areaMainReg is
                        ' 8 and regionPart is 10. While regionPart is still 0, each numeric entry
                        ' is taken as the first candidate.
                        For Each vKey As Object In dArea.ReturnKeys
                            Dim iArea As Object
                            iArea = dArea.GetValueString(CStr(vKey), "")
                            If Not IsNumeric(iArea) Then GoTo skipSetMainRegion
                            If regionPart = 0.0 Then
                                mainRegionId = vKey
                                areaMainReg = iArea
                            Else
                                If iArea > areaMainReg Then
                                    mainRegionId = vKey
                                    areaMainReg = iArea
                                End If
                            End If
                            regionPart += iArea
skipSetMainRegion:
                        Next vKey
                        'Disregard region sections less than the defined regional threshold when calculate the Peak Flow
                        If regionPart > 0 Then
                            ' Parts whose share of the total is below the threshold are folded
                            ' into the main region and removed from dArea; the main region itself
                            ' is never removed.
                            dMainReg = New ApFramework.dCollection
                            For Each valKey As Object In dArea.ReturnKeys
                                Dim iArea As Object
                                Dim iFrac As Double
                                iArea = dArea.GetValueString(CStr(valKey), "")
                                If Not IsNumeric(iArea) Then GoTo skipThresholdArea
                                ' Example with threshold 0.1 and A=8.5, B=1, C=0.5 (total 10): B
                                ' has a share of exactly 0.1 and is kept. C has 0.05, so A becomes
                                ' 9.0 and C is dropped. regionPart stays 10.
                                iFrac = iArea / regionPart
                                If iFrac >= threshold OrElse CStr(valKey) = mainRegionId Then GoTo skipThresholdArea
                                dMainReg.Add(iArea, CStr(valKey))
                                areaMainReg = dArea.GetValueString(mainRegionId, "")
                                areaMainReg += iArea
                                dArea.SetValue(areaMainReg, mainRegionId)
skipThresholdArea:
                            Next valKey
                            ' Removal is done after the loop so that dArea is not changed while
                            ' its keys are being enumerated.
                            If dMainReg.Count > 0 Then
                                For Each valKey As Object In dMainReg.ReturnKeys
                                    dArea.RemoveByKey(CStr(valKey))
                                Next valKey
                            End If
                        End If

                    Else
                        ' With one region or none, regionPart is the sum of the collection's items
                        ' and mainRegionId is the last key. An empty dArea leaves mainRegionId
                        ' empty.
                        For Each vKey As Object In dArea
                            regionPart += vKey
                        Next vKey
                        For Each vKey As Object In dArea.ReturnKeys
                            mainRegionId = CStr(vKey)
                        Next vKey
                    End If
                    ' Every remaining region id must have a name in the NSS database; a single
                    ' unnamed id aborts the whole batch with -1.
                    Dim dRegions As New ApFramework.dCollection
                    'Searches the NSSDB to get the region names
                    If GetRegions(pAdoCon, dArea, dRegions, exmessage) = False Then
                        exmessage = "NSS Region(s) could not be identified. " & exmessage
                        Return -1
                    End If
                    'use the region id with the largest area
                    If mainRegionId = "" Then mainRegionId = "55"
                    ' An empty mainRegionId has already been replaced by the literal "55" at this
                    ' point. The parameter string combines the basin parameters, the region areas
                    ' and names, the total area and the main region.
                    Dim NssParams As String
                    NssParams = GetXMLString(dParams, dArea, dRegions, regionPart, mainRegionId, "")
                    'Run NSS Regressions
                    CalculatePeakFlow(NssParams, pNss, aYrs, aPkFlows, aErors, aExtras)

                    ' GetUBound returning a negative value is treated as a failed regression. The
                    ' feature is then reported but not stored.
                    Dim bounds As Long
                    bounds = GetUBound(aPkFlows)
                    Dim Q_field As Long = -1

                    If bounds >= 0 Then
                        For i As Integer = 0 To UBound(aPkFlows)
                            Dim yrField As String
                            ' The field name is "Q" followed by the return period rounded to an
                            ' integer; a 100-year result goes to Q100. Periods without a matching
                            ' field are reported but not written.
                            yrField = "Q" & Trim(Format(aYrs(i), "0"))
                            Q_field = pFeat.Fields.FindField(yrField)
                            If Q_field >= 0 Then
                                bFdCalculated = True
                                pFeat.Value(Q_field) = aPkFlows(i)
                            End If
                            'Concatenate the set of Q Flows
                            NssParams = NssParams & vbCrLf & "ReturnYears(" & CStr(i) & ")=" & Format(aYrs(i), "0") _
                                & vbTab & " Flow(" & CStr(i) & ")=" & Format(aPkFlows(i), "0.000") & vbTab & " Errs(" & CStr(i) & ")=" & Format(aErors(i), "0.000")
                        Next i
                    Else
                        NssParams = NssParams & vbCrLf & "NSS failed.  Check the input parameters."
                    End If
                    'Write results out
                    If s12 = "" Then
                        ' The report accumulates every feature's OID, parameters and flows, and it
                        ' is shown once after the loop.
                        s12 = "Feature: id=" & pFeat.OID & vbCrLf & NssParams
                    Else
                        s12 = s12 & vbCrLf & "Feature: id=" & pFeat.OID & vbCrLf & NssParams
                    End If
                    ' Store is called only when at least one Q field was assigned.
                    If bFdCalculated = True Then pFeat.Store()
                    'Move next
                    pFeat = pFeatCur.NextFeature
                End While
                ' One message box presents the combined report for all processed features.
                ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(s12, "NSS Computation Results:", Nothing, 1)
                'Just show the message to indicate the end of calculation. 

                If pSelection Is Nothing = False Then
                    ' The original selection is reapplied only if there was one; a whole-layer run
                    ' leaves the selection empty.
                    If pSelection.Count > 0 Then
                        ApConfigWSHP.ReApplySelection(pFLayer, pSelection, pMap, True)
                    End If
                End If

            End If
            ' Early Return -1 paths skip this line, but the Finally block still runs for them.
            Return 0
        Catch ex As Exception
            If Not pMouseCursor Is Nothing Then
                ApConfigWSHP.UpdateMouseCursor(1, pMouseCursor)
                pMouseCursor = Nothing
            End If
            ' The Catch has no Return, so the -1 assigned to the function name here is what the
            ' caller receives.
            DoNssBatch = -1
            exmessage = ex.Message
            'Reapply the selection results.
            If pSelection Is Nothing = False Then
                If pSelection.Count > 0 Then
                    ApConfigWSHP.ReApplySelection(pFLayer, pSelection, pMap, True)
                End If
            End If

        Finally
            ' The COM workspace and feature cursor are released explicitly and the OleDb
            ' connection is disposed. This happens on every exit path, including the early
            ' returns.
            If Not pWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            If Not pAdoCon Is Nothing Then
                pAdoCon.Dispose()
                pAdoCon = Nothing
            End If
            dParams = Nothing
            pMouseCursor = Nothing
            mpExtractParams = Nothing
            pApLayer = Nothing
            ' Because capLayers is passed ByRef, clearing it here also sets the caller's variable
            ' to Nothing.
            capLayers = Nothing
            pApFields = Nothing
            pFeatClsWs = Nothing
            pFLayer = Nothing
            pFeat = Nothing
            pFeatSelWs = Nothing
            pSelection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a region name for every key of dAreas and adds it to dRegions under the same key
    ''' string. Any id without a name makes the function return False, listing all such ids in
    ''' exmessage.
    ''' </summary>
    Public Shared Function GetRegions(ByRef pAdoCon As OleDbConnection, _
                                      ByRef dAreas As ApFramework.dCollection, _
                                      ByRef dRegions As ApFramework.dCollection, _
                                      Optional ByRef exmessage As String = "") As Boolean
        Dim regionId As Object
        Dim regionName As String
        Dim ssql As String, sMsg As String = "", skey As String
        Try
            ssql = "SELECT REGIONNAME FROM REGIONS WHERE REGIONID = ?"
            ' A new command is built for each region id. Its reader is closed before the next
            ' iteration because the connection can have only one open reader.
            For Each regionId In dAreas.ReturnKeys
                skey = ssql
                Dim pCmd As New OleDbCommand(skey, pAdoCon)
                ' The numeric id is bound as Double; a non-numeric id is passed unchanged.
                pCmd.Parameters.AddWithValue("@REGIONID", If(IsNumeric(regionId), CObj(CDbl(regionId)), regionId))
                Dim DataReader As OleDbDataReader = pCmd.ExecuteReader()
                If DataReader.HasRows Then
                    ' Only the first matching row is used, even if a region id matches several
                    ' names.
                    Do While DataReader.Read()
                        regionName = "" & DataReader("REGIONNAME")
                        dRegions.Add(regionName, CStr(regionId))
                        Exit Do
                    Loop
                Else
                    ' Missing ids are joined with commas, for example "...RegionID(s): 12, 30".
                    ' Names found before the failure remain in dRegions.
                    If sMsg = "" Then
                        sMsg = "There is no NSS Region name associated to RegionID(s): "
                    Else
                        sMsg &= ", "
                    End If
                    sMsg &= regionId
                End If
                DataReader.Close()
                pCmd.Dispose()
            Next regionId
            ' A missing name causes a False return even when some regions were resolved. An
            ' exception also returns False, with its message placed in exmessage.
            If sMsg <> "" Then
                exmessage = sMsg & "."
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            exmessage = ex.Message
            Return False
        End Try
    End Function

End Class
