' Finds the single state that a comma-separated list of region IDs belongs to and the GIS basin
' characteristics those regions need, then writes the results into the shared hashtable.
' GetParamsForRegions first queries the NSS .mdb database for the regions' state code and regional
' parameter IDs. It then looks the state up through libStreamstatsDB to get its name and code.
' Next it opens a second .mdb database to turn each parameter ID into a GIS parameter name, adding
' any related parameters declared in the XML configuration. AddInListParameters turns the region
' list into positional OLE DB parameters for the IN clauses, and htParams carries both the inputs
' (ApDebug, DREGIONCOL, REGIONLIST) and the outputs (XMLPARALIST, DALLPARAMS, STATEID, STATENAME,
' RETURNMSG).
Imports System.Xml
Imports System.Data.OleDb
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports libStreamstatsDB

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns True only when the main block runs to its end. Every early exit returns False with a
    ''' RETURNMSG entry in htParams: a failed connection, regions that map to zero or several
    ''' states, or an unknown state code. An unexpected exception also sets RETURNCODE to -1. When
    ''' messages is supplied, it receives a warning for each parameter that cannot be computed.
    ''' </summary>
    Public Shared Function GetParamsForRegions(ByVal pMap As IMap, ByVal lOID As Long, ByVal mOID As Long, ByVal LayerName As String, _
                                                ByRef htParams As Hashtable, _
                                                Optional ByRef messages As IGPMessages = Nothing) As Boolean

        ' Never assigned before the two Return statements inside the connection retries, so those
        ' return False; it receives retbool only after the Finally block.
        Dim retVal As Boolean

        Const ProcName As String = "GetParamsforRegions"
        ' Format passed with the elapsed time in the Finally block, giving two decimal places.
        Const stDivide As String = "0.00"
        Dim stateID As String
        Dim StateInAllRegions As String
        Dim sqlString As String
        Dim dRegionIDsColl As dCollection
        Dim sRegions As String
        Dim dAllParamsColl As dCollection
        Dim hsRegionalParmIDs As dCollection
        Dim sReturnMessage As String
        Dim pApFields As ApFields
        Dim pApField As ApField
        Dim pDependApFields As ApFields
        Dim pDoc As System.Xml.XmlNode
        Dim sSpecialStates As String
        Dim sRegionsConnection As String
        ' Start time in .NET ticks of 100 ns, used by the timing entry and the log line in the
        ' Finally block.
        Dim TicksStart As Long = DateTime.Now.Ticks
        Dim iDebug As Integer
        Dim nssConnection As OleDbConnection = Nothing
        Dim nssCommand As OleDbCommand
        Dim nssReader As OleDbDataReader
        Dim iStateCount As Integer
        Dim retbool As Boolean = False
        Dim nssProject As libStreamstatsDB.nssProject
        Dim stateName As String
        Dim sNSSAppDataPath As String

        Try
            Try
                ' ApDebug is read as bit flags: bit 8 enables the trace log lines and the
                ' elapsed-time hashtable entry, and bit 1 enables the timing log line. A missing
                ' or unreadable value falls back to 0, which turns both off.
                iDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch Ex As Exception
                iDebug = 0
            End Try
            ' DREGIONCOL only gates the work through its Count, while REGIONLIST supplies the
            ' actual IDs as a comma-separated string for the IN clauses. A Nothing here makes the
            ' Count access throw into the outer Catch.
            dRegionIDsColl = ApConfigBasic.HashtableGetValue(htParams, "DREGIONCOL", Nothing, True)
            sRegions = ApConfigBasic.HashtableGetValue(htParams, "REGIONLIST", Nothing, True)
            If (iDebug And 8) = 8 Then ApConfig.Write2Log("Count= " & dRegionIDsColl.Count & " reglist " & sRegions, False, -1, True, "", Nothing)
            ' The ApFields node under WshParams in the XML configuration defines the computable
            ' parameters by tag name. pApFields is searched by GIS parameter name below, and
            ' related parameters are marked Required on its field objects.
            pDoc = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
            pApFields = ApConfigWork.apProgMgr.GetApFields(pDoc)

            pDependApFields = New ApFields
            ' With an empty region collection nothing is queried, and the four outputs written
            ' after this block are stored as Nothing because their locals are never assigned.
            If dRegionIDsColl.Count > 0 Then
                stateID = ""
                StateInAllRegions = ""
                iStateCount = 0
                Dim instance As New ExtractParams

                ' NSSDBDataPath points at the NSS database file, and a blank value falls back to
                ' StreamStatsDB.mdb in the application folder. The same path is later handed to
                ' nssProject, so both readers see one database.
                sNSSAppDataPath = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSDBDataPath", "", "")
                Dim sConnectionString As String

                'Determine state
                'look for state code(s)
                sConnectionString = ""
                If sConnectionString = "" Then
                    ' The ACE 12.0 provider is tried first. If Open fails, the Catch rebuilds the
                    ' string with the Jet 4.0 provider on the same file, and the method gives up
                    ' only if that also fails.
                    sConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                    If Trim(sNSSAppDataPath) = "" Then
                        sNSSAppDataPath = ApConfig.AppPath() & "StreamStatsDB.mdb"
                    End If
                    sConnectionString = sConnectionString & "Data Source=" & sNSSAppDataPath
                End If
                If (iDebug And 8) = 8 Then ApConfig.Write2Log("NSSConnection string: " & sConnectionString, False, -1, True, "", Nothing)
                nssConnection = New OleDbConnection()
                nssConnection.ConnectionString = sConnectionString
                Try
                    nssConnection.Open()
                Catch ex1 As Exception
                    Try
                        sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                        sConnectionString = sConnectionString & "Data Source=" & sNSSAppDataPath
                        nssConnection.Dispose()
                        nssConnection = New OleDbConnection()
                        nssConnection.ConnectionString = sConnectionString
                        nssConnection.Open()
                    Catch ex0 As Exception
                        ' Returning here still runs the outer Finally, and retVal is still False,
                        ' so the caller sees False together with this RETURNMSG.
                        sReturnMessage = "Could not open connection " & sConnectionString & "." & vbCrLf & "Check the XML parameter " & _
                            ApConfigWork.K_ApFunction & "(WshParams)/NSSDBDataPath."
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ProcName & ": " & sReturnMessage, False)
                        Return retVal
                    End Try
                End Try
                If nssConnection.State = ConnectionState.Open Then

                    ' Each query gets a fresh command because AddInListParameters appends its
                    ' values to cmd.Parameters. The placeholders must be generated on the same
                    ' command that later runs the SQL, so that the positional '?' values line up.
                    nssCommand = New OleDbCommand("", nssConnection)
                    sqlString = "SELECT DISTINCT(STATECODE) " & _
                                "FROM REGIONS " & _
                                "WHERE REGIONID in (" & AddInListParameters(nssCommand, sRegions) & ")"
                    nssCommand.CommandText = sqlString

                    If (iDebug And 8) = 8 Then ApConfig.Write2Log("sql= " & sqlString & " regions: " & sRegions, False, -1, True, "", Nothing)

                    nssReader = nssCommand.ExecuteReader
                    ' Each distinct STATECODE is appended with a leading space, so one row gives "
                    ' XX" and two rows give " XX YY"; the row count, not the string, decides
                    ' validity below.
                    While nssReader.Read()
                        iStateCount = iStateCount + 1
                        stateID = stateID & " " & nssReader.Item("STATECODE")
                    End While
                    If nssReader IsNot Nothing Then
                        If Not nssReader.IsClosed Then
                            nssReader.Close()
                        End If
                        nssReader.Dispose()
                        nssReader = Nothing
                    End If
                    If nssCommand IsNot Nothing Then
                        nssCommand.Dispose()
                        nssCommand = Nothing
                    End If
                    ' Exactly one state is required. Regions spanning several states, region IDs
                    ' absent from REGIONS, and a single row with a blank code each stop with a
                    ' RETURNMSG and a False result, and the outputs at the end are left unwritten.
                    If iStateCount > 1 Then
                        sReturnMessage = "More than one state was returned for regions " & sRegions & "."
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ProcName & ": " & sReturnMessage, False)
                        Exit Function
                    ElseIf iStateCount = 0 Then
                        sReturnMessage = "Region(s) " & sRegions & "  not defined in the NSS database."
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ProcName & ": " & sReturnMessage, False)
                        Exit Function
                    ElseIf Trim(stateID) = "" Then
                        sReturnMessage = "No state defined in NSS for region(s) " & sRegions & "."
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ProcName & ": " & sReturnMessage, False)
                        Exit Function
                    End If

                    'get relevant parameters list here too
                    hsRegionalParmIDs = New dCollection
                    ' A new command is created so that the region placeholders and their
                    ' parameters are bound afresh for this query.
                    nssCommand = New OleDbCommand("", nssConnection)
                    sqlString = "SELECT PARMID, PARAMETER" & _
                                " FROM [PARAMETERS]" & _
                                " WHERE REGIONID in (" & AddInListParameters(nssCommand, sRegions) & ")"
                    nssCommand.CommandText = sqlString
                    nssReader = nssCommand.ExecuteReader
                    While nssReader.Read()
                        ' Entries are keyed by PARMID with the NSS parameter name as value. The
                        ' loop over ReturnKeys below therefore walks PARMIDs, and
                        ' GetValueString(paramid) recovers the name for warnings.
                        hsRegionalParmIDs.Add("" & nssReader.Item("PARAMETER"), CStr(nssReader.Item("PARMID")))
                        StateInAllRegions &= " " & nssReader.Item("PARAMETER") & " " & nssReader.Item("PARAMETER")
                    End While
                    If nssReader IsNot Nothing Then
                        If Not nssReader.IsClosed Then
                            nssReader.Close()
                        End If
                        nssReader.Dispose()
                        nssReader = Nothing
                    End If
                    If nssCommand IsNot Nothing Then
                        nssCommand.Dispose()
                        nssCommand = Nothing
                    End If

                    ' The first connection is closed here, before nssProject loads the same file
                    ' on its own.
                    If nssConnection IsNot Nothing Then
                        If nssConnection.State = ConnectionState.Open OrElse nssConnection.State = ConnectionState.Connecting OrElse nssConnection.State = ConnectionState.Executing OrElse nssConnection.State = ConnectionState.Fetching Then
                            nssConnection.Close()
                        End If
                        nssConnection.Dispose()
                        nssConnection = Nothing
                    End If

                    nssProject = New libStreamstatsDB.nssProject
                    Try
                        ' A load failure is reported with the full exception text and ends the
                        ' method with False.
                        nssProject.LoadNSSdatabase(sNSSAppDataPath)
                    Catch ex As Exception
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetParamsForRegion: " & ex.ToString, False)
                        Exit Function
                    End Try
                    nssProject.UserMessage("SuppressMessages", MsgBoxStyle.OkOnly, "NSS")
                    If (iDebug And 8) = 8 Then ApConfig.Write2Log("STATEID " & stateID, False, -1, True, "", Nothing)

                    Try
                        Dim states As atcUtility.atcCollection = nssProject.DB.States
                        ' The state list is searched with the trimmed code, which drops the
                        ' leading space added during accumulation. The entry found replaces
                        ' stateID with the record's own Code and supplies stateName. A missing key
                        ' or an item of the wrong type raises inside this Try and is reported as
                        ' an invalid state ID.
                        With CType(CType(states, ArrayList).Item(states.IndexFromKey(Trim(stateID))), libStreamstatsDB.nssState)
                            stateName = .Name
                            stateID = .Code
                        End With
                    Catch ex As Exception
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetParamsForRegion: Invalid stateID: " & stateID & ". Error: " & ex.Message, False)
                        Exit Function
                    End Try
                    If (iDebug And 8) = 8 Then ApConfig.Write2Log("STATENAME " & stateName, False, -1, True, "", Nothing)
                    ' The project's database is closed here, and nssProject is set to Nothing so
                    ' the Finally does not close it a second time.
                    If nssProject IsNot Nothing Then
                        nssProject.DB.db.Close()
                        nssProject = Nothing
                    End If
                    GC.Collect()
                End If
                ' Releases the first connection even on the path where it never reached Open,
                ' before the variable is reused for the second database.
                If nssConnection IsNot Nothing Then
                    If nssConnection.State = ConnectionState.Open OrElse nssConnection.State = ConnectionState.Connecting OrElse nssConnection.State = ConnectionState.Executing OrElse nssConnection.State = ConnectionState.Fetching Then
                        nssConnection.Close()
                    End If
                    nssConnection.Dispose()
                    nssConnection = Nothing
                End If


                'after state definition, connection changes
                sSpecialStates = ""
                sConnectionString = ""
                sRegionsConnection = ""
                ' NSSRegionsConnectionString is treated as a file path, not a full connection
                ' string: only the Data Source comes from it, with ArcHydroSchema.mdb in the
                ' application folder as the default. As with the first database, ACE is tried
                ' first and Jet 4.0 on the same source second.
                sRegionsConnection = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "NSSRegionsConnectionString", "", "")
                If Trim(sRegionsConnection) = "" Then
                    sConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;"
                    sConnectionString = sConnectionString & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"
                Else
                    sConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" & "Data Source=" & sRegionsConnection
                End If

                nssConnection = New OleDbConnection()
                nssConnection.ConnectionString = sConnectionString
                Try
                    nssConnection.Open()
                Catch ex1 As Exception
                    Try
                        If sRegionsConnection = "" Then
                            sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;"
                            sConnectionString = sConnectionString & "Data Source=" & ApConfig.AppPath() & "ArcHydroSchema.mdb"
                        Else
                            sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & sRegionsConnection
                        End If
                        nssConnection.Dispose()
                        nssConnection = New OleDbConnection()
                        nssConnection.ConnectionString = sConnectionString
                        nssConnection.Open()
                    Catch ex0 As Exception
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ProcName & ": " & "Cannot open connection string " & sConnectionString & "." & vbCrLf & "Check the XML parameter " & _
                          "ApFunction(WshParams)/NSSRegionsConnectionString. real error" & ex0.ToString, True)
                        Return retVal
                    End Try
                End Try
                If nssConnection.State = ConnectionState.Open Then

                    ' dAllParamsColl is keyed by GIS parameter name. Directly mapped parameters
                    ' store their NSS PARMID as the value, and related ones store their own tag
                    ' name.
                    dAllParamsColl = New dCollection
                    For Each paramid As String In hsRegionalParmIDs.ReturnKeys
                        Dim sParamName As String = ""
                        ' Each regional PARMID is looked up in GISParameters, and only the first
                        ' matching row's GISParameter name is used; the Exit While skips any
                        ' further rows.
                        sqlString = "SELECT * FROM GISParameters WHERE ID in (" & paramid & ")"
                        nssCommand = New OleDbCommand(sqlString, nssConnection)
                        nssReader = nssCommand.ExecuteReader
                        While nssReader.Read()
                            sParamName = "" & nssReader.Item("GISParameter")
                            Exit While
                        End While
                        If nssReader IsNot Nothing Then
                            If Not nssReader.IsClosed Then
                                nssReader.Close()
                            End If
                            nssReader.Dispose()
                            nssReader = Nothing
                        End If
                        If nssCommand IsNot Nothing Then
                            nssCommand.Dispose()
                            nssCommand = Nothing
                        End If
                        ' An ID with no GIS counterpart is logged, reported as a geoprocessing
                        ' warning when messages is supplied, and then skipped.
                        If sParamName = "" Then
                            ApConfig.Write2Log("There is no GIS parameter corresponding to parameter " & paramid & _
                           "(" & hsRegionalParmIDs.GetValueString(paramid, "") & ") in the GeoDatabase.", False, -1, True, "", Nothing)
                            If messages IsNot Nothing Then
                                messages.AddWarning("There is no GIS parameter corresponding to parameter " & paramid & _
                           "(" & hsRegionalParmIDs.GetValueString(paramid, "") & ") in the GeoDatabase. ")
                            End If
                        Else
                            ' Only the first of several NSS IDs that share one GIS name is kept.
                            ' For example, IDs 5 and 9 that both give the same name produce one
                            ' entry, valued with whichever ID is reached first.
                            If dAllParamsColl.GetValueString(sParamName, "") = "" Then
                                ' sSpecialStates collects only the directly mapped names, space
                                ' separated with a leading space, and becomes XMLPARALIST; related
                                ' parameters added below are not included.
                                sSpecialStates = sSpecialStates & " " & sParamName
                                dAllParamsColl.Add(paramid, sParamName)
                                ' A name absent from the XML ApFields stays in dAllParamsColl but
                                ' is warned about as not computed.
                                pApField = pApFields.GetApFieldByTagName(sParamName)
                                If pApField Is Nothing Then
                                    ApConfig.Write2Log("Parameter " & sParamName & " not defined in XML. This parameter will not be computed.", False, -1, True, "", Nothing)
                                    If messages IsNot Nothing Then
                                        messages.AddWarning("Parameter " & sParamName & " not defined in XML. This parameter will not be computed.")
                                    End If
                                Else
                                    ' A RelatedParams layer lists the fields this parameter
                                    ' depends on. Dependencies are followed two levels deep: each
                                    ' related field, then each field related to that one, and
                                    ' longer chains are not followed. Every field reached is
                                    ' marked Required and added to pDependApFields and
                                    ' dAllParamsColl under its tag name.
                                    If pApField.ApLayers IsNot Nothing AndAlso pApField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing Then
                                        Dim layer As ApLayer = pApField.ApLayers.GetApLayerByTagName("RelatedParams")
                                        If layer IsNot Nothing Then
                                            For Each apfldDep As ApField In layer.Fields.Values
                                                ' Related entries are resolved against pApFields by
                                                ' tag, so the Required flag is set on the
                                                ' configuration's field objects rather than on the
                                                ' layer's entries.
                                                Dim pRelatedApField As ApField = pApFields.GetApFieldByTagName(apfldDep.TagName)
                                                If pRelatedApField IsNot Nothing Then
                                                    If pRelatedApField.ApLayers IsNot Nothing Then
                                                        Dim layerdep As ApLayer = pRelatedApField.ApLayers.GetApLayerByTagName("RelatedParams")
                                                        If layerdep IsNot Nothing Then
                                                            ' Second-level fields are marked and added before
                                                            ' their first-level parent.
                                                            For Each apfldDep2 As ApField In layerdep.Fields.Values
                                                                Dim pRelatedApField2 As ApField = pApFields.GetApFieldByTagName(apfldDep2.TagName)
                                                                If pRelatedApField2 IsNot Nothing Then
                                                                    pRelatedApField2.Required = True
                                                                    pDependApFields.Add(pRelatedApField2, pRelatedApField2.TagName)
                                                                    dAllParamsColl.Add(pRelatedApField2.TagName, pRelatedApField2.TagName)
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                    pRelatedApField.Required = True
                                                    pDependApFields.Add(pRelatedApField, pRelatedApField.TagName)
                                                    dAllParamsColl.Add(pRelatedApField.TagName, pRelatedApField.TagName)
                                                Else
                                                    ' A related tag missing from pApFields only produces
                                                    ' a geoprocessing warning; unlike the other
                                                    ' warnings, it is not written to the log.
                                                    If messages IsNot Nothing Then
                                                        messages.AddWarning("Parameter " & apfldDep.TagName & " not defined in XML. This parameter will not be computed.")
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                If nssConnection IsNot Nothing Then
                    If nssConnection.State = ConnectionState.Open OrElse nssConnection.State = ConnectionState.Connecting OrElse nssConnection.State = ConnectionState.Executing OrElse nssConnection.State = ConnectionState.Fetching Then
                        nssConnection.Close()
                    End If
                    nssConnection.Dispose()
                    nssConnection = Nothing
                End If

                ' After the dependencies, every configured field is appended to pDependApFields as
                ' well.
                For Each pApField In pApFields.Values
                    pDependApFields.Add(pApField, pApField.TagName)
                Next
            End If

            ' Reached only on normal completion; the early exits above skip all four of these
            ' writes.
            ApConfigBasic.HashtableAddValue(htParams, "XMLPARALIST", sSpecialStates, True)
            ApConfigBasic.HashtableAddValue(htParams, "DALLPARAMS", dAllParamsColl, True)
            ' STATEID holds the Code from the libStreamstatsDB state record, not the raw string
            ' from the REGIONS query.
            ApConfigBasic.HashtableAddValue(htParams, "STATEID", stateID, True)
            ApConfigBasic.HashtableAddValue(htParams, "STATENAME", stateName, True)

            retbool = True
        Catch ex As Exception
            ' Any unexpected exception is logged. Because htParams is ByRef, a Nothing table is
            ' replaced so the caller still receives RETURNMSG and RETURNCODE -1.
            ApConfig.Write2Log("GetParamsForRegions: " & ex.ToString, True, -1, True, "", Nothing)
            If htParams Is Nothing Then
                htParams = New Hashtable
            End If
            If htParams IsNot Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetParamsForRegion: " & ex.ToString, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            End If
        Finally
            ' This cleanup runs on every exit, including Exit Function and Return inside the Try,
            ' so any reader, command or connection left open by an early exit is released here.
            If nssReader IsNot Nothing Then
                If Not nssReader.IsClosed Then
                    nssReader.Close()
                End If
                nssReader.Dispose()
                nssReader = Nothing
            End If
            If nssCommand IsNot Nothing Then
                nssCommand.Dispose()
                nssCommand = Nothing
            End If
            If nssConnection IsNot Nothing Then
                If nssConnection.State = ConnectionState.Open OrElse nssConnection.State = ConnectionState.Connecting OrElse nssConnection.State = ConnectionState.Executing OrElse nssConnection.State = ConnectionState.Fetching Then
                    nssConnection.Close()
                End If
                nssConnection.Dispose()
                nssConnection = Nothing
            End If
            ' Closes the NSS project's database only if the normal path above has not already
            ' released it.
            If nssProject IsNot Nothing Then
                If nssProject.DB.db IsNot Nothing Then
                    nssProject.DB.db.Close()
                End If
                nssProject = Nothing
            End If
            ' With bit 8 set, the elapsed time goes into htParams under the key
            ' "GetParamsForRegions:". The 10000000 passed is the number of ticks per second, so
            ' 25,000,000 elapsed ticks correspond to 2.50 seconds in the 0.00 format with unit s.
            If (iDebug And 8) = 8 Then ApConfigBasic.HashtableAddValue(htParams, "GetParamsForRegions:", ApConfigBasic.GetDSMsg(TicksStart, -1, 10000000, stDivide, "s"), False)
            If (iDebug And 1) = 1 Then ApConfig.Write2Log("GetParamsForRegions: ", False, TicksStart, True, "", Nothing)
            GC.Collect()
        End Try

        ' Only the normal path reaches here. Exit Function bypasses this line and returns the
        ' function's default value, False.
        retVal = retbool
        Return retVal

    End Function

    ''' <summary>
    ''' Builds a '?' placeholder list for an SQL IN clause and binds each list item to cmd as a
    ''' positional OLE DB parameter, in list order. For example, "'A''B', 12, x" adds the string
    ''' A'B, the Long 12 and the string x, and returns "?,?,?".
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal sList As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        For Each sItem As String In sList.Split(","c)
            Dim sValue As String = sItem.Trim()
            ' Blank items, such as one left by a trailing comma, add neither a parameter nor a
            ' placeholder, so "1,,2," yields "?,?". A list with no non-blank items returns an
            ' empty string.
            If sValue = "" Then Continue For
            Dim lValue As Long
            ' Single-quoted items are unwrapped and their doubled quotes undone, so they bind as
            ' text even when numeric; '07' stays the string 07 rather than becoming the number 7.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                cmd.Parameters.AddWithValue("?", sValue.Substring(1, sValue.Length - 2).Replace("''", "'"))
            ElseIf Long.TryParse(sValue, lValue) Then
                cmd.Parameters.AddWithValue("?", lValue)
            Else
                cmd.Parameters.AddWithValue("?", sValue)
            End If
            ' Adding one placeholder per parameter keeps the count and order matching, which
            ' positional OLE DB parameters require.
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders)
    End Function

End Class
