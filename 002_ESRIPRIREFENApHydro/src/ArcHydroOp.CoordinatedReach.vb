' Checks whether a delineation point lies on a coordinated reach and, if it does, computes flows
' for that reach from the regression equations in its table. CheckCoordinatedReach finds the
' coordinated reach feature class, either from the map or from the global data path. It then
' buffers the delineation point by a number of flow-direction cells and records the code of the
' first reach that intersects the buffer under "CoordReachCode" in htParams.
' ComputeCoordReachFlows reads that code back, finds the matching row in the equation table stored
' in the same workspace, and evaluates Q = a * DA^b for each paired aN/bN column. The two methods
' share data only through the hashtable, so CheckCoordinatedReach must run first; both report
' problems through RETURNCODE/RETURNMSG and release COM objects in Finally.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApProgworkMgr
Imports ESRI.PRIREFEN.ApFramework.ApUtils

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' The result is False when the target point layer cannot be found or an exception occurs, and
    ''' True otherwise, including when no reach is nearby; whether the point is on a reach comes
    ''' back in bOnCoordinatedReach. It reads the keys XMLCONFIG, PNTOID, GlobalWatershedPoint and
    ''' TARGETLAYERS from htParams, and lOID and mOID are not read.
    ''' </summary>
    Public Shared Function CheckCoordinatedReach(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
        ByVal lOID As Long, ByVal mOID As Long, _
        ByRef htParams As System.Collections.Hashtable, _
        ByRef bOnCoordinatedReach As Boolean) As Boolean
        ' Exit Function at the layer-not-found branch leaves this False as the return value.
        CheckCoordinatedReach = False
        Dim pFClass As IFeatureClass
        Dim lCoordReachCodeIndex As Long
        Dim sConfigFile As String
        Dim nLayers As XmlNode
        Dim sConfigNodeName As String
        Dim pLayer As ApLayer
        Dim bCoordReachFound As Boolean
        Dim pCRLayer As ILayer
        Dim pFWs As IFeatureWorkspace
        Dim pPntLyr As IFeatureLayer
        Dim bTargetFound As Boolean
        Dim pFeatureCursor As IFeatureCursor
        Dim pBufferFilter As ISpatialFilter
        Dim pRWS As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pWS As IWorkspace
        ' Start ticks are passed to Write2Log in Finally so it can report elapsed time when debug
        ' bit 1 is set.
        Dim lStartTime As Long = Now.Ticks
        Try
            bOnCoordinatedReach = False
            bCoordReachFound = False
            Dim ApProg As ApProgworkMgr = apProgMgr

            sConfigFile = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            sConfigNodeName = ApConfig.ConfigNodeName("")
            ' The reach layer definition comes from the Layers node tagged CoordReachLayers under
            ' the WshParams function of the current configuration node.
            nLayers = ApProg.GetFunctionParamNode(sConfigNodeName, "WshParams", _
              K_LayersNode & "[@TagName='CoordReachLayers']", "", "")

            If Not nLayers Is Nothing Then
                pLayer = ApConfigWork.apProgMgr.GetApLayers(nLayers, "TagName").GetApLayerByTagName("CoordinatedReaches")

                If Not pLayer Is Nothing Then
                    If Not pMap Is Nothing Then
                        ' The map layer is looked up by its configured name first and then by its
                        ' alias, so either may match the table of contents.
                        pCRLayer = ApProg.pUtils.GetpLayerByName(pMap, pLayer.Name, False)
                        If pCRLayer Is Nothing Then pCRLayer = ApProg.pUtils.GetpLayerByName(pMap, pLayer.AliasName, False)
                    End If

                    ' When there is no map or the layer is not loaded, the feature class is opened
                    ' directly from GlobalDataPath; an empty path leaves pFClass Nothing.
                    If pCRLayer Is Nothing Then
                        Dim sGDPath As String
                        sGDPath = ApProg.GetFunctionParam(sConfigNodeName, _
                          "GlobalPointDelineation", "GlobalDataPath", "", "")
                        If sGDPath <> "" Then
                            pFWs = ApProg.pUtils.OpenFeatureWorkspace(sGDPath)
                            If Not pFWs Is Nothing Then
                                pFClass = ApProg.pUtils.OpenFeatureClass(pFWs, Trim(pLayer.Name))
                            End If
                        End If
                    Else
                        ' A layer with a broken data source is skipped, so pFClass stays Nothing
                        ' and the spatial test below never runs.
                        If pCRLayer.Valid Then
                            pFClass = CType(pCRLayer, IFeatureLayer).FeatureClass
                        End If
                    End If

                    If Not pFClass Is Nothing Then
                        ' UpdateFieldsIndex resolves the configured fields against the real table,
                        ' so pkeyField.index is the live column position and -1 means the column
                        ' is absent.
                        pLayer.Fields.UpdateFieldsIndex(CType(pFClass, ITable))
                        Dim pkeyField As ApField = pLayer.Fields.GetApFieldByTagName("REACHCODE")
                        If Not pkeyField Is Nothing Then
                            lCoordReachCodeIndex = pkeyField.index
                            ' The spatial test runs only when a usable REACHCODE column exists;
                            ' otherwise the method returns True with bOnCoordinatedReach still
                            ' False.
                            If (lCoordReachCodeIndex > -1) Then bCoordReachFound = True
                        End If
                    End If
                End If
            End If

            If bCoordReachFound Then
                ' need to check to see if deline point inside coord reach srFeature.
                Dim lPntOID As Integer = CInt(ApConfigBasic.HashtableGetString(htParams, "PNTOID", ""))
                Dim sTargetLayerName As String = ApConfigBasic.HashtableGetString(htParams, "GlobalWatershedPoint", "")

                ' An empty GlobalWatershedPoint entry falls back to the literal layer name
                ' GlobalWatershedPoint.
                If sTargetLayerName = "" Then sTargetLayerName = "GlobalWatershedPoint"

                ApProg = ApConfigWork.apProgMgr
                If Not pMap Is Nothing Then
                    ' Step 1
                    ' try to get the target if the targetlayer is loaded
                    pPntLyr = CType(ApProg.pUtils.GetpLayerByName(pMap, sTargetLayerName, False), IFeatureLayer)
                    '  if not use shortname
                    If pPntLyr Is Nothing Then pPntLyr = CType(ApProg.pUtils.GetpLayerByDatasetName(pMap, sTargetLayerName, ""), IFeatureLayer)
                    ' The target counts as found only if a layer came back and it is Valid; with
                    ' no map, bTargetFound keeps its default False and the fallback below is used.
                    bTargetFound = True
                    If pPntLyr Is Nothing Then bTargetFound = False Else If pPntLyr.Valid = False Then bTargetFound = False
                End If
                If Not bTargetFound Then
                    ' if layer not found
                    bTargetFound = True
                    ' As a fallback, the caller can supply prepared ApLayers under TARGETLAYERS,
                    ' and the GlobalWatershedPoint entry is taken from them.
                    Dim pTargetLayers As ApLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True), ApLayers)
                    If Not pTargetLayers Is Nothing Then
                        Dim pTargetLayer As ApLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershedPoint")
                        If Not pTargetLayer Is Nothing Then pPntLyr = CType(pTargetLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)

                        If pPntLyr Is Nothing Then bTargetFound = False Else If pPntLyr.Valid = False Then bTargetFound = False
                    Else
                        bTargetFound = False
                    End If
                End If

                ' Exit Function still runs the Finally block, so the COM cleanup and timing log
                ' happen on this path too.
                If Not bTargetFound Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "WatershedPoint layer not found.", False)

                    ApConfig.Write2Log("ComputeLatLon: Watershed Point layer not found.", False, -1, True, "", Nothing)
                    bCoordReachFound = False
                    Exit Function
                End If

                ' The delineation point is fetched by PNTOID. ShapeCopy lets the point be buffered
                ' without touching the feature's own geometry, and its HUCID names the sub-folder
                ' that holds that unit's rasters.
                Dim pDlnPnt As IFeature = pPntLyr.FeatureClass.GetFeature(lPntOID)
                Dim pGeom As IGeometry = pDlnPnt.ShapeCopy
                Dim stHucID As String = ApProg.pUtils.GetValue(pDlnPnt, "HUCID")

                Dim sDataPath As String = ApProg.GetFunctionParam(sConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")
                ' Exactly one backslash is ensured between the two parts: DataPath "data" or
                ' "data\" with HUCID "0101" both give "data\0101".
                Dim sWorkspacePath As String = CStr(IIf(Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\")) & stHucID
                pRWS = ApProg.pUtils.OpenRasterWorkspace(sWorkspacePath)
                pWS = CType(pRWS, IWorkspace)

                ' Get flow direction grid
                nLayers = ApProg.GetFunctionParamNode(sConfigNodeName, "GlobalPointDelineation", _
                K_LayersNode & "[@TagName='DataLayers']", "", "")
                Dim pAppLayers As ApLayers
                If Not nLayers Is Nothing Then
                    pAppLayers = ApConfigWork.apProgMgr.GetApLayers(nLayers, "TagName")
                End If
                pLayer = pAppLayers.GetApLayerByTagName("FlowDirGrid")
                ' The flow direction grid defined under DataLayers sets the ground unit, and its
                ' mean X cell size converts the tolerance from cells into map distance.
                Dim pRasterDataset As IRasterDataset = ApProg.pUtils.OpenRasterDataset(Trim(pLayer.Name), pWS.PathName, pRWS)
                Dim dCellSize As Double = CType(CType(pRasterDataset.CreateDefaultRaster, IGeoDataset), IRasterProps).MeanCellSize.X


                ' read search tolerance in number of cells from config file
                Dim lSearchTolerance As Double
                Dim sSearchTolerance As String
                ' A missing or non-numeric SearchToleranceNumCells makes CDbl throw, and the
                ' tolerance then defaults to half a cell.
                Try
                    sSearchTolerance = ApProg.GetFunctionParam(sConfigNodeName, _
                      "GlobalPointDelineation", "SearchToleranceNumCells", "", "")
                    lSearchTolerance = CDbl(sSearchTolerance)
                Catch ex As Exception
                    lSearchTolerance = 0.5
                End Try
                ' For example, a 30-unit cell with the default 0.5 gives a search radius of 15 map
                ' units around the point.
                Dim dSearchRadius As Double = dCellSize * lSearchTolerance

                If bCoordReachFound Then
                    ' Buffering turns the point into a circle-like polygon, so reaches that pass
                    ' within the radius intersect it even if they miss the exact point.
                    Dim pPolygon As IGeometry = CType(pGeom, ITopologicalOperator).Buffer(dSearchRadius)

                    pBufferFilter = New SpatialFilterClass
                    pBufferFilter.Geometry = pPolygon
                    pBufferFilter.GeometryField = pFClass.ShapeFieldName
                    pBufferFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    ' Only the first intersecting feature is used, so when several reaches fall
                    ' within the radius, the cursor order decides which code is stored.
                    pFeatureCursor = pFClass.Search(pBufferFilter, False)
                    Dim pFeature As IFeature
                    pFeature = pFeatureCursor.NextFeature
                    If pFeature Is Nothing = False Then

                        ' The REACHCODE value is stored as a string, and ComputeCoordReachFlows
                        ' later reads it under the same key.
                        Dim sOID As String = CStr(pFeature.Value(CInt(lCoordReachCodeIndex)))
                        bOnCoordinatedReach = True
                        ApConfigBasic.HashtableAddValue(htParams, "CoordReachCode", sOID, True)
                    End If
                    ' Setting the cursor to Nothing after releasing it stops Finally from
                    ' releasing it a second time.
                    If Not pFeatureCursor Is Nothing Then
                        Marshal.ReleaseComObject(pFeatureCursor)
                        pFeatureCursor = Nothing
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' On an exception the method returns False, with RETURNCODE -1 and the exception
            ' message recorded for the caller.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ArcHydroOp: " & ex.Message, False)
        Finally
            ' Bit 1 of WebDebug turns on elapsed-time logging for this method.
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("CheckCoordinatedReach: ", False, lStartTime, True, "", Nothing)
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pBufferFilter Is Nothing Then
                Marshal.ReleaseComObject(pBufferFilter)
                pBufferFilter = Nothing
            End If
            If Not pRWS Is Nothing Then
                Marshal.ReleaseComObject(pRWS)
                pRWS = Nothing
            End If
            If Not pWS Is Nothing Then
                Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If
            If Not pFWs Is Nothing Then
                Marshal.ReleaseComObject(pFWs)
                pFWs = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The same htParams instance is returned on every path. Results go into CoordFlowXML and
    ''' CoordReachChar, and errors are appended to RETURNMSG. The method needs CoordReachCode from
    ''' CheckCoordinatedReach and AREATAG, the name of the key that holds the drainage area.
    ''' </summary>
    Public Shared Function ComputeCoordReachFlows(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
      ByVal lOID As Long, ByVal mOID As Long, _
      ByRef htParams As System.Collections.Hashtable) As System.Collections.Hashtable
        Dim pCRLayer As ILayer
        Dim pFClass As IFeatureClass
        Dim pFWs As IFeatureWorkspace
        Dim pDs As IDataset
        Dim pCursor As ICursor
        Dim pQueryFltr As IQueryFilter
        Dim pRow As IRow
        Dim pTable As ITable
        Dim pFWsGP As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        ' Any message collected here is appended to RETURNMSG in Finally; the early Return
        ' statements inside Try still pass through Finally.
        Dim sErrList As String = ""
        Try
            Dim sCoordFlowXML As String = ""
            Dim sCoordReachChar As String = ""
            Dim pApProg As ApProgworkMgr = apProgMgr
            Dim sConfigFile As String = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            Dim sConfigNodeName As String = ApConfig.ConfigNodeName("")
            Dim pAppLayers As ApLayers
            Dim pLayer As ApLayer

            ' The layer and table definitions are located the same way as in
            ' CheckCoordinatedReach, through the CoordReachLayers node under WshParams.
            Dim nLayers As XmlNode = pApProg.GetFunctionParamNode(sConfigNodeName, "WshParams", _
              K_LayersNode & "[@TagName='CoordReachLayers']", "", "")

            If Not nLayers Is Nothing Then
                pAppLayers = ApConfigWork.apProgMgr.GetApLayers(nLayers, "TagName")
                pLayer = pAppLayers.GetApLayerByTagName("CoordinatedReaches")
                If Not pLayer Is Nothing Then
                    ' Get coordinated reach feature class
                    If Not pMap Is Nothing Then
                        pCRLayer = pApProg.pUtils.GetpLayerByName(pMap, pLayer.Name, False)
                        If pCRLayer Is Nothing Then pCRLayer = pApProg.pUtils.GetpLayerByName(pMap, pLayer.AliasName, False)
                    End If

                    ' If not found in the map document, then get the FClass from the configfile. We can do this because the coordinated reach layers are in a sep xML file
                    If pCRLayer Is Nothing Then
                        Dim sGDPath As String
                        sGDPath = pApProg.GetFunctionParam(sConfigNodeName, _
                          "GlobalPointDelineation", "GlobalDataPath", "", "")
                        If sGDPath <> "" Then
                            pFWsGP = pApProg.pUtils.OpenFeatureWorkspace(sGDPath)
                            If Not pFWsGP Is Nothing Then
                                pFClass = pApProg.pUtils.OpenFeatureClass(pFWsGP, Trim(pLayer.Name))
                            End If
                        End If
                    Else
                        If pCRLayer.Valid Then
                            pFClass = CType(pCRLayer, IFeatureLayer).FeatureClass
                        End If
                    End If

                    If Not pFClass Is Nothing Then
                        pLayer.Fields.UpdateFieldsIndex(CType(pFClass, ITable))
                    Else
                        ' Returning here skips writing CoordFlowXML and CoordReachChar, so those
                        ' keys keep whatever values they already had.
                        sErrList = "Coordinated Reach layer " & pLayer.Name & " not found."
                        Return htParams
                    End If
                End If
            Else
                sErrList = "Configuration node " & K_LayersNode & "[@TagName='CoordReachLayers'] not found for ConfigNode= " & sConfigNodeName & " and ApFunction= WshParams."
                Return htParams
            End If

            ' V4 Get coordinated reach equation 
            ' Get equation table
            pDs = CType(pFClass, IDataset)
            ' The equation table is looked up in the workspace that holds the reach feature class,
            ' whether that came from the map or from GlobalDataPath.
            pFWs = CType(pDs.Workspace, IFeatureWorkspace)

            ' From this point pLayer refers to the CoordReachEqTable definition, so the REACHCODE,
            ' BASINNAME, STREAMNAME, BEGINDA and ENDDA tags below resolve against the equation
            ' table's fields.
            pLayer = pAppLayers.GetApLayerByTagName("CoordReachEqTable")
            If Not pLayer Is Nothing Then pTable = pApProg.pUtils.GetpTableInWorkspace(pFWs, pLayer.Name)

            If pTable Is Nothing Then
                sErrList = "Coordinated Reach Equation Table " & pLayer.Name & " not found in workspace " & pDs.Workspace.PathName & "."
                Return htParams
            End If

            ' Look in equation table for reach code
            Dim stReachCode As String = ApConfigBasic.HashtableGetString(htParams, "CoordReachCode", "")
            Dim pReachIdField As ApField = pLayer.Fields.GetApFieldByTagName("REACHCODE")
            Dim sReachIdFName As String
            If Not pReachIdField Is Nothing Then sReachIdFName = pReachIdField.Name

            pQueryFltr = New QueryFilterClass
            ' A numeric code is put into the clause without quotes, e.g. the field name followed
            ' by "= 30674". An empty or non-numeric code uses "1 = 0", which matches no rows and
            ' leaves both outputs as empty strings.
            If IsNumeric(stReachCode) Then
                pQueryFltr.WhereClause = sReachIdFName & "= " & stReachCode
            Else
                pQueryFltr.WhereClause = "1 = 0"
            End If
            pCursor = pTable.Search(pQueryFltr, False)
            Dim sa As String
            Dim sb As String
            Dim sACoef As String
            Dim sBCoef As String
            Dim i As Integer
            Dim dFlow As Double
            Dim sDrAreaTag As String = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")
            ' The drainage area is read from whichever key AREATAG names; when that key is absent,
            ' CDbl of Nothing yields 0.
            Dim dDrArea As Double = CDbl(ApConfigBasic.HashtableGetValue(htParams, sDrAreaTag, Nothing, True))

            If Not pCursor Is Nothing Then
                pRow = pCursor.NextRow
                ' Only the first matching row is used, and each of its aN/bN column pairs becomes
                ' one flow.
                If Not pRow Is Nothing Then
                    ' A coord reach can be uniquely identified with its reachcode
                    ' It is unique for the entire model and NEVER repeats.
                    ' 4/5/2011 New Funtionality: The tool should allow users to compute coordinated reach flows for 2 or more regulations when more than one regulation governs the reach.


                    ' REACHCODE  AreaName	Slope	a1	b1	a2	b2 a3	b3
                    ' 30674	Kansas	    0.45	0.14	1.4	
                    ' ...                                            Each row now represents 1 regulation
                    ' 31957 NoFork Vermillion	Illinois River	2011	2012	0.435	0.524	0.755	0.827	0.94	0.932

                    ' search for a1, a2, ... ak , k=1,...n.
                    ' There may be reaches with one regulation (a1 only) or ...
                    ' ... with multiple regulations that go back in time...
                    ' for reach 31957, there is 
                    ' a2, b2 for 2012.Output xml will store all, ...
                    ' .. inspect period of interest to determine which regulation or regulations to use.

                    Dim j As Integer

                    Dim dAs() As Double
                    Dim nEq As Integer = 0
                    Dim nEq0 As Integer = 0
                    ' The first pass only counts equations: a column qualifies when its trimmed,
                    ' lower-cased name is "a" followed by a number and a matching "b" column
                    ' exists. For example, a1, b1, a2, b2 and Slope give nEq0 = 2.
                    For i = 0 To pRow.Fields.FieldCount - 1
                        sa = Trim(LCase(pRow.Fields.Field(i).Name))
                        If Left(sa, 1) = "a" AndAlso Len(sa) > 1 Then
                            sb = Right(sa, Len(sa) - 1)
                            If IsNumeric(sb) Then
                                j = pRow.Fields.FindField("b" & sb)
                                If j > 0 Then
                                    nEq0 = nEq0 + 1
                                End If
                            End If
                        End If
                    Next i
                    ' Sizing the array from the count lets the second pass fill it directly; with
                    ' no pairs, ReDim to -1 gives an empty array and no FLOW elements are
                    ' produced.
                    ReDim dAs(nEq0 - 1)

                    nEq = 0
                    For i = 0 To pRow.Fields.FieldCount - 1
                        sa = Trim(LCase(pRow.Fields.Field(i).Name))
                        If Left(sa, 1) = "a" AndAlso Len(sa) > 1 Then
                            sb = Right(sa, Len(sa) - 1)
                            If IsNumeric(sb) Then
                                j = pRow.Fields.FindField("b" & sb)
                                If j > 0 Then
                                    ' Storing the suffix as a number makes the sort numeric, so
                                    ' a10 comes after a2 rather than before it as a text sort
                                    ' would place it.
                                    dAs(nEq) = CDbl(sb)
                                    nEq = nEq + 1
                                End If
                            End If
                        End If
                    Next i

                    System.Array.Sort(dAs)

                    Dim sAName As String
                    Dim sBName As String
                    For i = 0 To nEq0 - 1
                        ' The column names are rebuilt from the sorted suffixes, so the FLOW
                        ' elements come out in ascending equation number.
                        sb = CStr(dAs(i))
                        sAName = "a" & sb
                        sBName = "b" & sb
                        nEq = pRow.Fields.FindField(sAName)
                        j = pRow.Fields.FindField(sBName)
                        ' Concatenating with "" turns a null cell into an empty string, which
                        ' fails IsNumeric and skips that equation.
                        sACoef = "" & pRow.Value(nEq)
                        sBCoef = "" & pRow.Value(j)
                        If IsNumeric(sACoef) And IsNumeric(sBCoef) Then
                            ' try format values
                            sACoef = Format(CDbl(sACoef), "0.000000")
                            sBCoef = Format(CDbl(sBCoef), "0.000000")
                            ' Worked example: a = 2, b = 0.5 and a drainage area of 100 give 2 *
                            ' 100^0.5 = 20, which survives both rounding steps and is written as
                            ' value "20".
                            dFlow = CDbl(sACoef) * dDrArea ^ CDbl(sBCoef)
                            ' V3 10-02-2008 added this
                            ' V4 6/18/2010 Set precision to 3 significant digits
                            dFlow = CDbl(Format(dFlow, "0.000"))
                            ' 4/6/211 truncate to 3 significant digits
                            dFlow = ApHydroConfig.SignificantDigits(dFlow, 3)

                            ' Each element is named Q plus the equation number, such as Q1, and is
                            ' preceded by a line break, so a non-empty result starts with a
                            ' newline.
                            sCoordFlowXML = sCoordFlowXML & vbCrLf & "<FLOW name=""Q" & sb & """ value=""" & dFlow & """ acoef=""" & sACoef & """ bcoef=""" & sBCoef & """/>"
                        End If
                    Next i

                    ' V4 Get basin name, stream name
                    ' End of reach
                    Dim sBasinName As String
                    Dim sStreamName As String
                    Dim sBeginDA As String
                    Dim sEndDA As String

                    ' Descriptive fields come from the same equation row through configured tags;
                    ' a missing tag or column leaves the string Nothing, which the concatenation
                    ' below renders as empty.
                    Dim pBasinField As ApField = pLayer.Fields.GetApFieldByTagName("BASINNAME")
                    If Not pBasinField Is Nothing Then
                        Dim nField As Integer = pRow.Fields.FindField(pBasinField.Name)
                        If nField > -1 Then sBasinName = "" & pRow.Value(nField)
                    End If

                    Dim pStreamField As ApField = pLayer.Fields.GetApFieldByTagName("STREAMNAME")
                    If Not pStreamField Is Nothing Then
                        Dim nField As Integer = pRow.Fields.FindField(pStreamField.Name)
                        If nField > -1 Then sStreamName = "" & pRow.Value(nField)
                    End If

                    Dim pBeginDAField As ApField = pLayer.Fields.GetApFieldByTagName("BEGINDA")
                    If Not pBeginDAField Is Nothing Then
                        Dim nField As Integer = pRow.Fields.FindField(pBeginDAField.Name)
                        If nField > -1 Then sBeginDA = "" & pRow.Value(nField)
                    End If

                    Dim pEndDAField As ApField = pLayer.Fields.GetApFieldByTagName("ENDDA")
                    If Not pEndDAField Is Nothing Then
                        Dim nField As Integer = pRow.Fields.FindField(pEndDAField.Name)
                        If nField > -1 Then sEndDA = "" & pRow.Value(nField)
                    End If

                    ' The da attribute repeats the drainage area used in every flow equation, next
                    ' to the reach's configured begin and end drainage areas.
                    sCoordReachChar = "<COORDREACH basin=""" & sBasinName & """ stream=""" & sStreamName & """ da=""" & dDrArea & _
                      """ beginda=""" & sBeginDA & """ endda=""" & sEndDA & """/>"
                End If
            End If

            ' Both keys are written whenever execution reaches this point, even when no row
            ' matched and the strings are empty.
            ApConfigBasic.HashtableAddValue(htParams, "CoordFlowXML", sCoordFlowXML, False)
            ApConfigBasic.HashtableAddValue(htParams, "CoordReachChar", sCoordReachChar, False)

        Catch ex As Exception
            ' The full exception text, including the stack, goes to the log, while only the short
            ' message is appended to RETURNMSG.
            sErrList = "ComputeCoordReachFlows: " & ex.Message
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfig.Write2Log("ComputeCoordReachFlows: " & ex.ToString(), True, -1, True, "", Nothing)
        Finally

            If sErrList <> "" Then
                ' Messages are appended instead of replaced, so earlier ones such as those from
                ' CheckCoordinatedReach are kept; a missing RETURNMSG converts to an empty string,
                ' and then the new message stands alone.
                Dim sPreviousErrorList As String = CStr(ApConfigBasic.HashtableGetValue(htParams, "RETURNMSG", Nothing, True))
                If sPreviousErrorList = "" Then
                    sPreviousErrorList = sErrList
                Else
                    sPreviousErrorList = sPreviousErrorList & vbCrLf & sErrList
                End If

                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sPreviousErrorList, True)
            End If

            ' 2. Cleanup here
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pQueryFltr Is Nothing Then
                Marshal.ReleaseComObject(pQueryFltr)
                pQueryFltr = Nothing
            End If
            If Not pRow Is Nothing Then
                Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If
            If Not pFWs Is Nothing Then
                Marshal.ReleaseComObject(pFWs)
                pFWs = Nothing
            End If
            If Not pDs Is Nothing Then
                Marshal.ReleaseComObject(pDs)
                pDs = Nothing
            End If
            If Not pTable Is Nothing Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If Not pFWsGP Is Nothing Then
                Marshal.ReleaseComObject(pFWsGP)
                pFWsGP = Nothing
            End If
        End Try

        ' Reached after a normal run or a caught exception; the early error exits return from
        ' inside Try.
        Return htParams

    End Function

End Class
