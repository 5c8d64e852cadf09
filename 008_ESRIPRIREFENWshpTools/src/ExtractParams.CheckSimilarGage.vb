' Looks up a gaging station by ID in an Access station-statistics database over OLE DB and copies
' its area, name, regulation flag and statistics into the caller's parameter hashtable.
' CheckSimilarGage opens the database with the ACE provider and falls back to Jet. It reads the
' station's area value and station row, then builds a gage array sorted by area with a header row.
' Unless the station is regulated and regulated stations are refused, it then loads the statistic
' labels, statistic types, the station's flow values and its years of record. Results go into
' htParams under keys prefixed by the direction text or under fixed names such as StatLabel and
' StatTypeValue, and the same hashtable is returned; errors are logged and reported through
' messages or RETURNMSG, and readers, connections and COM cursors are released in the Finally
' block.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports System.Drawing
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports libStreamStatsDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Data.OleDb

Partial Public Class ExtractParams

#Region "SSDB"
    ''' <summary>
    ''' Finds the gaging stations with the given station ID and adds their drainage areas, names and statistics to the parameters hashtable
    ''' </summary>
    ''' <param name="stationid"></param>
    ''' <param name="pMap"></param>
    ''' <param name="intDir">1 = Find Stations Upstream, 2 = Find Stations Downstream, 3=Find Stations Upstream and Downstream</param>
    ''' <param name="bUseRegulatedStation">true if is ok to use 'regulated' stations, False if regulated stations are to be ignored</param>
    ''' <param name="bIsRegulated">Flag that is set to true by this function if the 'closest' station is actually a 'regulated' station</param>
    ''' <remarks></remarks>
    Public Shared Function CheckSimilarGage(ByVal pMap As IMap, ByVal intDir As Integer, ByVal htParams As Hashtable, ByVal stationid As String, _
    Optional ByVal bUseRegulatedStation As Boolean = False, _
    Optional ByRef bIsRegulated As Boolean = False, Optional ByRef exmessage As String = "", Optional ByRef messages As IGPMessages = Nothing) As Hashtable


        Dim lDebugStatus As Long
        Dim pCur As ICursor
        Dim aryGage() As String
        Dim aryGageoids() As Integer
        Dim aryArea() As Double
        Dim j As Integer
        Dim pMxFeaturecursorClass As IFeatureCursor
        Dim hstArea As Hashtable
        Dim DIRSTRING As String
        Dim dStationArea As Double
        Dim MinAreaStationname As String
        Dim minarea As Double
        Dim bIsRegulate As String
        Dim MinArearation As Double
        Dim str1 As Integer
        Dim regulated As String
        Dim NSSstationCon As OleDbConnection = Nothing
        Dim strStationSQL As String
        Dim reader As OleDbDataReader = Nothing
        Dim stationCon As OleDbConnection = Nothing
        Dim stationReader As OleDbDataReader = Nothing
        Dim strStatid As String
        Dim strStatname As String
        Dim strStaname As String
        Dim strIsRegulated As String
        Dim htStatLabelName As Hashtable
        Dim htStatLabelNameDesc As Hashtable
        Dim htStatLabelNameandDesc As Hashtable
        Dim htStatTypeName As Hashtable
        Dim htStatTypeNameandDesc As Hashtable
        Dim strStatlabelid As String
        Dim strStatLabelName As String
        Dim htWatershedStat As Hashtable
        Dim htStatTypeValue As Hashtable
        Dim strStattypeCode As String
        Dim strstat As String
        Dim strStattypeID As String
        Dim dblStatunitvalue As Double
        Dim strSubQuery As String
        Dim strStatType1 As String
        Dim tmpString As String
        Dim strYearsRecorded As String
        Dim strStatValue As String
        Dim NSSDBPath As String
        Dim NSSDBConnString As String

        Try
            ' The ByRef flag starts False on every call and is set True only when the chosen
            ' station's ISREGULATED text reads YES.
            bIsRegulated = False
            Dim pUtils As ApUtils = ApConfigWork.apProgMgr.pUtils
            Dim pStnLayer As New ApLayers
            Dim pStLayer As New ApLayers

            '1 = "Upstream"
            '2 = "Downstream"
            '3 = "Both Upstream and Downstream"

            Select Case intDir
                ' intDir is compared against string literals; any value other than 1, 2 or 3
                ' leaves DIRSTRING Nothing, so the htParams keys built from it begin with just the
                ' suffix, such as " Gage".
                Case "1"
                    DIRSTRING = "Upstream"
                Case "2"
                    DIRSTRING = "Downstream"
                Case "3"
                    DIRSTRING = "Both upstream and downstream"
            End Select

            'now search for similar gages and write data into the parameters hashtable
            'two things need to be done:
            '1. find the closest station upstream and downstream
            '2. find the basin drainage area of this gage and add to the hashtable

            'Then get the drainage area for this gage both upstream and downstream
            Dim pExtractParams As ExtractParams = New ExtractParams
            ' The database path comes from the NSSDBDataPath parameter of the WshParams function
            ' node; a blank value falls back to StreamStatsDB.mdb in the application folder.
            NSSDBPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSDBDataPath", "", "")
            NSSDBConnString = ""
            If NSSDBConnString = "" Then
                ' The ACE 12.0 provider is tried first; the Jet 4.0 attempt below reuses the same
                ' path.
                NSSDBConnString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                If Trim(NSSDBPath) = "" Then
                    NSSDBPath = ApConfig.AppPath & "StreamStatsDB.mdb"
                End If
                NSSDBConnString = NSSDBConnString & "Data Source=" & NSSDBPath
            End If
            ' The connection string is logged only when bit value 8 is set in lDebugStatus.
            If (lDebugStatus And 8) = 8 Then ApConfig.Write2Log("NSSConnection string: " & NSSDBConnString, False, -1, True, "", Nothing)
            NSSstationCon = New OleDbConnection()

            NSSstationCon.ConnectionString = NSSDBConnString

            Try
                ' A failed ACE open is not reported; control moves to the Jet attempt, and only a
                ' second failure ends the method.
                NSSstationCon.Open()

            Catch ex As Exception
                Try
                    'If it failed try Jet
                    NSSDBConnString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                    NSSDBConnString = NSSDBConnString & "Data Source=" & NSSDBPath
                    ' The failed connection object is disposed and a fresh one created, so no
                    ' state from the ACE attempt carries over.
                    NSSstationCon.Dispose()
                    NSSstationCon = New OleDbConnection()
                    NSSstationCon.ConnectionString = NSSDBConnString
                    NSSstationCon.Open()

                Catch exi As Exception
                    ' The message names the connection string that failed and the XML parameter to
                    ' check.
                    Dim logMsgerr As String = "Could not open connection " & NSSDBConnString & _
                                              "." & vbCrLf & "Check the XML parameter " & ApConfigWork.K_ApFunction & "(" & "WshParams" & ")/" & "NSSDBDataPath."
                    Dim msgerr As String = "Find Similar Gages: " & logMsgerr
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", msgerr, False)
                    ' htParams is returned with the error under RETURNMSG. The Finally block
                    ' still runs.
                    Return htParams

                End Try


            End Try



            ' All database work, including the regulated-station early return, happens only with
            ' an open connection; otherwise htParams is returned without additions.
            If NSSstationCon.State = ConnectionState.Open Then

                ' Improve performance (for Access data) by limiting the amount of data retrieved. 
                strStationSQL = "SELECT STAID, STATISTICVALUE" & _
                                " FROM STATISTIC" & _
                                " WHERE STATISTICLABELID = 73" & _
                                " AND STAID in (?)"
                Dim ouncommand As OleDbCommand = New OleDbCommand(strStationSQL, NSSstationCon)
                ' A Nothing station ID is sent as an empty string rather than as a null parameter.
                ouncommand.Parameters.AddWithValue("@STAID", If(stationid, ""))
                stationReader = ouncommand.ExecuteReader()
                Dim resultCount As Integer = 0
                Dim htUID As New Hashtable
                ' htUID maps each STAID found to its area value; resultCount is counted, but only
                ' htUID.Count decides the next branch.
                While stationReader.Read()
                    resultCount = resultCount + 1
                    strStatid = stationReader("STAID")
                    strStatname = stationReader("STATISTICVALUE")
                    ApConfigBasic.HashtableAddValue(htUID, strStatid, strStatname, False)
                End While
                If Not stationReader Is Nothing Then
                    If Not stationReader.IsClosed Then stationReader.Close()
                    stationReader = Nothing
                End If

                Dim NumArearatio As Double
                Dim htStCode As New Hashtable
                Dim htStStatName As New Hashtable
                ' With no area row, aryArea stays Nothing, so the gage array stored below is
                ' Nothing, minarea stays 0 and later queries run with an empty station ID.
                If htUID.Count = 0 Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("No station with ID " & stationid & " found.")
                    End If

                ElseIf htUID.Count > 0 Then

                    ' Fetches the name and ISREGULATED text for the same ID into htStStatName and
                    ' htStCode, both keyed by STAID; the "" & prefix turns DBNull into an empty
                    ' string.
                    strStationSQL = "SELECT STAID, STATIONNAME, ISREGULATED FROM STATION WHERE STAID in (?)"

                    ouncommand = New OleDbCommand(strStationSQL, NSSstationCon)
                    ouncommand.Parameters.AddWithValue("@STAID", If(stationid, ""))
                    stationReader = ouncommand.ExecuteReader()
                    While stationReader.Read()
                        strStatid = "" & stationReader("STAID")
                        strStaname = "" & stationReader("STATIONNAME")
                        strIsRegulated = "" & stationReader("ISREGULATED")
                        ApConfigBasic.HashtableAddValue(htStCode, strStatid, strIsRegulated, False)
                        ApConfigBasic.HashtableAddValue(htStStatName, strStatid, strStaname, False)
                    End While

                    If Not stationReader Is Nothing Then
                        If Not stationReader.IsClosed Then stationReader.Close()
                        stationReader = Nothing
                    End If
                    ' Both arrays get Count+1 slots: index 0 of aryGage holds the header row and
                    ' the stations fill from index 1. For one station with area 40, aryArea is {0,
                    ' 40} after the loop.
                    ReDim aryGage(htUID.Count)
                    ReDim aryArea(htUID.Count)
                    hstArea = New Hashtable
                    Dim ipara1 As String
                    ' AREATAG holds the name of the htParams key where the watershed area is
                    ' stored; that area is copied to WatershedArea and is the divisor of each
                    ' ratio.
                    ipara1 = ApConfigBasic.HashtableGetString(htParams, "AREATAG", "")
                    NumArearatio = ApConfigBasic.HashtableGetValue(htParams, ipara1, Nothing, True)
                    ApConfigBasic.HashtableAddValue(htParams, "WatershedArea", NumArearatio, False)
                    j = 1
                    ' Each station adds one area to aryArea and one pipe-delimited record
                    ' ID|name|area|ratio|regulated to hstArea. The record is keyed by area, so the
                    ' sorted areas can be mapped back to records.
                    For Each strStatid In htUID.Keys
                        strStatname = ApConfigBasic.HashtableGetString(htUID, strStatid, "")
                        regulated = ApConfigBasic.HashtableGetString(htStStatName, strStatid, "")
                        strIsRegulated = ApConfigBasic.HashtableGetString(htStCode, strStatid, "")
                        ' A value that is not numeric leaves dStationArea and the ratio from the
                        ' previous station (0 for the first). The ratio is station area
                        ' divided by watershed area; for example, 40 / 20 gives 2. The ratio
                        ' is computed only when the watershed area is above zero.
                        If IsNumeric(strStatname) Then
                            strStatname = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(strStatname)
                            dStationArea = CDbl(strStatname)
                            If NumArearatio > 0 Then
                                MinArearation = dStationArea / NumArearatio
                            End If

                        End If

                        ' These are overwritten on each pass, so after the loop they hold the
                        ' station handled last in htUID's key order; that station's ID drives
                        ' every later query and its regulation text decides the early return.
                        MinAreaStationname = strStatid
                        minarea = dStationArea
                        bIsRegulate = strIsRegulated

                        aryArea(j) = dStationArea
                        ApConfigBasic.HashtableAddValue(hstArea, dStationArea, strStatid & "|" & regulated & "|" & strStatname & "|" & MinArearation & "|" & strIsRegulated, False)
                        j = j + 1
                    Next
                    ' The ascending sort includes slot 0, which still holds 0; with non-negative
                    ' areas it stays first, and slots 1 onward hold the station areas.
                    System.Array.Sort(aryArea)

                End If

                str1 = 1

                If Not aryArea Is Nothing Then
                    ' Downstream lists records from smallest to largest area. Example: areas 10
                    ' and 40 sort to {0, 10, 40}, so aryGage(1) gets the 10 record and aryGage(2)
                    ' the 40 record.
                    If DIRSTRING = "Downstream" Then
                        While str1 <> aryArea.Length
                            aryGage(str1) = ApConfigBasic.HashtableGetString(hstArea, aryArea(str1), "")

                            str1 = str1 + 1
                        End While
                    ElseIf DIRSTRING = "Upstream" Then
                        ' Upstream reads the sorted areas from the end. With {0, 10, 40} and
                        ' Length 3, str1 = 1 picks aryArea(2) = 40 and str1 = 2 picks aryArea(1) =
                        ' 10, so the largest area comes first.
                        While str1 <> aryArea.Length
                            aryGage(str1) = ApConfigBasic.HashtableGetString(hstArea, aryArea(aryArea.Length - str1), "")

                            str1 = str1 + 1
                        End While
                    End If
                    ' The header names the five pipe-delimited fields of each record; for
                    ' direction 3 neither loop runs, so the array holds only the header and empty
                    ' slots.
                    aryGage(0) = "STATID|NAME|AREA|RATIO|ISREGULATED"

                End If

                ' Outputs are keyed by the direction text, for example "Upstream Gage",
                ' "UpstreamStationArea" and "Upstream GageOIDS".
                ApConfigBasic.HashtableAddValue(htParams, DIRSTRING & " Gage", aryGage, False)
                ApConfigBasic.HashtableAddValue(htParams, DIRSTRING & "StationArea", minarea, False)
                ApConfig.Write2Log("add  " & DIRSTRING & " GageOIDS", False, -1, True, "", Nothing)
                ApConfigBasic.HashtableAddValue(htParams, DIRSTRING & " GageOIDS", aryGageoids, False)
                ' Trim and UCase make " yes " count as regulated; the ByRef flag is set whether or
                ' not regulated stations are allowed.
                If Trim(UCase(bIsRegulate)) = "YES" Then bIsRegulated = True

                ' When regulated stations are refused, a regulated station ends the method before
                ' its ID or statistics are stored. Only directions 1 and 2 get a LABELMSG, and the
                ' Finally block still closes the connection.
                If bUseRegulatedStation = False Then
                    If Trim(UCase(bIsRegulate)) = "YES" Then
                        If intDir = 1 Then
                            ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", "Streamflows at the closest upstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations.", False)
                        ElseIf intDir = 2 Then
                            ApConfigBasic.HashtableAddValue(htParams, "LABELMSG", "Streamflows at the closest downstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations.", False)
                        End If
                        Return htParams
                    End If
                End If

                ' From here on, every query uses this station ID as its parameter.
                ApConfigBasic.HashtableAddValue(htParams, DIRSTRING & "StationID", MinAreaStationname, False)
                strStationSQL = "SELECT STATISTICLABELID,STATISTICVALUE FROM STATISTIC" & _
                                " WHERE STAID = ?"


                ouncommand = New OleDbCommand(strStationSQL, NSSstationCon)
                ouncommand.Parameters.AddWithValue("@STAID", If(MinAreaStationname, ""))
                stationReader = ouncommand.ExecuteReader()
                While stationReader.Read()
                    strStatlabelid = "" & stationReader("STATISTICLABELID")
                    strStatType1 = "" & stationReader("STATISTICVALUE")
                End While

                If Not stationReader Is Nothing Then
                    If Not stationReader.IsClosed Then stationReader.Close()
                    stationReader = Nothing
                End If
                ' The lookup tables are taken from htParams when an earlier call stored them, so
                ' entries build up across calls instead of being replaced; any table not present
                ' starts empty.
                htStatLabelName = ApConfigBasic.HashtableGetValue(htParams, "StatLabel", Nothing, True)
                If htStatLabelName Is Nothing Then htStatLabelName = New Hashtable
                htStatLabelNameDesc = ApConfigBasic.HashtableGetValue(htParams, "StatLabelDesc", Nothing, True)
                If htStatLabelNameDesc Is Nothing Then htStatLabelNameDesc = New Hashtable
                htStatLabelNameandDesc = ApConfigBasic.HashtableGetValue(htParams, "StatLabelandDesc", Nothing, True)
                If htStatLabelNameandDesc Is Nothing Then htStatLabelNameandDesc = New Hashtable
                htStatTypeName = ApConfigBasic.HashtableGetValue(htParams, "StatType", Nothing, True)
                If htStatTypeName Is Nothing Then htStatTypeName = New Hashtable
                htStatTypeNameandDesc = ApConfigBasic.HashtableGetValue(htParams, "StatTypeAndDesc", Nothing, True)
                If htStatTypeNameandDesc Is Nothing Then htStatTypeNameandDesc = New Hashtable

                htStatTypeValue = ApConfigBasic.HashtableGetValue(htParams, "StatTypeValue", Nothing, True)
                If htStatTypeValue Is Nothing Then htStatTypeValue = New Hashtable
                strSubQuery = "SELECT STATISTICLABELID FROM STATISTIC" & _
                        " WHERE STAID = ?"

                ' The single ? sits inside the subquery, so only labels that have a statistic row
                ' for this station are loaded.
                strStationSQL = "SELECT STATISTICLABELID,STATLABEL,STATISTICLABEL,UNITID,STATISTICTYPECODE FROM STATLABEL" & _
                              " WHERE STATISTICLABELID in " & _
                              " (" & strSubQuery & ")"

                ouncommand = New OleDbCommand(strStationSQL, NSSstationCon)
                ouncommand.Parameters.AddWithValue("@STAID", If(MinAreaStationname, ""))
                stationReader = ouncommand.ExecuteReader()
                While stationReader.Read()
                    strStatlabelid = "" & stationReader("STATISTICLABELID")
                    strStatType1 = "" & stationReader("STATISTICLABEL")
                    strStatLabelName = "" & stationReader("STATLABEL")
                    tmpString = "" & stationReader("UNITID")
                    strStattypeCode = "" & stationReader("STATISTICTYPECODE")
                    ' Labels are indexed two ways: by STATISTICLABELID for name, description and
                    ' type code, and by STATLABEL text for description and type code.
                    ApConfigBasic.HashtableAddValue(htStatLabelName, strStatlabelid, strStatLabelName, False)
                    ApConfigBasic.HashtableAddValue(htStatLabelNameDesc, strStatlabelid, strStatType1, False)
                    ApConfigBasic.HashtableAddValue(htStatLabelNameandDesc, strStatLabelName, strStatType1, False)
                    ApConfigBasic.HashtableAddValue(htStatTypeName, strStatlabelid, strStattypeCode, False)
                    ApConfigBasic.HashtableAddValue(htStatTypeNameandDesc, strStatLabelName, strStattypeCode, False)
                End While
                If Not stationReader Is Nothing Then
                    If Not stationReader.IsClosed Then stationReader.Close()
                    stationReader = Nothing
                End If

                ' A label whose text also exists with a trailing W is collected for removal. For
                ' example, with both PK100 and PK100W present, PK100 is dropped and PK100W kept.
                htWatershedStat = New Hashtable
                For Each tmpKEY As Object In htStatLabelNameandDesc.Keys
                    If htStatLabelNameandDesc.ContainsKey(tmpKEY & "W") Then
                        ApConfigBasic.HashtableAddValue(htWatershedStat, tmpKEY, tmpKEY, False)
                    End If
                Next
                If htWatershedStat.Count > 0 Then
                    ' The name-keyed tables are cleared directly. The ID-keyed tables need the
                    ' label ID, found by scanning htStatLabelName for the first entry whose name
                    ' equals the collected label.
                    For Each tmpKEY1 As Object In htWatershedStat.Keys
                        htStatLabelNameandDesc.Remove(tmpKEY1)
                        htStatTypeNameandDesc.Remove(tmpKEY1)
                        strStatlabelid = ""
                        For Each KEY2 As Object In htStatLabelName.Keys
                            strStatlabelid = CStr(KEY2)
                            If ApConfigBasic.HashtableGetValue(htStatLabelName, strStatlabelid, Nothing, True) = tmpKEY1 Then Exit For
                        Next
                        If strStatlabelid <> "" Then
                            htStatLabelName.Remove(strStatlabelid)
                            htStatLabelNameDesc.Remove(strStatlabelid)
                            htStatTypeName.Remove(strStatlabelid)
                        End If
                    Next
                End If

                ' The pruned tables are written back to htParams under the same keys they were
                ' read from.
                ApConfigBasic.HashtableAddValue(htParams, "StatLabel", htStatLabelName, True)
                ApConfigBasic.HashtableAddValue(htParams, "StatLabelDesc", htStatLabelNameDesc, True)
                ApConfigBasic.HashtableAddValue(htParams, "StatLabelandDesc", htStatLabelNameandDesc, True)
                ApConfigBasic.HashtableAddValue(htParams, "StatType", htStatTypeName, True)
                ApConfigBasic.HashtableAddValue(htParams, "StatTypeAndDesc", htStatTypeNameandDesc, True)
                ' The subquery limits rows to labels whose UNITID is 13, combined with this
                ' station's ID.
                strSubQuery = "SELECT STATISTICLABELID FROM STATLABEL" & _
                        " WHERE UNITID=13"
                strStationSQL = "SELECT * FROM STATISTIC" & _
                                " WHERE STAID = ?" & _
                                " AND STATISTICLABELID in" & _
                                " (" & strSubQuery & ")"


                ouncommand = New OleDbCommand(strStationSQL, NSSstationCon)
                ouncommand.Parameters.AddWithValue("@STAID", If(MinAreaStationname, ""))
                stationReader = ouncommand.ExecuteReader()
                Dim htWatershedStat1 As New Hashtable
                Dim htWatershedStat2 As New Hashtable
                Dim htstnameandtype As New Hashtable
                While stationReader.Read()

                    strStatlabelid = "" & stationReader("STATISTICLABELID")
                    ' Rows are kept only for label IDs that still have a name in htStatLabelName,
                    ' so labels pruned above are skipped.
                    If ApConfigBasic.HashtableGetString(htStatLabelName, strStatlabelid, "") <> "" Then
                        strStatValue = "" & stationReader("STATISTICVALUE")
                        ' YEARSREC is read inside its own Try. If the column is absent, the error
                        ' is ignored and the years value from the previous row is stored, or
                        ' Nothing for the first row.
                        Try
                            strYearsRecorded = "" & stationReader("YEARSREC")
                        Catch exr As Exception
                        End Try

                        ApConfigBasic.HashtableAddValue(htWatershedStat1, strStatlabelid, strStatValue, False)
                        ApConfigBasic.HashtableAddValue(htWatershedStat2, strStatlabelid, strYearsRecorded, False)
                    End If
                End While
                If Not stationReader Is Nothing Then
                    If Not stationReader.IsClosed Then stationReader.Close()
                    stationReader = Nothing
                End If
                ' Flows and years go under direction-specific keys for directions 1 and 2;
                ' direction 3 fetches them but stores neither.
                If intDir = 1 Then
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamStationFlows", htWatershedStat1, False)
                    ApConfigBasic.HashtableAddValue(htParams, "UpstreamStationYears", htWatershedStat2, False)
                ElseIf intDir = 2 Then
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamStationFlows", htWatershedStat1, False)
                    ApConfigBasic.HashtableAddValue(htParams, "DownstreamStationYears", htWatershedStat2, False)
                End If
                ' Reads every statistic type, independent of the station, into a code-to-name
                ' table and a code-to-value table.
                strStationSQL = "SELECT * FROM STATTYPE"

                ouncommand = New OleDbCommand(strStationSQL, NSSstationCon)
                stationReader = ouncommand.ExecuteReader()
                Dim htStatTypeNameDesc As New Hashtable
                While stationReader.Read()
                    strStattypeCode = "" & stationReader("STATISTICTYPECODE")
                    strstat = "" & stationReader("STATISTICTYPE")
                    strStattypeID = "" & stationReader("STATISTICTYPEID")
                    ' The value is the type ID times 100000000; for example, ID 3 gives 300000000.
                    ' A non-numeric ID reuses the value from the previous row.
                    If IsNumeric(strStattypeID) Then dblStatunitvalue = CDbl(strStattypeID) * 100000000
                    ApConfigBasic.HashtableAddValue(htStatTypeNameDesc, strStattypeCode, strstat, False)
                    ApConfigBasic.HashtableAddValue(htStatTypeValue, strStattypeCode, dblStatunitvalue, False)
                End While
                If Not stationReader Is Nothing Then
                    If Not stationReader.IsClosed Then
                        stationReader.Close()
                        stationReader = Nothing
                    End If
                End If
                ApConfigBasic.HashtableAddValue(htParams, "StatTypeDesc", htStatTypeNameDesc, False)
                ApConfigBasic.HashtableAddValue(htParams, "StatTypeValue", htStatTypeValue, False)

                ' The connection is closed and set to Nothing here, so the Finally block skips it
                ' on the normal path.
                If NSSstationCon IsNot Nothing Then
                    If NSSstationCon.State = ConnectionState.Open Then NSSstationCon.Close()
                    NSSstationCon.Dispose()
                    NSSstationCon = Nothing
                End If

            End If
        Catch ex As Exception
            ' Any exception after the connection opens is logged and passed on as a warning. The
            ' method then falls through and returns htParams with whatever was added before the
            ' error.
            ApConfig.Write2Log("Find Similar Gage: " & ex.ToString(), False, -1, True, "", Nothing)
            If Not messages Is Nothing Then
                messages.AddWarning(ex.ToString())
            End If
            If stationCon IsNot Nothing Then
                If stationCon.State = ConnectionState.Open OrElse stationCon.State = ConnectionState.Connecting Then
                    stationCon.Close()
                End If
                stationCon.Dispose()
                stationCon = Nothing
            End If
        Finally
            ' Releases the COM references held in the cursor variables, if set, so the underlying
            ' objects are freed without waiting for .NET finalisation.
            If pMxFeaturecursorClass IsNot Nothing Then
                Marshal.ReleaseComObject(pMxFeaturecursorClass)
                pMxFeaturecursorClass = Nothing
            End If
            If pCur IsNot Nothing Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            ' Readers and connections left open by an early return or an exception are closed
            ' here; those already set to Nothing are skipped.
            If stationReader IsNot Nothing Then
                If Not stationReader.IsClosed Then stationReader.Close()
                stationReader = Nothing
            End If
            If NSSstationCon IsNot Nothing Then
                If NSSstationCon.State = ConnectionState.Open OrElse NSSstationCon.State = ConnectionState.Connecting Then
                    NSSstationCon.Close()
                End If
                NSSstationCon.Dispose()
                NSSstationCon = Nothing
            End If
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then reader.Close()
                reader = Nothing
            End If
            If stationCon IsNot Nothing Then
                If stationCon.State = ConnectionState.Open OrElse stationCon.State = ConnectionState.Connecting Then
                    stationCon.Close()
                End If
                stationCon.Dispose()
                stationCon = Nothing
            End If
            ' A full garbage collection runs at the end of each call, so released COM wrappers and
            ' OLE DB objects are finalised promptly.
            GC.Collect()
        End Try
        ' The Hashtable passed in is returned, carrying the entries added or replaced above.
        Return htParams
    End Function
#End Region
End Class
