' Finds a comparable stream gage for a watershed and loads its statistics into the shared
' parameter table. FindSimilarGage reads the linear-reference layer, its selected OIDs and the
' watershed's reach code and measure from htParams. It then matches gage rows in the related
' tables through an OLE DB connection configured under GageFlows. The candidate station IDs are
' passed to a statistics Access database, opened with ACE 12.0 and falling back to Jet 4.0, to get
' drainage areas, names and regulation flags. One gage is chosen by drainage-area ratio, and its
' flows, record years and statistic label and type tables are written back into htParams. htParams
' is both input and output, and the statistic tables already in it are extended, so an upstream
' call and a downstream call on the same table add to one set of results.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Imports System.Data.OleDb
Imports System.Text
Imports System.IO
Imports System.Xml
Imports libStreamstatsDB

Partial Class ExtractParams

#Region "Find similar gage"

    ''' <summary>
    ''' Looks up gages on the reaches selected along the linear-referenced network and picks one
    ''' upstream (intDir 1) or downstream (intDir 2) by drainage-area ratio. Its lists, area,
    ''' station ID, statistic labels, flows and record years are written into htParams. The same
    ''' htParams is returned on every path except a failed statistics-database open, which returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function FindSimilarGage(pMap As ESRI.ArcGIS.Carto.IMap, intDir As Integer, _
ByVal htParams As Hashtable, _
Optional ByVal sRelatedLayers As String = "", _
Optional ByVal bUseRegulatedStation As Boolean = False, _
Optional ByRef bIsRegulated As Boolean = False, _
Optional ByRef exmessage As String = "", _
Optional ByRef messages As IGPMessages = Nothing) As Hashtable
        Dim dtCurrent As DateTime = DateTime.Now
        Dim tickStart As Long = dtCurrent.Ticks
        Dim lngLogFlags As Long

        ' jf holds the shared program manager from ApConfigWork. Every configuration lookup below
        ' goes through it, both the GageFlows and WshParams function parameters and the network's
        ' layers node.
        Dim jf As ApProgworkMgr
        Dim localUtils As ApUtils

        Dim strAreaTag As String
        Dim strHuID As String = ""


        Dim apAllLayers As ApLayers

        Dim strLayerName As String

        ' htName2FC maps layer names to feature classes. It is read from the htParams key
        ' htLayerName2FC and indexed by the linear-reference layer's Name to get pFC.
        Dim htName2FC As Hashtable
        Dim apRelatedLayers As ApLayers
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeat As IFeature
        ' intOIDS holds the OIDs of the selected features on the linear-reference layer. It is
        ' read from htParams under that layer's Name and passed to GetFeatures to walk the
        ' selection.
        Dim intOIDS() As Integer

        Dim strReach As String
        Dim dblMeasure As Double

        ' intReachF is the index of the LinearRefCode-tagged field in pFC. It keeps its default of
        ' 0 when the layer has no field with that tag, and pFeat.Value then reads field 0.
        Dim intReachF As Long

        Dim bUseReach As Boolean
        Dim strTmp As String

        Dim strWhereClause As String

        Dim pCursor As ICursor
        Dim lngSubtypeIdx As Long

        Dim intRows As Integer

        Dim strGageWhere As String

        ' dblBestDist holds the drainage area of the chosen gage, and that area is published as
        ' the StationArea entry. strBestGage and strBestRegulated hold the same gage's STAID and
        ' ISREGULATED text. All three change only when a station passes the ratio test.
        Dim dblBestDist As Double
        Dim strBestGage As String
        Dim strBestRegulated As String

        Dim strSql As String

        Dim strStaID As String
        Dim strStationName As String
        Dim strStationID As String
        Dim strGage As String

        Dim strDesLbl As String

        Dim strWhereGage As String
        Dim strConnectionString As String
        Dim dbConnection As System.Data.OleDb.OleDbConnection = Nothing
        Dim dbDataReader As System.Data.OleDb.OleDbDataReader = Nothing

        ' arrCF holds the entries of sRelatedLayers after splitting on commas. Spaces around each
        ' entry are kept here and removed only when the entry is compared with the layer names.
        Dim arrCF() As String

        Dim pApLayer As ApLayer

        Dim strYearsRec As String

        Dim pFldReach As ApField = Nothing
        Dim pFldMeasure As ApField = Nothing

        Dim indArr As Integer

        Dim strAreaWhere As String


        Dim pFC As IFeatureClass

        Dim pGLayer As ApLayer
        ' colOIDS holds one slot per gage row counted in the related table. A slot is filled from
        ' OBJECTID or OID only when bUseOIDs is set, and otherwise it stays 0. The array is stored
        ' as the GageOIDS entry.
        Dim colOIDS() As Integer
        Dim nssOleDbConnString As String
        Dim nssConn As System.Data.OleDb.OleDbConnection = Nothing
        Dim nssReader As System.Data.OleDb.OleDbDataReader = Nothing
        Dim nssCommand As OleDbCommand
        ' dblCurrentHucArea is the watershed drainage area and serves as the denominator of every
        ' ratio. dblBestRatio tracks the best ratio found so far for the requested direction.
        Dim dblCurrentHucArea As Double
        Dim dblBestRatio As Double
        ' uslNames, uslArea and uslHucs together build the ordered gage list. uslArea is sorted,
        ' each sorted area is mapped back through uslHucs to its pipe-delimited row, and that row
        ' is placed in uslNames in the direction's order.
        Dim uslNames() As String
        Dim uslHucs As Hashtable
        Dim uslArea() As Double
        Dim numberOfRows As Integer

        Dim dblAreas As Double
        Dim dblRatios As Double
        Dim strStationRegulated As String

        Dim uslStatisticType As String
        Dim uslStatisticValue As String
        Dim uslStatLabelID As String

        Dim strStatLabelWhere As String
        ' hmStatLabel maps a label ID to its STATLABEL code, and hmStatLabelDesc maps the ID to
        ' its STATISTICLABEL text. hmStatLabelandDesc maps the STATLABEL code to that text, and
        ' hmStatType maps the label ID to its STATISTICTYPECODE.
        Dim hmStatLabel As Hashtable
        Dim hmStatLabelDesc As Hashtable
        Dim hmStatLabelandDesc As Hashtable
        Dim hmStatType As Hashtable

        ' hmStatTypeandDesc maps a STATLABEL code to its type code. hmStatTypeDesc maps a type
        ' code to the STATISTICTYPE name, and hmStatTypeValue maps the type code to the scaled
        ' STATISTICTYPEID.
        Dim hmStatTypeandDesc As Hashtable
        Dim hmStatTypeDesc As Hashtable
        Dim hmStatTypeValue As Hashtable

        Dim dblStatTypeID As Double
        Dim uslStatLabelDesc As String


        Dim strSecondWhere As String


        ' hmStationFlows and hmStationYears are both keyed by statistic label ID. They hold the
        ' chosen gage's STATISTICVALUE and YEARSREC, and they are created fresh on each call.
        Dim hmStationFlows As Hashtable
        Dim strUnitID As String

        Dim hmStationYears As Hashtable
        ' An exception that no inner handler catches reaches the outer Catch. That handler logs it
        ' and copies it to exmessage and messages, and the method then returns htParams from the
        ' last line.
        Try

            ' Cleared first so every early return reports not regulated. Only a chosen gage whose
            ' ISREGULATED is "YES" sets it back to True.
            bIsRegulated = False

            ' ApConfigWork.apProgMgr must already be initialised before this call. Its utilities
            ' object is taken here, and the configuration lookups below read from the same
            ' manager.
            jf = ApConfigWork.apProgMgr
            localUtils = jf.pUtils

            '**Getting layers by tags for the specific network***
            apAllLayers = New ApLayers()
            ' apRelatedLayers is filled only with the child layers that match sRelatedLayers. When
            ' sRelatedLayers is blank it stays empty, and no gage search runs.
            apRelatedLayers = New ApLayers
            bUseReach = False


            ' The linear-reference layer is an ApLayer stored in htParams. When it is absent, the
            ' feature-class lookup and the reach field index are skipped, and pFC and intReachF
            ' keep their defaults.
            pGLayer = ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing, True)
            If Not pGLayer Is Nothing Then
                strLayerName = pGLayer.Name

                htName2FC = ApConfigBasic.HashtableGetValue(htParams, "htLayerName2FC", Nothing, True)
                If htName2FC IsNot Nothing Then
                    ' The feature class is taken from the name table by the layer's Name, and no
                    ' workspace is opened here.
                    pFC = ApConfigBasic.HashtableGetValue(htName2FC, strLayerName, Nothing, True)
                End If

                ' This return adds only a warning; no RETURNCODE is set.
                If pFC Is Nothing Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("Find Similar Gages: fclinearref is nothing.")
                    End If
                    Return htParams
                End If
                ' Field indexes are refreshed against this feature class before the reach field
                ' index is read, so intReachF matches pFC's field order.
                pGLayer.Fields.UpdateFieldsIndex(pFC)
                ' The field tagged LinearRefCode in the layer's configuration holds each selected
                ' feature's reach code, and it is read in the selection loop below.
                pFldReach = pGLayer.Fields.GetApFieldByTagName("LinearRefCode")

                If Not pFldReach Is Nothing Then
                    intReachF = pFldReach.index
                End If
            End If


            ' LinearRefCode takes precedence; REACHCODE is used only when LinearRefCode is empty.
            strReach = ApConfigBasic.HashtableGetString(htParams, "LinearRefCode", "")

            If strReach = "" Then
                strReach = ApConfigBasic.HashtableGetString(htParams, "REACHCODE", "")
            End If

            ' Measure defaults to 0 when the key is absent.
            strTmp = ApConfigBasic.HashtableGetDouble(htParams, "Measure", 0)
            ' A numeric value is copied into dblMeasure, and otherwise dblMeasure stays 0. The
            ' measure is used only in the SQL test against the watershed's own reach.
            If IsNumeric(strTmp) Then
                dblMeasure = strTmp
            End If

            ' Without a reach code the search is skipped, and only MINDARATIO and MAXDARATIO are
            ' added to htParams.
            If strReach <> "" Then
                bUseReach = True
            End If

            ' NetworkName chooses the layer set. It is matched against the TagName attribute of a
            ' layers node under the GageFlows function configuration.
            strHuID = ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")

            '*Checking the existence of networklayers node. If it 
            '* does not exist then return an error to the user.
            Dim pNode As XmlNode
            ' NetworkName is placed inside a single-quoted XPath predicate, so a name containing a
            ' single quote gives a different expression. For example, NetworkName N1 gives the
            ' predicate [@TagName='N1'].
            pNode = jf.GetFunctionParamNode(ApConfig.ConfigNodeName(""), _
                                                               "GageFlows", _
                                                               ApConfigWork.K_LayersNode & "[@TagName='" & strHuID & "']", _
                                                               "", "")


            ' The network's layer node is looked up by a TagName equal to NetworkName. A missing
            ' node is reported through RETURNCODE and RETURNMSG.
            If pNode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & strHuID & " not found.", False)
                Return htParams
            End If


            '/*Loading the specified layers for the specific network*/
            apAllLayers = ApConfigWork.apProgMgr.GetApLayers(pNode, "TagName")

            Dim dblDARatioMin As Double
            Dim dblDARatioMax As Double

            ' The ratio limits fall back to 0.5 and 1.5 when the parameter is missing,
            ' non-numeric, or the lookup throws. The effective values are written back to htParams
            ' so callers see the limits actually applied.
            Try
                strTmp = jf.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                "GageFlows", "MINDARATIO", "", "")
                If IsNumeric(strTmp) Then
                    dblDARatioMin = CDbl(strTmp)
                Else
                    dblDARatioMin = 0.5
                End If
            Catch ex As Exception
                dblDARatioMin = 0.5
            End Try

            Try
                strTmp = jf.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                "GageFlows", "MAXDARATIO", "", "")
                If IsNumeric(strTmp) Then
                    dblDARatioMax = CDbl(strTmp)
                Else
                    dblDARatioMax = 1.5
                End If
            Catch ex As Exception
                dblDARatioMax = 1.5
            End Try
            ' Both limits are written with the overwrite flag. A later call for the other
            ' direction therefore replaces them rather than adding a second pair.
            ApConfigBasic.HashtableAddValue(htParams, "MINDARATIO", dblDARatioMin, True)
            ApConfigBasic.HashtableAddValue(htParams, "MAXDARATIO", dblDARatioMax, True)


            ' The whole gage search sits inside this test. When no reach code was found, control
            ' goes straight to Finally and then to the final return.
            If bUseReach = True Then


                '******************User-specified search is defined only for GageControlTypes file at the moment**********************
                If Not Trim(sRelatedLayers) = "" Then
                    '********************************************************************************************
                    If Not pGLayer.ApLayers Is Nothing Then
                        ' From here the child layers of the linear-reference layer replace the
                        ' network layers loaded above.
                        apAllLayers = pGLayer.ApLayers

                        ' When the linear-reference layer has no child layers, nothing is searched
                        ' and htParams carries only the ratio limits.
                        If apAllLayers.Count > 0 Then
                            ' sRelatedLayers is a comma-separated list. Each entry is matched
                            ' trimmed and case-insensitively against a layer's Name, AliasName or
                            ' TagName.
                            arrCF = sRelatedLayers.Split(",")

                            ' Every child layer is tested against every entry in arrCF. A matching
                            ' layer is added to apRelatedLayers under its own Name.
                            For Each pApLayer In apAllLayers.Values
                                For Each strTmp In arrCF
                                    'Find the table for the layer control file
                                    If Trim(UCase(pApLayer.Name)) = Trim(UCase(strTmp)) Or _
                                        Trim(UCase(pApLayer.AliasName)) = Trim(UCase(strTmp)) Or Trim(UCase(pApLayer.TagName)) = Trim(UCase(strTmp)) Then
                                        apRelatedLayers.Add(pApLayer, pApLayer.Name)
                                    End If
                                Next 'from alllayers
                            Next 'all layers

                            '******************************Loop through the related tables to find matching VALUE rows*************************************

                            strStationID = ""

                            ' The selected features' OIDs are stored in htParams under the
                            ' linear-reference layer's name. With no selection there is nothing to
                            ' search.
                            intOIDS = CType(ApConfigBasic.HashtableGetValue(htParams, pGLayer.Name, Nothing, True), Integer())


                            ' A missing selection entry returns at this point, before either
                            ' database connection is opened.
                            If intOIDS Is Nothing Then
                                Return htParams

                            End If

                            ' Passing False for recycling makes each NextFeature call return its
                            ' own feature object. Values read from pFeat therefore belong to that
                            ' feature alone.
                            pFeatCur = pFC.GetFeatures(intOIDS, False)
                            pFeat = pFeatCur.NextFeature
                            indArr = 0


                            ' arrReachCode holds the reach codes of the other selected features.
                            ' List.Contains compares them exactly, so the reach values read from a
                            ' related table must match them character for character.
                            Dim arrReachCode As New List(Of String)

                            ' Collects the reach codes of the selected features other than the
                            ' watershed's own reach. Duplicates are kept.
                            Do While Not pFeat Is Nothing
                                If Not intOIDS Is Nothing Then
                                    ' Only the feature's value is trimmed for the comparison with
                                    ' strReach. The value added to the list is the untrimmed text.
                                    strTmp = pFeat.Value(intReachF)
                                    If Not Trim(strTmp) = strReach Then
                                        arrReachCode.Add(strTmp)
                                    End If

                                End If
                                pFeat = pFeatCur.NextFeature
                            Loop

                            If Not pFeatCur Is Nothing Then
                                ' Set to Nothing after release so the Finally block does not
                                ' release it again.
                                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                                pFeatCur = Nothing
                            End If


                            If Not apRelatedLayers Is Nothing Then
                                If apRelatedLayers.Count > 0 Then


                                    '********Getting the Connection String to the table Gageflows
                                    strTmp = jf.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                    "GageFlows", ApConfigWork.K_VectorLocation, "", "")
                                    strConnectionString = strTmp


                                    ' The connection is constructed before the Try. A connection
                                    ' string that the constructor rejects is therefore caught by
                                    ' the outer handler, and a failure in Open is caught by the
                                    ' exConn handler below.
                                    dbConnection = New OleDbConnection(strConnectionString)
                                    Try
                                        dbConnection.Open()

                                        ' The related layers are queried one after another over
                                        ' the same connection. strStationID, strWhereClause, the
                                        ' best-gage variables and the htParams keys all carry over
                                        ' between layers, so a later layer can overwrite what an
                                        ' earlier one wrote.
                                        For Each pApLayer In apRelatedLayers.Values
                                            If Not pApLayer Is Nothing Then

                                                ' LinearRefCode and Measure are now looked up in the
                                                ' related layer's own field configuration. The
                                                ' variables that held the linear-reference layer's
                                                ' field are reused for this.
                                                pFldReach = pApLayer.Fields.GetApFieldByTagName("LinearRefCode")
                                                pFldMeasure = pApLayer.Fields.GetApFieldByTagName("Measure")


                                                Dim pFldStationID As ApField = pApLayer.Fields.GetApFieldByTagName("StationID")

                                                Dim sbStationID As StringBuilder

                                                ' The first pass reads only the reach column of
                                                ' every row in the table named by the layer's Name.
                                                ' It finds which of the other selected reaches
                                                ' appear in that table.
                                                Dim sQuery As String = "SELECT " & pFldReach.Name & " FROM " & pApLayer.Name
                                                Dim pCommand As New OleDbCommand(sQuery, dbConnection)
                                                ' A CommandTimeout of 0 makes the command wait
                                                ' without limit.
                                                pCommand.CommandTimeout = 0
                                                dbDataReader = pCommand.ExecuteReader()

                                                sbStationID = Nothing

                                                ' Every row whose reach code is in the selected list
                                                ' adds one entry, so a reach with several rows
                                                ' appears several times in the list.
                                                Do While dbDataReader.Read()
                                                    strTmp = dbDataReader.GetValue(dbDataReader.GetOrdinal(pFldReach.Name))

                                                    If arrReachCode.Contains(strTmp) Then
                                                        If sbStationID Is Nothing Then
                                                            sbStationID = New StringBuilder
                                                            ' The codes are joined without quotes. For example,
                                                            ' the reaches 101 and 102 give the text 101,102,
                                                            ' which is placed as it stands inside the IN
                                                            ' parentheses.
                                                            sbStationID.Append(strTmp)
                                                        Else
                                                            sbStationID.Append(",")
                                                            sbStationID.Append(strTmp)
                                                        End If

                                                    End If

                                                Loop

                                                ' When the table has no matching rows, strStationID
                                                ' keeps the value set for an earlier related layer,
                                                ' or "" for the first one.
                                                If Not sbStationID Is Nothing Then
                                                    strStationID = sbStationID.ToString
                                                End If
                                                ' The reader is closed before the same connection
                                                ' runs the count and select commands below.
                                                dbDataReader.Close()
                                                sbStationID = Nothing

                                                ' When the related layer lacks either tagged field,
                                                ' strWhereClause is not rebuilt and keeps any text
                                                ' from an earlier layer.
                                                If Not pFldReach Is Nothing AndAlso Not pFldMeasure Is Nothing Then
                                                    ' intDir selects the measure test on the watershed's
                                                    ' own reach: 1 keeps gages at or above the measure
                                                    ' (upstream), 2 keeps those at or below it
                                                    ' (downstream), and 3 applies no measure test.
                                                    Select Case intDir
                                                        ' The Integer intDir is compared with string
                                                        ' literals here. Visual Basic converts between them,
                                                        ' so the values 1, 2 and 3 match these cases.
                                                        Case "1"
                                                            strWhereGage = " >= "
                                                            strDesLbl = "Upstream"
                                                        Case "2"
                                                            strWhereGage = " <= "
                                                            strDesLbl = "Downstream"
                                                        Case "3"
                                                            strWhereGage = ""
                                                            strDesLbl = "Both upstream and downstream"

                                                    End Select


                                                    If Not strWhereGage = "" Then
                                                        ' The measure is formatted with the current culture,
                                                        ' so a decimal comma is swapped for a point before
                                                        ' it goes into the SQL text. Example: 42,5 becomes
                                                        ' 42.5, giving "... and MEASURE >= 42.5".
                                                        strGage = CType(dblMeasure, String)
                                                        strGage = Replace(strGage, ",", ".")
                                                        If Not Trim(strStationID) = "" Then
                                                            ' Every branch contains exactly one ? placeholder.
                                                            ' OLE DB parameters are positional, so the single
                                                            ' @reach value added later fills it whatever its
                                                            ' name. The IN list holds the other selected
                                                            ' reaches, whose gages are taken at any measure.
                                                            strWhereClause = pFldReach.Name & " in (" & strStationID & ") or (" & _
                                                          pFldReach.Name & "=? and " & pFldMeasure.Name & strWhereGage & strGage & ")  "
                                                        Else
                                                            ' For example, with reach field REACHCODE, measure
                                                            ' field MEASURE, direction 1, measure 42.5 and no
                                                            ' other reaches, the clause is (REACHCODE=? and
                                                            ' MEASURE >= 42.5).
                                                            strWhereClause = "(" & pFldReach.Name & "=? and " & pFldMeasure.Name & strWhereGage & strGage & ")  "
                                                        End If
                                                    Else
                                                        If Not Trim(strStationID) = "" Then
                                                            ' For direction 3 the placeholder joins the IN list,
                                                            ' so reaches 101 and 102 give REACHCODE in
                                                            ' (101,102,?), and the watershed's own reach matches
                                                            ' at any measure.
                                                            strWhereClause = pFldReach.Name & " in (" & strStationID & ",?) "
                                                        Else
                                                            strWhereClause = pFldReach.Name & "=?"
                                                        End If
                                                    End If

                                                End If


                                                indArr = 0
                                                Try

                                                    ' The rows are counted first so the OID array can be
                                                    ' sized before reading.
                                                    strSql = "SELECT COUNT(*) FROM " & pApLayer.Name & " WHERE " & strWhereClause

                                                    pCommand = New OleDbCommand(strSql, dbConnection)
                                                    pCommand.CommandTimeout = 0
                                                    pCommand.Parameters.AddWithValue("@reach", strReach)

                                                    ' ExecuteScalar returns the count as an Object, and
                                                    ' CType converts it to Integer. When the count query
                                                    ' throws, a warning is added and intRows keeps its
                                                    ' earlier value, which is 0 for the first layer.
                                                    intRows = CType(pCommand.ExecuteScalar(), Integer)
                                                Catch exSql As Exception
                                                    If Not messages Is Nothing Then
                                                        messages.AddWarning("Find similar gages " & strSql & " " & exSql.ToString)
                                                    End If
                                                End Try

                                                ' With no counted rows, the gage read and the
                                                ' statistics-database step are skipped for this
                                                ' layer.
                                                If intRows > 0 Then
                                                    Try
                                                        ' This query uses the same WHERE text and the same
                                                        ' bound reach as the count. It therefore returns the
                                                        ' rows that were counted, unless the table changes
                                                        ' between the two commands.
                                                        Dim strSelect As String = "SELECT * FROM " & pApLayer.Name & " WHERE " & strWhereClause

                                                        pCommand = New OleDbCommand(strSelect, dbConnection)
                                                        pCommand.CommandTimeout = 0
                                                        pCommand.Parameters.AddWithValue("@reach", strReach)
                                                        dbDataReader = pCommand.ExecuteReader()

                                                        Dim oidFld As Integer

                                                        If Not dbDataReader Is Nothing Then
                                                            ' Station IDs come from the column tagged StationID
                                                            ' in the related layer's field config.
                                                            oidFld = dbDataReader.GetOrdinal(pFldStationID.Name)
                                                        End If

                                                        indArr = 0
                                                        strGageWhere = ""

                                                        ' bUseOIDs decides whether colOIDS is filled.
                                                        ' oidIDFld stays -1 when neither the OBJECTID nor
                                                        ' the OID column exists.
                                                        Dim bUseOIDs As Boolean = False
                                                        Dim oidIDFld As Integer
                                                        oidIDFld = -1
                                                        Try
                                                            ' GetOrdinal throws when the column is absent. The
                                                            ' empty Catch lets the code try OBJECTID first and
                                                            ' then OID; bUseOIDs is set only when one of them is
                                                            ' found.
                                                            oidIDFld = dbDataReader.GetOrdinal("OBJECTID")
                                                            ' lngSubtypeIdx keeps its default of 0 in this
                                                            ' method. This test therefore passes whenever
                                                            ' GetOrdinal found the column.
                                                            If lngSubtypeIdx > -1 Then
                                                                bUseOIDs = True
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                        If Not bUseOIDs Then
                                                            Try
                                                                oidIDFld = dbDataReader.GetOrdinal("OID")
                                                                If lngSubtypeIdx > -1 Then
                                                                    bUseOIDs = True
                                                                End If
                                                            Catch ex As Exception

                                                            End Try
                                                        End If


                                                        ' colOIDS is sized from the COUNT(*) result. The
                                                        ' SELECT below must return no more rows than that
                                                        ' count; an extra row overruns the array and is
                                                        ' caught by the surrounding handler.
                                                        ReDim colOIDS(intRows - 1)

                                                        ' A single pass builds both the quoted station list
                                                        ' and the OID array, and indArr counts the rows
                                                        ' read.
                                                        Do While dbDataReader.Read
                                                            '*****************Got a matching record*********************************************************

                                                            If strGageWhere = "" Then
                                                                ' Station IDs are quoted and comma-joined for the IN
                                                                ' lists below, for example 'A1','B2'.
                                                                strGageWhere = "'" & dbDataReader.GetValue(oidFld) & "'"
                                                            Else
                                                                strGageWhere = strGageWhere & ",'" & dbDataReader.GetValue(oidFld) & "'"
                                                            End If

                                                            If bUseOIDs = True Then
                                                                ' GetValue returns an Object, which is converted to
                                                                ' Integer when it is stored in the OID array.
                                                                colOIDS(indArr) = dbDataReader.GetValue(oidIDFld)
                                                            End If  'If bUseOIDs = True Then
                                                            indArr = indArr + 1
                                                        Loop


                                                        dbDataReader.Close()


                                                        ' The statistics-database step runs only when at
                                                        ' least one station ID was read from the related
                                                        ' table.
                                                        If Not strGageWhere = "" Then
                                                            Dim objExtr As ExtractParams
                                                            objExtr = New ExtractParams()
                                                            '************prepare area default sorting rule*************
                                                            'Determine upstream or downstream stations
                                                            'Obtain lists of stations and station areas
                                                            'Retrieve attributes for each station in the list
                                                            'get first selected field - it is expected to be an area

                                                            Dim NSSDBDataPath As String
                                                            ' The statistics database path comes from the
                                                            ' WshParams function. When it is blank,
                                                            ' StreamStatsDB.mdb under the application path is
                                                            ' used.
                                                            NSSDBDataPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                              "WshParams", "NSSDBDataPath", "", "")

                                                            strAreaWhere = ""

                                                            ' strAreaWhere is cleared just above, so this branch
                                                            ' runs on every pass and always builds the ACE
                                                            ' connection string.
                                                            If strAreaWhere = "" Then
                                                                'Try to obtain connection using ACE OLEDB 12.0 provider

                                                                nssOleDbConnString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                                                                If Trim(NSSDBDataPath) = "" Then
                                                                    ' Default for NSSDBDataPath
                                                                    NSSDBDataPath = ApConfig.AppPath() & "StreamStatsDB.mdb"
                                                                End If
                                                                ' The file name is appended directly to
                                                                ' ApConfig.AppPath() with no separator added between
                                                                ' them. The same path is reused for the Jet attempt.
                                                                nssOleDbConnString &= "Data Source=" & NSSDBDataPath
                                                            End If
                                                            ' The value 8 in lngLogFlags controls whether the
                                                            ' connection string is written to the log.
                                                            If (lngLogFlags And 8) = 8 Then
                                                                ApConfig.Write2Log("NSSConnection string: " & nssOleDbConnString, False, -1, True, "", Nothing)
                                                            End If
                                                            ' The ACE 12.0 provider is tried first; the Jet 4.0
                                                            ' provider is used only when that open throws.
                                                            nssConn = New OleDbConnection
                                                            nssConn.ConnectionString = nssOleDbConnString
                                                            Try
                                                                nssConn.Open()
                                                            Catch exOpenFirst As Exception
                                                                'Try to obtain connection by Jet OLEDB 4.0 provider
                                                                Try
                                                                    nssOleDbConnString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                                                                    nssOleDbConnString &= "Data Source=" & NSSDBDataPath
                                                                    ' The failed ACE connection is disposed before a new
                                                                    ' connection is built for the Jet attempt.
                                                                    nssConn.Dispose()
                                                                    nssConn = New OleDbConnection
                                                                    nssConn.ConnectionString = nssOleDbConnString
                                                                    nssConn.Open()
                                                                Catch exOpenSecond As Exception
                                                                    Dim strMsg As String = "Could not open connection " & nssOleDbConnString & "." & vbCrLf & _
                                                                      "Check the XML parameter " & ApConfigWork.K_ApFunction & "(WshParams)/NSSDBDataPath."
                                                                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Find Similar Gages: " & strMsg, False)
                                                                    ' htParams is returned with the RETURNMSG written
                                                                    ' just above. The Finally block still runs first.
                                                                    Return htParams
                                                                End Try
                                                            End Try
                                                            ' The queries run only when the connection is open,
                                                            ' which holds after either Open succeeds.
                                                            If nssConn.State = ConnectionState.Open Then
                                                                '****with streamstats db
                                                                'Get amounts in square miles by selection using the station IDs in list
                                                                strSql = "SELECT STAID, STATISTICVALUE FROM STATISTIC WHERE STATISTICLABELID = 73 AND STAID in (" & strGageWhere & ")"
                                                                nssReader = (New OleDbCommand(strSql, nssConn)).ExecuteReader
                                                                numberOfRows = 0
                                                                Dim hmAreas As New Hashtable
                                                                ' numberOfRows counts every row read. hmAreas
                                                                ' receives one entry per station ID, so it can hold
                                                                ' fewer entries than numberOfRows.
                                                                Do While nssReader.Read
                                                                    numberOfRows += 1
                                                                    strStaID = CStr(nssReader("STAID"))
                                                                    strAreaTag = CStr(nssReader("STATISTICVALUE"))
                                                                    ApConfigBasic.HashtableAddValue(hmAreas, strStaID, strAreaTag, False)

                                                                Loop
                                                                ' The reader is closed and cleared before the next
                                                                ' command runs on nssConn. This keeps a single
                                                                ' reader open on that connection at a time.
                                                                If Not nssReader Is Nothing Then
                                                                    If Not nssReader.IsClosed Then
                                                                        nssReader.Close()
                                                                    End If
                                                                    nssReader = Nothing
                                                                End If

                                                                Dim hmLabels As New Hashtable
                                                                Dim hmDescriptions As New Hashtable
                                                                Dim strStatStationID As String
                                                                ' With no candidate rows only a log line is written.
                                                                ' uslNames stays Nothing and no best gage is set,
                                                                ' and the later statistic queries run with an empty
                                                                ' station ID.
                                                                If hmAreas.Count = 0 Then
                                                                    ApConfig.Write2Log("No " & strDesLbl & " station found", False, -1, True, "", Nothing)
                                                                ElseIf hmAreas.Count > 0 Then
                                                                    'Get attribute values for each location based on station ID 
                                                                    strSql = "SELECT STAID, STATIONNAME, ISREGULATED FROM STATION WHERE STAID in (" & strGageWhere & ")"
                                                                    nssReader = (New OleDbCommand(strSql, nssConn)).ExecuteReader
                                                                    Do While nssReader.Read
                                                                        strStatStationID = CStr("" & nssReader("STAID"))
                                                                        strStationName = CStr("" & nssReader("STATIONNAME"))
                                                                        strStationRegulated = CStr("" & nssReader("ISREGULATED"))
                                                                        ' hmLabels maps a station ID to its ISREGULATED
                                                                        ' text, and hmDescriptions maps it to its name.
                                                                        ' Prefixing with "" turns DBNull values into empty
                                                                        ' strings before CStr.
                                                                        ApConfigBasic.HashtableAddValue(hmLabels, strStatStationID, strStationRegulated, False)
                                                                        ApConfigBasic.HashtableAddValue(hmDescriptions, strStatStationID, strStationName, False)
                                                                    Loop
                                                                    If Not nssReader Is Nothing Then
                                                                        If Not nssReader.IsClosed Then
                                                                            nssReader.Close()
                                                                        End If
                                                                        nssReader = Nothing
                                                                    End If

                                                                    ' Arrays declared with hmAreas.Count as upper bound
                                                                    ' have Count+1 slots. Slot 0 is reserved for the
                                                                    ' header row written below, and stations go into
                                                                    ' slots 1..Count.
                                                                    uslNames = New String(hmAreas.Count) {}
                                                                    uslArea = New Double(hmAreas.Count) {}
                                                                    uslHucs = New Hashtable
                                                                    Dim strTmpAreaTag As String
                                                                    ' AREATAG holds the name of the htParams key that
                                                                    ' stores the watershed area, not the area itself.
                                                                    strTmpAreaTag = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")
                                                                    ' The watershed area is read from htParams under the
                                                                    ' key named by AREATAG. A missing value converts to
                                                                    ' 0, and with an area of 0 no ratio is computed and
                                                                    ' no gage is chosen.
                                                                    dblCurrentHucArea = CDbl(ApConfigBasic.HashtableGetValue(htParams, strTmpAreaTag, Nothing, True))
                                                                    ' The watershed area used as the denominator is
                                                                    ' published as WatershedArea, so callers can see
                                                                    ' which area the ratios were based on.
                                                                    ApConfigBasic.HashtableAddValue(htParams, "WatershedArea", dblCurrentHucArea, False)
                                                                    ' Both directions start the best ratio at the
                                                                    ' configured limit. Upstream keeps the largest ratio
                                                                    ' strictly above MINDARATIO, and downstream keeps
                                                                    ' the smallest strictly below MAXDARATIO. Example:
                                                                    ' watershed area 100, min 0.5, upstream gage areas
                                                                    ' 40, 60, 90 give ratios 0.4, 0.6, 0.9, so the 90
                                                                    ' gage wins. With max 1.5 and downstream areas 120,
                                                                    ' 140, 200, the ratios are 1.2, 1.4, 2.0, so the 120
                                                                    ' gage wins. A ratio exactly equal to the limit
                                                                    ' passes the range test but never beats the starting
                                                                    ' value. For direction 3 the best ratio stays 0 and
                                                                    ' no gage is chosen.
                                                                    If intDir = 1 Then
                                                                        dblBestRatio = dblDARatioMin
                                                                    ElseIf intDir = 2 Then
                                                                        dblBestRatio = dblDARatioMax
                                                                    End If


                                                                    ' intCount starts at 1 because slot 0 of uslArea and
                                                                    ' uslNames is kept for the header.
                                                                    Dim intCount As Integer
                                                                    intCount = 1
                                                                    ' Hashtable keys come back in no defined order. When
                                                                    ' two stations have the same ratio, the strict
                                                                    ' comparisons keep whichever one is enumerated
                                                                    ' first.
                                                                    For Each strStatStationID In hmAreas.Keys
                                                                        strAreaTag = ApConfigBasic.HashtableGetString(hmAreas, strStatStationID, "")
                                                                        strStationName = ApConfigBasic.HashtableGetString(hmDescriptions, strStatStationID, "")
                                                                        strStationRegulated = ApConfigBasic.HashtableGetString(hmLabels, strStatStationID, "")

                                                                        If IsNumeric(strAreaTag) Then
                                                                            ' The text is normalised to the regional decimal
                                                                            ' separator before CDbl so it converts correctly
                                                                            ' under the current culture.
                                                                            strAreaTag = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(strAreaTag)
                                                                            dblAreas = CDbl(strAreaTag)
                                                                            'Hashtables with key of area value, data is name and area

                                                                            If dblCurrentHucArea > 0 Then
                                                                                ' The ratio is the gage's area divided by the
                                                                                ' watershed's area, so a value above 1 means the
                                                                                ' gage drains more than the watershed.
                                                                                dblRatios = dblAreas / dblCurrentHucArea
                                                                                If intDir = 1 Then
                                                                                    If dblRatios >= dblDARatioMin Then
                                                                                        If dblRatios > dblBestRatio Then
                                                                                            dblBestRatio = dblRatios
                                                                                            strBestGage = strStatStationID
                                                                                            dblBestDist = dblAreas
                                                                                            strBestRegulated = strStationRegulated
                                                                                        End If
                                                                                    End If
                                                                                ElseIf intDir = 2 Then
                                                                                    If dblRatios <= dblDARatioMax Then
                                                                                        If dblRatios < dblBestRatio Then
                                                                                            dblBestRatio = dblRatios
                                                                                            strBestGage = strStatStationID
                                                                                            dblBestDist = dblAreas
                                                                                            strBestRegulated = strStationRegulated
                                                                                        End If
                                                                                    End If
                                                                                End If

                                                                            End If
                                                                        End If

                                                                        ' Each station's area goes into its own slot, so
                                                                        ' uslArea ends with one entry per candidate after
                                                                        ' slot 0.
                                                                        uslArea(intCount) = dblAreas
                                                                        ' uslHucs is keyed by the area value, so two
                                                                        ' stations with the same drainage area share one
                                                                        ' key. When the area is not numeric, or the
                                                                        ' watershed area is 0, dblAreas and dblRatios still
                                                                        ' hold the previous station's values.
                                                                        ApConfigBasic.HashtableAddValue(uslHucs, dblAreas, strStatStationID & "|" & strStationName & "|" & strAreaTag & "|" & CStr(dblRatios) & "|" & strStationRegulated, False)
                                                                        intCount = intCount + 1
                                                                    Next
                                                                    ' Slot 0 of uslArea is never filled, so it stays 0.
                                                                    ' With non-negative areas the sort keeps it at the
                                                                    ' front, and slots 1..n hold the station areas in
                                                                    ' ascending order.
                                                                    Array.Sort(uslArea)

                                                                End If

                                                                ' intLocationCount starts at 1 so that slot 0 stays
                                                                ' free for the header row.
                                                                Dim intLocationCount As Integer = 1
                                                                'Convert sorted hucArea matrix to uslNames array
                                                                If Not uslArea Is Nothing Then
                                                                    ' Downstream lists stations by ascending area and
                                                                    ' Upstream by descending area. Example: sorted
                                                                    ' uslArea {0, 10, 30, 50} has Length 4, so Upstream
                                                                    ' reads uslArea(3)=50, uslArea(2)=30, uslArea(1)=10
                                                                    ' into slots 1 to 3. Each area is mapped back to its
                                                                    ' row text through uslHucs.
                                                                    If strDesLbl = "Downstream" Then
                                                                        Do Until intLocationCount = uslArea.Length
                                                                            ' uslHucs is looked up by the Double area. The
                                                                            ' sorted value comes from the same dblAreas that was
                                                                            ' used as the key, so the lookup finds it.
                                                                            uslNames(intLocationCount) = ApConfigBasic.HashtableGetString(uslHucs, uslArea(intLocationCount), "")
                                                                            intLocationCount = intLocationCount + 1
                                                                        Loop
                                                                    ElseIf strDesLbl = "Upstream" Then
                                                                        ' For direction 3 neither loop runs, so slots 1
                                                                        ' onward of uslNames stay Nothing and only the
                                                                        ' header is set.
                                                                        Do Until intLocationCount = uslArea.Length
                                                                            uslNames(intLocationCount) = ApConfigBasic.HashtableGetString(uslHucs, uslArea(uslArea.Length - intLocationCount), "")
                                                                            intLocationCount = intLocationCount + 1
                                                                        Loop
                                                                    End If

                                                                    ' The header row in slot 0 gives the field order of
                                                                    ' the pipe-delimited station rows.
                                                                    uslNames(0) = "STATID" & "|" & "NAME" & "|" & "AREA" & "|" & "RATIO" & "|" & "ISREGULATED"
                                                                End If

                                                                ' These keys are built from strDesLbl, e.g.
                                                                ' "Upstream Gage" with a space and
                                                                ' "UpstreamStationArea" without one. Readers must
                                                                ' use the same spelling.
                                                                ApConfigBasic.HashtableAddValue(htParams, strDesLbl & " Gage", uslNames, False)
                                                                ' dblBestDist still holds its earlier value when no
                                                                ' station passed the ratio test in this call. For
                                                                ' the first layer that value is 0.
                                                                ApConfigBasic.HashtableAddValue(htParams, strDesLbl & "StationArea", dblBestDist, False)


                                                                ApConfig.Write2Log("add  " & strDesLbl & " GageOIDS", False, -1, True, "", Nothing)
                                                                ' colOIDS is stored as it stands, so it holds real
                                                                ' OIDs only when bUseOIDs was set for this layer.
                                                                ApConfigBasic.HashtableAddValue(htParams, strDesLbl & " GageOIDS", colOIDS, False)
                                                                ' Regulation is taken from the ISREGULATED text of
                                                                ' the chosen gage, compared trimmed and
                                                                ' case-insensitively with "YES".
                                                                If Trim(UCase(strBestRegulated)) = "YES" Then
                                                                    bIsRegulated = True

                                                                End If
                                                                ' When regulated stations are not allowed, the
                                                                ' method returns after the gage list and station
                                                                ' area are written but before StationID, flows and
                                                                ' statistic tables. bIsRegulated has already been
                                                                ' set True at this point.
                                                                If Not bUseRegulatedStation Then
                                                                    If Trim(UCase(strBestRegulated)) = "YES" Then
                                                                        If intDir = 1 Then
                                                                            ' The LABELMSG text contains an HTML line-break tag
                                                                            ' between its two sentences.
                                                                            ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", "Streamflows at the closest upstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations.", False)
                                                                        ElseIf intDir = 2 Then
                                                                            ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", "Streamflows at the closest downstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations.", False)
                                                                        End If
                                                                        Return htParams
                                                                    End If
                                                                End If

                                                                '*** send the statid back
                                                                ApConfigBasic.HashtableAddValue(htParams, strDesLbl & "StationID", strBestGage, False)


                                                                'get streamstats stattypeParameters
                                                                strSql = "SELECT STATISTICLABELID,STATISTICVALUE FROM STATISTIC WHERE STAID = ?"
                                                                nssCommand = New OleDbCommand(strSql, nssConn)
                                                                nssCommand.Parameters.AddWithValue("@staid", If(strBestGage, ""))
                                                                nssReader = nssCommand.ExecuteReader
                                                                Dim strStatLabelId As String
                                                                Dim strStatDesc As String
                                                                While nssReader.Read
                                                                    strStatLabelId = CStr("" & nssReader("STATISTICLABELID"))
                                                                    strStatDesc = CStr("" & nssReader("STATISTICVALUE"))
                                                                End While

                                                                If Not nssReader Is Nothing Then
                                                                    If Not nssReader.IsClosed Then
                                                                        nssReader.Close()
                                                                    End If
                                                                    nssReader = Nothing
                                                                End If
                                                                ' Existing statistic tables in htParams are reused
                                                                ' and extended, so separate upstream and downstream
                                                                ' calls accumulate into the same tables.
                                                                hmStatLabel = ApConfigBasic.HashtableGetValue(htParams, "StatLabel", Nothing, True)
                                                                If hmStatLabel Is Nothing Then
                                                                    hmStatLabel = New Hashtable
                                                                End If

                                                                hmStatLabelDesc = ApConfigBasic.HashtableGetValue(htParams, "StatLabelDesc", Nothing, True)
                                                                If hmStatLabelDesc Is Nothing Then
                                                                    hmStatLabelDesc = New Hashtable
                                                                End If

                                                                hmStatLabelandDesc = ApConfigBasic.HashtableGetValue(htParams, "StatLabelandDesc", Nothing, True)
                                                                If hmStatLabelandDesc Is Nothing Then
                                                                    hmStatLabelandDesc = New Hashtable
                                                                End If


                                                                hmStatType = ApConfigBasic.HashtableGetValue(htParams, "StatType", Nothing, True)
                                                                If hmStatType Is Nothing Then
                                                                    hmStatType = New Hashtable
                                                                End If

                                                                hmStatTypeandDesc = ApConfigBasic.HashtableGetValue(htParams, "StatTypeAndDesc", Nothing, True)
                                                                If hmStatTypeandDesc Is Nothing Then
                                                                    hmStatTypeandDesc = New Hashtable
                                                                End If

                                                                hmStatTypeValue = ApConfigBasic.HashtableGetValue(htParams, "StatTypeValue", Nothing, True)
                                                                If hmStatTypeValue Is Nothing Then
                                                                    hmStatTypeValue = New Hashtable
                                                                End If

                                                                ' The ? inside this subquery is the only placeholder
                                                                ' in the outer query, so @staid fills it.
                                                                strStatLabelWhere = "SELECT STATISTICLABELID FROM STATISTIC WHERE STAID = ?"

                                                                ' This query reads the STATLABEL rows for every
                                                                ' label that the chosen station has a statistic for.
                                                                ' Each row feeds the five lookup tables filled in
                                                                ' the loop.
                                                                strSql = "SELECT STATISTICLABELID,STATLABEL,STATISTICLABEL,UNITID,STATISTICTYPECODE FROM STATLABEL WHERE STATISTICLABELID in  (" & strStatLabelWhere & ")"
                                                                nssCommand = New OleDbCommand(strSql, nssConn)
                                                                nssCommand.Parameters.AddWithValue("@staid", If(strBestGage, ""))
                                                                nssReader = nssCommand.ExecuteReader
                                                                While nssReader.Read
                                                                    uslStatLabelID = CStr("" & nssReader("STATISTICLABELID"))
                                                                    uslStatLabelDesc = CStr("" & nssReader("STATISTICLABEL"))
                                                                    uslStatisticValue = CStr("" & nssReader("STATLABEL"))

                                                                    strUnitID = CStr("" & nssReader("UNITID"))
                                                                    uslStatisticType = CStr("" & nssReader("STATISTICTYPECODE"))
                                                                    '***add
                                                                    ApConfigBasic.HashtableAddValue(hmStatLabel, uslStatLabelID, uslStatisticValue, False)
                                                                    ApConfigBasic.HashtableAddValue(hmStatLabelDesc, uslStatLabelID, uslStatLabelDesc, False)
                                                                    ApConfigBasic.HashtableAddValue(hmStatLabelandDesc, uslStatisticValue, uslStatLabelDesc, False)
                                                                    ApConfigBasic.HashtableAddValue(hmStatType, uslStatLabelID, uslStatisticType, False)
                                                                    ApConfigBasic.HashtableAddValue(hmStatTypeandDesc, uslStatisticValue, uslStatisticType, False)
                                                                End While
                                                                If Not nssReader Is Nothing Then
                                                                    If Not nssReader.IsClosed Then
                                                                        nssReader.Close()
                                                                    End If
                                                                    nssReader = Nothing
                                                                End If


                                                                ' The codes to drop are collected into a separate
                                                                ' table first, because removing entries from a
                                                                ' Hashtable while enumerating its Keys throws. A
                                                                ' code is dropped when the same code followed by "W"
                                                                ' also exists. Example: with both "X" and "XW"
                                                                ' present, only "XW" remains.
                                                                Dim htFlowStationID As New Hashtable
                                                                For Each oKey As Object In hmStatLabelandDesc.Keys
                                                                    ' The key is joined with "W" as a string, so a code
                                                                    ' X is tested against the key XW.
                                                                    If hmStatLabelandDesc.ContainsKey(oKey & "W") Then
                                                                        ApConfigBasic.HashtableAddValue(htFlowStationID, oKey, oKey, False)
                                                                    End If
                                                                Next

                                                                If htFlowStationID.Count > 0 Then
                                                                    ' Each dropped code is removed from the two tables
                                                                    ' keyed by STATLABEL code first. Its label ID is
                                                                    ' then found for the three tables keyed by ID.
                                                                    For Each oKey As Object In htFlowStationID.Keys
                                                                        hmStatLabelandDesc.Remove(oKey)
                                                                        hmStatTypeandDesc.Remove(oKey)
                                                                        Dim sLabelID As String = ""
                                                                        ' Reverse lookup of the label ID whose STATLABEL
                                                                        ' equals the dropped code, so the ID-keyed tables
                                                                        ' lose the same entry.
                                                                        For Each sLabelID In hmStatLabel.Keys
                                                                            If ApConfigBasic.HashtableGetValue(hmStatLabel, sLabelID, Nothing, True) = oKey Then
                                                                                Exit For
                                                                            End If
                                                                        Next
                                                                        If sLabelID <> "" Then
                                                                            hmStatLabel.Remove(sLabelID)
                                                                            hmStatLabelDesc.Remove(sLabelID)
                                                                            hmStatType.Remove(sLabelID)
                                                                        End If
                                                                    Next
                                                                End If


                                                                ' Written with overwrite so the filtered tables
                                                                ' replace any earlier ones in htParams.
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatLabel", hmStatLabel, True)
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatLabelDesc", hmStatLabelDesc, True)
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatLabelandDesc", hmStatLabelandDesc, True)
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatType", hmStatType, True)
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatTypeAndDesc", hmStatTypeandDesc, True)

                                                                '**get values for the important area independent flowstations
                                                                strSecondWhere = "SELECT STATISTICLABELID FROM STATLABEL WHERE UNITID=13"
                                                                ' Flow rows are filtered twice, first by UNITID 13
                                                                ' in the SQL subquery and then by presence in
                                                                ' hmStatLabel in the loop below.
                                                                strSql = "SELECT * FROM STATISTIC WHERE STAID = ? AND STATISTICLABELID in (" & strSecondWhere & ")"
                                                                nssCommand = New OleDbCommand(strSql, nssConn)
                                                                nssCommand.Parameters.AddWithValue("@staid", If(strBestGage, ""))
                                                                nssReader = nssCommand.ExecuteReader
                                                                hmStationFlows = New Hashtable
                                                                hmStationYears = New Hashtable
                                                                hmStatTypeDesc = New Hashtable
                                                                While nssReader.Read
                                                                    uslStatLabelID = CStr("" & nssReader("STATISTICLABELID"))
                                                                    ' Only labels that survived the "W" filter above are
                                                                    ' kept.
                                                                    If ApConfigBasic.HashtableGetString(hmStatLabel, uslStatLabelID, "") <> "" Then
                                                                        uslStatisticValue = CStr("" & nssReader("STATISTICVALUE"))
                                                                        ' YEARSREC is read inside its own Try so that a
                                                                        ' table without that column still yields flows. When
                                                                        ' the read fails, strYearsRec keeps its previous
                                                                        ' value.
                                                                        Try
                                                                            strYearsRec = CStr("" & nssReader("YEARSREC"))
                                                                        Catch ex As Exception

                                                                        End Try
                                                                        ' Flows and years share the same label-ID keys, so a
                                                                        ' reader can pair each flow with its record length.
                                                                        ApConfigBasic.HashtableAddValue(hmStationFlows, uslStatLabelID, uslStatisticValue, False)
                                                                        ApConfigBasic.HashtableAddValue(hmStationYears, uslStatLabelID, strYearsRec, False)
                                                                    End If
                                                                End While
                                                                If Not nssReader Is Nothing Then
                                                                    If Not nssReader.IsClosed Then
                                                                        nssReader.Close()
                                                                    End If
                                                                    nssReader = Nothing
                                                                End If
                                                                ' For intDir 3 no flows or years are stored.
                                                                If intDir = 1 Then
                                                                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamStationFlows", hmStationFlows, False)
                                                                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamStationYears", hmStationYears, False)
                                                                ElseIf intDir = 2 Then
                                                                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamStationFlows", hmStationFlows, False)
                                                                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamStationYears", hmStationYears, False)
                                                                End If

                                                                ''get flowparametercodes from streamstats!!
                                                                strSql = "SELECT * FROM STATTYPE"
                                                                nssReader = (New OleDbCommand(strSql, nssConn)).ExecuteReader
                                                                While nssReader.Read
                                                                    uslStatisticType = CStr("" & nssReader("STATISTICTYPECODE"))
                                                                    Dim uslStatisticDesc As String = CStr("" & nssReader("STATISTICTYPE"))
                                                                    Dim dblStatisticValue As String = CStr("" & nssReader("STATISTICTYPEID"))
                                                                    If IsNumeric(dblStatisticValue) Then
                                                                        ' STATISTICTYPEID is scaled by 100000000; for
                                                                        ' example, 3 becomes 300000000. A non-numeric ID
                                                                        ' leaves dblStatTypeID at the previous row's value.
                                                                        dblStatTypeID = CDbl(dblStatisticValue) * 100000000
                                                                    End If
                                                                    ' Each type code maps to its type name in one table
                                                                    ' and to its scaled type ID in the other.
                                                                    ApConfigBasic.HashtableAddValue(hmStatTypeDesc, uslStatisticType, uslStatisticDesc, False)
                                                                    ApConfigBasic.HashtableAddValue(hmStatTypeValue, uslStatisticType, dblStatTypeID, False)
                                                                End While
                                                                ' The reader is set to Nothing only when it was
                                                                ' still open here. In every other case the Finally
                                                                ' block checks it again.
                                                                If Not nssReader Is Nothing Then
                                                                    If Not nssReader.IsClosed Then
                                                                        nssReader.Close()
                                                                        nssReader = Nothing
                                                                    End If
                                                                End If

                                                                ' These two tables are written with False as the
                                                                ' last argument, unlike the True used for the
                                                                ' StatLabel tables above.
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatTypeDesc", hmStatTypeDesc, False)
                                                                ApConfigBasic.HashtableAddValue(htParams, "StatTypeValue", hmStatTypeValue, False)

                                                                ' The connection is closed here and set to Nothing,
                                                                ' so the Finally block skips it.
                                                                If Not nssConn Is Nothing Then
                                                                    If nssConn.State = ConnectionState.Open Then
                                                                        nssConn.Close()
                                                                    End If
                                                                    nssConn.Dispose()
                                                                    nssConn = Nothing
                                                                End If

                                                            End If '**nssConn.State = ConnectionState.Open

                                                        End If


                                                    Catch ex As Exception
                                                        ' A failure in the gage select or in the statistics
                                                        ' step for one layer is logged and added as a
                                                        ' warning. The loop then continues with the next
                                                        ' related layer.
                                                        ApConfig.Write2Log("Find Similar Gage: " & ex.ToString, False, -1, True, "", Nothing)
                                                        If Not messages Is Nothing Then
                                                            messages.AddWarning(ex.ToString)
                                                        End If
                                                    End Try
                                                End If

                                            End If 'If Not pApLayer Is Nothing Then
                                        Next

                                        ' The gage-table connection is closed here when the loop
                                        ' finishes. When the method leaves earlier, the Finally
                                        ' block closes it instead.
                                        If Not dbConnection Is Nothing Then
                                            If dbConnection.State = ConnectionState.Open OrElse dbConnection.State = ConnectionState.Connecting Then
                                                dbConnection.Close()
                                            End If
                                            dbConnection.Dispose()
                                            dbConnection = Nothing
                                        End If
                                    Catch exConn As Exception
                                        ' An exception from the block above that no inner handler
                                        ' catches is reported here together with the
                                        ' connection-string text. The method then returns
                                        ' htParams.
                                        If Not messages Is Nothing Then
                                            messages.AddWarning(exConn.ToString)
                                        End If
                                        ApConfig.Write2Log("Invalid connection string: " & strConnectionString, False, -1, True, "", Nothing)
                                        exmessage = "Find Similar Gage: Invalid connection string:" & vbCrLf & strConnectionString & vbCrLf & exConn.Message
                                        Return htParams
                                    End Try

                                End If
                            End If

                        End If

                        '***********************************************************************************************************************************
                    End If 'RelatedLayers

                End If

            End If  'UseReach


        Catch ex As Exception
            ' ex.ToString includes the exception type, message and stack trace, and that full text
            ' goes to the log, to exmessage and to messages.
            ApConfig.Write2Log("FindSimilarGage: " & ex.ToString, True, -1, True, "", Nothing)
            exmessage = ex.ToString
            If Not messages Is Nothing Then
                messages.AddWarning(ex.ToString)
            End If
        Finally

            ' Finally runs on every return path, so each reader, cursor and connection is closed
            ' and released here if it is still open.
            If Not pFeatCur Is Nothing Then
                ' The feature cursor is a COM object, so it is released with ReleaseComObject
                ' rather than left to the garbage collector.
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing

            End If

            If Not nssReader Is Nothing Then
                If Not nssReader.IsClosed Then
                    nssReader.Close()
                End If
                nssReader = Nothing
            End If

            ' The statistics connection is still set here when a return happens between its Open
            ' and the explicit close near the end of the statistics step.
            If Not nssConn Is Nothing Then
                If nssConn.State = ConnectionState.Open OrElse nssConn.State = ConnectionState.Connecting Then
                    nssConn.Close()
                End If
                nssConn.Dispose()
                nssConn = Nothing
            End If

            If Not dbDataReader Is Nothing Then
                If Not dbDataReader.IsClosed Then
                    dbDataReader.Close()
                End If
                dbDataReader = Nothing
            End If


            ' The gage-table connection is still set here on any return between its construction
            ' and the close after the layer loop.
            If Not dbConnection Is Nothing Then
                If dbConnection.State = ConnectionState.Open OrElse dbConnection.State = ConnectionState.Connecting Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            ' A full garbage collection runs on every call, including the early returns.
            GC.Collect()
        End Try
        ' Execution reaches this line after the Try completes or after the outer Catch. Every
        ' Return inside the Try leaves earlier, and Finally still runs before each of them.
        Return htParams


    End Function

#End Region


End Class
