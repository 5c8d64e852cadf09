' Splits a river polyline at a user point and ranks river segments by flow order, with helpers for
' geodatabase tables, coded value domains and upstream or downstream tracing. doRiverSplit is the
' entry point for a split. It reads every input from the shared parameter hashtable and checks
' that the point falls in exactly one subbasin. It then buffers the point to find exactly one
' river line and snaps the point onto that line. The snapped point replaces USERPNT, and the
' hashtable goes to doRiverSplitPoint, or to doRiverSplitLine when the buffer touches no river.
' Most helpers return Nothing or an empty string on failure instead of throwing, and callers such
' as CopyTableToWorkspace depend on that.
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework


Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports System.Data.OleDb

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Returns False and leaves pLineUp and pLineDown unassigned when pPoint does not touch the
    ''' line and bCanSnapOnLine is False. Otherwise each vertex goes into pLineUp or pLineDown by
    ''' its distance along the line compared with the split distance. pPoint itself becomes the last
    ''' vertex of pLineUp and the first of pLineDown. Example: vertices at distances 0, 10, 20 and
    ''' 30 with the split at 15 give up = [v0, v10, pPoint] and down = [pPoint, v20, v30]. An
    ''' exception also returns False, and the output lines may then be partly filled.
    ''' </summary>
    Public Shared Function splitPolyline(ByVal pPolyline As IPolyline, _
                                 ByVal pPoint As IPoint, _
                                 ByRef pLineUp As IPolyline, _
                                 ByRef pLineDown As IPolyline, _
                                 ByVal bCanSnapOnLine As Boolean) As Boolean
        Dim pPointOnLine As IPoint = Nothing
        Dim dist As Double
        Dim rightSide As Double
        Dim hasM As Boolean
        Dim pRelOP As IRelationalOperator
        Try
            'make sure the line crosses the point
            pRelOP = pPolyline
            ' With asRatio False, dist receives the distance along the line, measured from its
            ' start, of the point nearest pPoint. The vertex loop below compares each vertex
            ' against that distance.
            If pRelOP.Disjoint(pPoint) Then
                If bCanSnapOnLine Then
                    pPointOnLine = New Point
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointOnLine, dist, rightSide, hasM)
                End If
            Else
                pPointOnLine = New Point
                pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointOnLine, dist, rightSide, hasM)
            End If

            'create two new polylines
            If Not pPointOnLine Is Nothing Then
                pLineUp = New Polyline
                pLineDown = New Polyline

                'copy points to a new linestring until distance > point distance
                'when point is reached, add it as last point of first string, and should also be first point of newstring and last point of second newstring

                Dim pNewCurve As IPointCollection = pLineUp
                Dim pOriginalCurve As IPointCollection = pPolyline
                Dim pt As IPoint
                Dim curDist As Double
                Dim idx As Integer
                Dim ptCount As Integer

                ptCount = pOriginalCurve.PointCount - 1 ' split keep pPoint in last point of first string
                Dim inFirstString As Boolean = True
                ' A vertex whose distance equals dist exactly is not less than it. It therefore
                ' lands in pLineDown right after pPoint, which gives two coincident vertices when
                ' the split falls on an existing vertex. A split at distance 0 leaves pLineUp with
                ' pPoint as its only vertex.
                For idx = 0 To ptCount
                    pt = pOriginalCurve.Point(idx)
                    ' Each vertex's own distance along the line is found by projecting it back
                    ' onto pPolyline. The nearest point is passed as Nothing because only curDist
                    ' is needed.
                    pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pt, False, Nothing, curDist, rightSide, hasM)
                    If curDist < dist Then
                        pNewCurve.AddPoint(pt)
                    Else
                        ' 12/13/2012, here make sure split location point is in both new lines
                        If inFirstString Then
                            pNewCurve.AddPoint(pPoint)
                            pNewCurve = pLineDown
                            pNewCurve.AddPoint(pPoint)
                            inFirstString = False
                        End If
                        pNewCurve.AddPoint(pt)
                    End If
                Next

            End If

            Return Not pPointOnLine Is Nothing

        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Assigns each segment a rank of one more than the longest chain of segments flowing into it.
    ''' A segment flows into another when its to-node equals the other's from-node. Example:
    ''' headwaters A and B feed C, and C feeds D, which gives A=1, B=1, C=2 and D=3. The return
    ''' value is the number of passes run, or -1 when a field is missing. The Finally block assigns
    ''' the return value, so the early Exit Function still yields -1.
    ''' </summary>
    Private Function RiverRank(ByVal pFC As IFeatureClass, ByVal sFNodeFld As String, ByVal sTNodeFld As String, _
                           ByVal sRankFld As String) As Integer
        Dim FNodeFldIdx, TNodeFldIdx, RankFldIdx As Integer
        Dim loopcount As Integer = 0
        ' The loop ends once every feature is ranked or after 201 passes. Features on a cycle of
        ' node IDs never become rankable, so only this limit stops the loop in that case.
        Dim maxLoop As Integer = 200
        Dim loopN As Integer = 0

        ' An empty field name falls back to these default field names.
        If sFNodeFld = "" Then
            sFNodeFld = "FROMNODE"
        End If
        If sTNodeFld = "" Then
            sTNodeFld = "TONODE"
        End If
        If sRankFld = "" Then
            sRankFld = "RANK"
        End If


        Dim pCursor As IFeatureCursor = Nothing
        Try

            FNodeFldIdx = pFC.Fields.FindField(sFNodeFld)
            TNodeFldIdx = pFC.Fields.FindField(sTNodeFld)
            RankFldIdx = pFC.Fields.FindField(sRankFld)

            If FNodeFldIdx < 0 Or TNodeFldIdx < 0 Or RankFldIdx < 0 Then
                loopcount = -1
                Exit Function
            End If

            'initialize all Rank = 0

            pCursor = pFC.Search(Nothing, False)
            Dim pFeat As IFeature = pCursor.NextFeature
            Dim htCheckMark As Hashtable = New Hashtable ' true for ranking complete
            Dim htTNode As Hashtable = New Hashtable 'OID->TNodeID
            ' Every rank is reset to 0 and stored, so a stale rank from an earlier run cannot hide
            ' a segment from the rank = 0 query. The two hashtables are keyed by OID. htCheckMark
            ' holds 0 while a feature is unranked and 1 once it is ranked, and htTNode caches each
            ' feature's to-node.
            While Not pFeat Is Nothing
                pFeat.Value(RankFldIdx) = 0
                htCheckMark.Add(pFeat.OID, 0)
                htTNode.Add(pFeat.OID, pFeat.Value(TNodeFldIdx))
                pFeat.Store()
                pFeat = pCursor.NextFeature
            End While

            'from node with no income node =0.
            Dim pQF As IQueryFilter = New QueryFilterClass
            ' Each pass reads back only the segments still unranked, because ranks stored in
            ' earlier passes are no longer 0.
            pQF.WhereClause = sRankFld + "= 0"

            Dim tNode As Integer, fNode As Integer
            Dim bFlowInNodeNotYetComputeRank As Boolean
            Dim iMark As DictionaryEntry
            Dim compCount As Integer
            Dim passRanked As ArrayList = New ArrayList ' OIDs ranked in the current pass

            compCount = 0 ' count ranked.

            While (True)

                loopcount += 1
                'loop through pFC to know if any featuer's FromNode is the ToNode of current feature
                If Not pCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                End If
                pCursor = pFC.Search(pQF, False)
                pFeat = pCursor.NextFeature

                While Not pFeat Is Nothing
                    'check each from node has any tonode (then has torank) not computed
                    fNode = pFeat.Value(FNodeFldIdx)
                    bFlowInNodeNotYetComputeRank = False
                    ' This is a linear scan over all features for each candidate. A candidate is
                    ' deferred when any still-unranked segment ends at its from-node.
                    For Each iMark In htCheckMark
                        If CType(iMark.Value, Integer) = 0 Then ' not ranked yet
                            ' The hashtable keys and node values are converted to Integer here, so
                            ' a null or non-numeric node value throws and is reported by the Catch
                            ' below.
                            tNode = htTNode.Item(CType(iMark.Key, Integer))
                            If tNode = fNode Then
                                bFlowInNodeNotYetComputeRank = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not bFlowInNodeNotYetComputeRank Then ' assign rank by current loop
                        ' The pass number is the rank, because all upstream segments were ranked
                        ' in earlier passes.
                        pFeat.Value(RankFldIdx) = loopcount
                        pFeat.Store()

                        ' The mark is set after the pass, so a downstream segment read later in the
                        ' same cursor still sees this inflow as unranked.
                        passRanked.Add(pFeat.OID)
                        compCount += 1
                    End If

                    pFeat = pCursor.NextFeature
                End While

                ' Marks are committed only after the whole cursor has been read. This is why ranks
                ' grow by exactly one per pass along a chain.
                For Each rankedOID As Object In passRanked
                    htCheckMark.Item(rankedOID) = 1
                Next
                passRanked.Clear()

                ' compCount counts segments ranked across all passes. Equality with the total
                ' feature count means the whole network has been ranked.
                If compCount = htCheckMark.Count Then
                    Exit While
                End If
                loopN += 1
                If loopN > maxLoop Then
                    Exit While
                End If
            End While

        Catch ex As Exception
            MsgBox(Me.GetType.ToString + ex.ToString)

        Finally
            RiverRank = loopcount
            If (Not pCursor Is Nothing) Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Every input comes from htParams: the progress manager, map, message, layers, the ISBATCH
    ''' flag, USERPNT, the SEARCHDIST buffer distance and an optional USERPNTOID. On success,
    ''' C_WATERSHED and C_RIVERLINE are added to htParams and USERPNT is replaced by the point
    ''' snapped onto the river. Validation failures return False. In batch mode the failure text is
    ''' appended to C_MSG, separated by ", ". Otherwise it is shown in a message box.
    ''' </summary>
    Public Shared Function doRiverSplit(ByRef htParams As Hashtable) As Boolean

        Dim pApp As IApplication
        Dim pActiveView As IActiveView
        Dim pMap As IMap
        Dim pProgMgr As ApProgworkMgr
        Dim pUtils As ApUtilsGen

        Dim strMsg, strName As String
        Dim isBatchRun As Boolean
        Dim pLayers As ApLayers
        Dim pSubbasinLayer As ApLayer
        Dim pRiverLayer As ApLayer
        Dim pProjectPointLayer As ApLayer
        Dim cnt As Double

        Dim pRiverFC As IFeatureClass
        Dim pSubbasinFC As IFeatureClass
        Dim pRiverCursor As IFeatureCursor
        Dim pSpatialFilter As ISpatialFilter
        Dim pRiverLine As IFeature
        Dim pSubbasinFeat As IFeature
        Dim pSubbasinFL As IFeatureLayer
        Dim pBufferGeo As IGeometry
        Dim strMsg1 As String = ""
        Dim pUserPnt As IPoint
        Dim sUserPointOID As String

        Dim bRtn As Boolean = False

        Dim dDistAlongCurve As Double
        Dim dDistfrmCurve As Double
        Dim bRightSideWhenFromPnt2Line As Boolean

        Try
            pProgMgr = htParams.Item(HMSConfig.C_APPROGMGR)
            pUtils = pProgMgr.pUtils
            pApp = htParams.Item(HMSConfig.C_APPLICATION)
            pMap = htParams.Item(HMSConfig.C_MAP)
            pActiveView = pMap
            strMsg = CType(htParams.Item(HMSConfig.C_MSG), String)
            strName = CType(htParams.Item(HMSConfig.C_NAME), String)
            pLayers = CType(htParams.Item(pProgMgr.GetResString(ApConfigWork.ApKeyConstants.eLayers)), ApLayers)
            isBatchRun = CType(htParams.Item("ISBATCH"), Boolean)

            pUserPnt = htParams.Item("USERPNT")
            cnt = htParams.Item("SEARCHDIST")

            ' USERPNTOID is optional and only used to label messages. A failed conversion leaves
            ' it empty, and the messages then omit the OID.
            Try
                sUserPointOID = CType(htParams.Item("USERPNTOID"), String)
            Catch ex As Exception
                sUserPointOID = ""
            End Try

            'get layers
            pSubbasinLayer = pLayers.GetApLayerByTagName("Subbasin")
            ' When no layer is tagged River, the layer tagged Line2Profile supplies the lines
            ' instead.
            pRiverLayer = pLayers.GetApLayerByTagName("River")
            If pRiverLayer Is Nothing Then
                pRiverLayer = pLayers.GetApLayerByTagName("Line2Profile")
            End If
            pProjectPointLayer = pLayers.GetApLayerByTagName("ProjectPoint")


            'open layer's feature class
            pSpatialFilter = New SpatialFilter
            pSubbasinFL = pSubbasinLayer.pLayer
            pSubbasinFC = pSubbasinFL.FeatureClass

            ' The subbasin layer variable is reused here to reach the river feature class.
            pSubbasinFL = pRiverLayer.pLayer
            pRiverFC = pSubbasinFL.FeatureClass

            ' Within is tested with the point as the query geometry, so the search returns
            ' subbasin polygons that contain the user point.
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin

            pSpatialFilter.GeometryField = pSubbasinFC.ShapeFieldName
            pSpatialFilter.Geometry = pUserPnt
            pRiverCursor = pSubbasinFC.Search(pSpatialFilter, False)

            pSubbasinFeat = pRiverCursor.NextFeature

            Dim iFC As Integer

            ' No containing subbasin means the point is outside the study area, and the split
            ' stops.
            If pSubbasinFeat Is Nothing Then
                If sUserPointOID <> "" Then
                    strMsg1 = "Point OID= " + sUserPointOID + ": " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & vbCrLf & " is located outside of the study area."
                Else
                    strMsg1 = "Point: " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & vbCrLf & " is located outside of the study area."
                End If


                If isBatchRun = True Then
                    If strMsg = "" Then
                        strMsg = strMsg1
                    Else
                        strMsg = strMsg & ", " & strMsg1
                    End If
                    ApConfigBasic.HashtableAddValue(htParams, HMSConfig.C_MSG, strMsg, True)
                Else
                    MsgBox(strMsg1)
                End If
                Return False
            End If

            ' FeatureCount runs the same filter again. Any count above one means subbasins overlap
            ' at this point, and the split is refused because the target subbasin is ambiguous.
            iFC = pSubbasinFC.FeatureCount(pSpatialFilter)
            If iFC > 1 Then
                If sUserPointOID <> "" Then
                    strMsg1 = "Point OID= " + sUserPointOID + ": " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & " intersect with " + CType(iFC, String) + " watersheds."
                Else
                    strMsg1 = "Point: " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & " intersect with " + CType(iFC, String) + " watersheds."
                End If


                If isBatchRun = True Then
                    If strMsg = "" Then
                        strMsg = strMsg1
                    Else
                        strMsg = strMsg & ", " & strMsg1
                    End If
                    ApConfigBasic.HashtableAddValue(htParams, HMSConfig.C_MSG, strMsg, True)
                Else
                    MsgBox(strMsg1 & vbCrLf & "Zoom in further for the split.")
                End If
                Return False
            End If

            Dim pTopo As ITopologicalOperator
            'buffer user point with cnt
            pTopo = pUserPnt
            ' The buffer distance is in the units of the point's coordinate system.
            pBufferGeo = pTopo.Buffer(cnt)

            If ApConfigBasic.ProgDebugLevel = 1 Then
                pUtils.AddGraphicPolygon(pBufferGeo, pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", True, 0, False)
            End If

            'get river lines that intersects with buffer
            Marshal.ReleaseComObject(pRiverCursor)

            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpatialFilter.GeometryField = pRiverFC.ShapeFieldName
            pSpatialFilter.Geometry = pBufferGeo

            pRiverCursor = pRiverFC.Search(pSpatialFilter, False)
            pRiverLine = pRiverCursor.NextFeature

            ' When no river line falls inside the buffer, the subbasin is recorded and the
            ' line-based split takes over without a river line.
            If pRiverLine Is Nothing Then 'buffer too small, assume polyline split
                htParams.Add(HMSConfig.C_WATERSHED, pSubbasinFeat)
                Return doRiverSplitLine(htParams)
            End If

            ' Exactly one river line must meet the buffer. Several lines make the target line
            ' ambiguous, so a smaller view is requested.
            iFC = pRiverFC.FeatureCount(pSpatialFilter)
            If iFC > 1 Then
                If sUserPointOID <> "" Then
                    strMsg1 = "Point OID= " + sUserPointOID + ": " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & " intersect with " + CType(iFC, String) + " river lines."
                Else
                    strMsg1 = "Point: " + "x=" + CType(pUserPnt.X, String) & ",y=" & CType(pUserPnt.Y, String) & " intersect with " + CType(iFC, String) + " river lines."
                End If

                If isBatchRun = False Then
                    MsgBox(strMsg1 & vbCrLf & "Zoom in further for the split.")
                Else
                    If strMsg = "" Then
                        strMsg = strMsg1
                    Else
                        strMsg = strMsg & ", " & strMsg1
                    End If
                    ApConfigBasic.HashtableAddValue(htParams, HMSConfig.C_MSG, strMsg, True)
                End If
                Return False
            End If

            '06/10/2009, in case in batch mode, need to add Subbasin & Riverline to htParams
            htParams.Add(HMSConfig.C_WATERSHED, pSubbasinFeat)
            htParams.Add(HMSConfig.C_RIVERLINE, pRiverLine)
            'Use RiverLine may cause the problem that USERPNT is off of RiverLine.
            'use API, then need to replace param values in htParams for USERPNT!
            Dim pCurve As ICurve
            ' ShapeCopy is used so the query works on a copy rather than on the feature's own
            ' geometry.
            pCurve = pRiverLine.ShapeCopy
            Dim pDumpPnt As IPoint = New Point
            ' Only the nearest point on the river line, pDumpPnt, is used from this call. The two
            ' distance outputs and the side flag are not read afterwards.
            pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pUserPnt, _
                                                                                True, pDumpPnt, dDistfrmCurve, dDistAlongCurve, bRightSideWhenFromPnt2Line)

            ' The key is removed before it is added again, because Add would throw on the existing
            ' USERPNT key.
            htParams.Remove("USERPNT")
            htParams.Add("USERPNT", pDumpPnt)

            Return doRiverSplitPoint(htParams)

        Catch ex As Exception
            ' strMsg may still be Nothing if the failure happened before it was read. VB string
            ' concatenation treats Nothing as empty.
            If isBatchRun Then
                strMsg = strMsg & ", " + "doRiverSplit: " + ex.ToString
                ApConfigBasic.HashtableAddValue(htParams, HMSConfig.C_MSG, strMsg, True)
            Else
                MsgBox("doRiverSplit: " + ex.ToString)
            End If

            Return False

        Finally
            ' The cursor is released here on every path, including early returns. The earlier
            ' subbasin cursor was already released explicitly before the variable was reused.
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Fills the combo with the domain's descriptive names, not its codes, in domain order after
    ''' clearing any existing items. The first entry is then selected. That selection throws when
    ''' the domain has no codes.
    ''' </summary>
    Public Function PopulateComboBoxFromDomain(ByVal codedValueDomain As ICodedValueDomain, ByVal Combo As ComboBox) As Long
        Dim i As Integer
        Dim iDomainNameCount As Integer
        Dim rtnlCode As Long

        Dim cvd As ICodedValueDomain
        Dim s As String

        iDomainNameCount = codedValueDomain.CodeCount - 1

        If Combo.Items.Count > 0 Then
            Combo.Items.Clear()
        End If
        For i = 0 To iDomainNameCount
            Combo.Items.Add(codedValueDomain.Name(i))
        Next
        Combo.SelectedIndex = 0
        Return rtnlCode
    End Function

    ''' <summary>
    ''' Returns the code, as a string, of the first domain entry whose name matches DomainName,
    ''' ignoring case because of CompareMethod.Text. No match or any exception yields an empty
    ''' string.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal codedValueDomain As ICodedValueDomain, ByVal DomainName As String) As String
        Dim i As Integer
        Dim iDomainNameCount As Integer
        Dim rtnlModelName As String = ""
        Dim rtnlFindIt As Boolean

        Try

            iDomainNameCount = codedValueDomain.CodeCount - 1

            For i = 0 To iDomainNameCount
                If (StrComp(DomainName, codedValueDomain.Name(i), CompareMethod.Text) = 0) Then
                    rtnlFindIt = True
                    rtnlModelName = codedValueDomain.Value(i)
                    Exit For
                End If
            Next i

            If rtnlFindIt = False Then
                rtnlModelName = ""
            End If

        Catch ex As Exception

            rtnlModelName = ""
        Finally

        End Try

        Return rtnlModelName
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the table cannot be opened. CopyTableToWorkspace
    ''' uses this to decide whether to create the target table.
    ''' </summary>
    Public Function OpenTable(ByVal featureWorkSpace As IFeatureWorkspace, _
                            ByVal TableName As String) As ITable

        Try
            OpenTable = featureWorkSpace.OpenTable(TableName)
        Catch ex As Exception
            OpenTable = Nothing

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Matches the first table, in the workspace's enumeration order, whose name after its last dot
    ''' starts with TableName. Qualified names such as owner.Name therefore match Name. Because the
    ''' test is a prefix match, another table whose name begins with TableName can be returned
    ''' first. When nothing matches, or on any error, the result is Nothing.
    ''' </summary>
    Public Function OpenTableWithStartName(ByVal pFeatureWorkSpace As IFeatureWorkspace, _
                            ByVal TableName As String) As ITable

        Try
            Dim pws As IWorkspace
            pws = CType(pFeatureWorkSpace, IWorkspace)
            Dim pEnumDs As IEnumDataset
            pEnumDs = pws.Datasets(esriDatasetType.esriDTTable)
            Dim pDS As IDataset
            pDS = pEnumDs.Next
            Dim strSplit As String()
            Dim [iN] As Integer
            While Not pDS Is Nothing
                ' Splitting on the dot and taking the last element removes any database or owner
                ' qualifiers before the comparison.
                strSplit = pDS.Name.Split(".")
                [iN] = strSplit.Length
                If strSplit([iN] - 1).StartsWith(TableName) Then ' with owner
                    OpenTableWithStartName = CType(pDS, ITable)
                    Exit Function
                End If
                pDS = pEnumDs.Next
            End While

        Catch ex As Exception
            OpenTableWithStartName = Nothing

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the dataset cannot be opened.
    ''' </summary>
    Public Function OpenFeatureDataset(ByVal FeatureWorkSpace As IFeatureWorkspace, _
                            ByVal DatasetName As String) As IFeatureDataset

        Try

            OpenFeatureDataset = FeatureWorkSpace.OpenFeatureDataset(DatasetName)

        Catch ex As Exception
            OpenFeatureDataset = Nothing

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the feature class cannot be opened.
    ''' </summary>
    Public Function OpenFeatureClass(ByVal FeatureWorkSpace As IFeatureWorkspace, _
                            ByVal FeatureClassName As String) As IFeatureClass
        Try

            OpenFeatureClass = FeatureWorkSpace.OpenFeatureClass(FeatureClassName)

        Catch ex As Exception
            OpenFeatureClass = Nothing

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Appends the source rows selected by pQF, or all rows when pQF is Nothing, to TargetName. An
    ''' existing target table is reused, and its rows are kept. Otherwise the table is created from
    ''' a clone of the source fields and the source class IDs. Values are copied by field position,
    ''' so an existing target must have the same field order as the source. On an exception the
    ''' error is logged, the function returns Nothing and rows already stored stay in the target.
    ''' </summary>
    Public Function CopyTableToWorkspace(ByVal pWorkSpace As IFeatureWorkspace, _
                                     ByVal pTableSource As ITable, ByVal TargetName As String, Optional ByVal pQF As IQueryFilter = Nothing) As ITable
        Dim pFields As IFields
        Dim pCursor As ICursor
        Dim i As Integer


        Try
            pFields = pTableSource.Fields
            Dim pClone As IClone
            pClone = pFields

            ' OpenTable returns Nothing when the target is missing, which triggers creation on the
            ' next line.
            CopyTableToWorkspace = OpenTable(pWorkSpace, TargetName)
            If CopyTableToWorkspace Is Nothing Then
                CopyTableToWorkspace = pWorkSpace.createtable(TargetName, CType(pClone.Clone, IFields), pTableSource.CLSID, pTableSource.EXTCLSID, "")
            End If
            Dim pRow As IRow
            Dim pNewRow As IRow
            pCursor = pTableSource.Search(pQF, False)
            pRow = pCursor.NextRow
            Dim iField As Integer

            iField = pFields.FieldCount - 1
            While Not pRow Is Nothing
                pNewRow = CopyTableToWorkspace.CreateRow
                For i = 0 To iField
                    ' The field matching the target's object ID name is skipped because the
                    ' geodatabase assigns object IDs itself.
                    If StrComp(pFields.Field(i).Name, CopyTableToWorkspace.OIDFieldName, CompareMethod.Text) = 0 Then
                        'do not copy OID
                    Else
                        pNewRow.Value(i) = pRow.Value(i)
                    End If
                Next i
                pNewRow.Store()
                pRow = pCursor.NextRow
            End While

            Return CopyTableToWorkspace
        Catch ex As Exception
            ApConfig.Write2Log("Copy2TableWorkspace: " + ex.ToString, True, -1, True, "")
        Finally
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Walks the river network depth first from pFeature. The walk follows NextDownIDFld to the
    ''' feature whose KeyIDFld matches when tracing down, and the reverse link when tracing up. Each
    ''' found feature and its shape are stored under the running nRiverOrder key. pFeature itself is
    ''' not stored. Example: tracing down A→B→C from nRiverOrder 0 stores B at 1 and C at 2, and
    ''' leaves nRiverOrder at 3.
    ''' </summary>
    Public Shared Function TracingViaNextDownID(ByVal pProgMgr As ApProgworkMgr, ByVal pFeature As IFeature, _
                                                ByVal htFeatures As Hashtable, ByVal htRivers2D As Hashtable, _
                                                ByVal fcRiver As IFeatureClass, _
                                                ByRef nRiverOrder As Integer, _
                                                Optional ByVal NextDownIDFld As String = "NEXTDOWNID", _
                                                Optional ByVal KeyIDFld As String = "HYDROID", _
                                                Optional ByVal bTracingDown As Boolean = True, _
                                                Optional ByVal bShowGraphics As Boolean = False) As Boolean

        Dim strSearch As String
        Dim pRiverCursor As IFeatureCursor = Nothing
        Dim pNextRiver As IFeature
        Dim pQF As IQueryFilter
        Dim nSearchID As Integer
        Dim bResult As Boolean
        Dim t0 As Long

        t0 = DateTime.Now.Ticks
        Try

            ' The search direction decides which field supplies the ID and which field the query
            ' matches against.
            If bTracingDown Then
                nSearchID = pProgMgr.pUtils.GetValue(pFeature, NextDownIDFld)
                strSearch = KeyIDFld & "=" & CType(nSearchID, String)
            Else
                nSearchID = pProgMgr.pUtils.GetValue(pFeature, KeyIDFld)
                strSearch = NextDownIDFld & "=" & CType(nSearchID, String)
            End If

            pQF = New QueryFilterClass
            pQF.WhereClause = strSearch
            pRiverCursor = fcRiver.Search(pQF, False)
            pNextRiver = pRiverCursor.NextFeature

            'keep OID as downstream starts
            nRiverOrder = nRiverOrder + 1

            While Not pNextRiver Is Nothing
                'add next river in
                htFeatures.Add(nRiverOrder, pNextRiver)
                htRivers2D.Add(nRiverOrder, pNextRiver.Shape)

                If bShowGraphics Then
                    'debug
                    pProgMgr.pUtils.AddGraphicLine(pNextRiver.ShapeCopy, pProgMgr.pMap, 2, Nothing, 0, "tr", False, 0, True)
                End If
                ' The recursion shares nRiverOrder by reference. A failure deeper in the network
                ' stops the walk and skips any remaining features at this level.
                bResult = TracingViaNextDownID(pProgMgr, pNextRiver, htFeatures, htRivers2D, fcRiver, nRiverOrder, NextDownIDFld, KeyIDFld, bTracingDown, bShowGraphics)
                If Not bResult Then
                    Return False
                End If

                pNextRiver = pRiverCursor.NextFeature
            End While

            Return True

        Catch ex As Exception
            ApConfig.Write2Log("TracingViaNextDownID: " + ex.ToString, True, t0, True, "")
            Return False

        Finally
            ' Each recursion level keeps its own cursor open until its loop finishes, and releases
            ' it here.
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
        End Try

    End Function

End Class
