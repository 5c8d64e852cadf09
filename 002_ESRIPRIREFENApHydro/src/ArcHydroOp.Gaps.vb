Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Operations of ArcHydroOp that the parts' tools call (004's RunRAS and RunHMS, 005's
''' ComputeNSSParameters) and that no piece declared.
''' </summary>
Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Runs the current plan of the HEC-RAS project projFile through HEC-RAS's controller. outComplete is
    ''' empty on success, else the reason it failed; sdfFile is the spatial data file the project exports
    ''' for GIS (its .RASexport.sdf) when there is one. Returns the messages of the computation.
    ''' </summary>
    Public Shared Function RunRAS(ByVal projFile As String, ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel,
                                  ByVal messages As IGPMessages, ByRef outComplete As String, ByRef sdfFile As String) As String
        sdfFile = ""
        outComplete = ""
        If projFile = "" OrElse Not IO.File.Exists(projFile) Then
            outComplete = "HEC-RAS project file " & projFile & " does not exist."
            If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunRAS: " & outComplete)
            Return ""
        End If
        Dim pRAS As Object = CreateObject("RAS41.HECRASController")
        Dim nMsg As Integer = 0
        Dim sMsgs() As String = Nothing
        Dim bDone As Boolean
        Try
            pRAS.Project_Open(projFile)
            bDone = pRAS.Compute_CurrentPlan(nMsg, sMsgs)
            pRAS.Project_Close()
        Finally
            pRAS.QuitRas()
        End Try
        Dim sRun As String = If(sMsgs Is Nothing, "", String.Join(vbCrLf, sMsgs))
        If Not bDone Then
            outComplete = "HEC-RAS did not compute the current plan of " & projFile & ": " & sRun
        ElseIf IO.File.Exists(IO.Path.ChangeExtension(projFile, ".RASexport.sdf")) Then
            sdfFile = IO.Path.ChangeExtension(projFile, ".RASexport.sdf")
        End If
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunRAS: " & projFile & ": " & sRun)
        Return If(bDone, sRun, "")
    End Function

    ''' <summary>
    ''' Runs HEC-HMS run runName of the project hmsFile from startDate to endDate at timeInterval minutes:
    ''' the run's control specifications (named in the project's .run file, their file in the .hms file)
    ''' get that time window, then HEC-HMS (HEC-HMS.exe beside the program) computes the run from a script.
    ''' strMsg is empty on success, else the reason it failed.
    ''' </summary>
    Public Shared Sub RunHMS(ByVal hmsFile As String, ByVal startDate As String, ByVal endDate As String, ByVal timeInterval As Long,
                             ByVal runName As String, ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel,
                             ByVal messages As IGPMessages, ByRef strMsg As String)
        strMsg = ""
        If hmsFile = "" OrElse Not IO.File.Exists(hmsFile) Then
            strMsg = "HEC-HMS project file " & hmsFile & " does not exist."
            If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunHMS: " & strMsg)
            Exit Sub
        End If
        Dim sDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(hmsFile))
        Dim sProject As String = IO.Path.GetFileNameWithoutExtension(hmsFile)
        Dim sRunFile As String = IO.Path.Combine(sDir, sProject & ".run")
        Dim sControl As String = HMSBlockValue(sRunFile, "Run", runName, "Control")
        If sControl = "" Then
            strMsg = "Run " & runName & " (with its Control) not found in " & sRunFile & "."
            Exit Sub
        End If
        Dim sControlFile As String = HMSBlockValue(hmsFile, "Control", sControl, "FileName")
        If sControlFile = "" Then sControlFile = sControl & ".control"
        WriteHMSControlFile(IO.Path.Combine(sDir, sControlFile), sControl, CDate(startDate), CDate(endDate), timeInterval)
        ' The script HEC-HMS runs: open the project, compute the run.
        Dim sScript As String = IO.Path.Combine(sDir, sProject & "_" & runName.Replace(" ", "_") & ".script")
        IO.File.WriteAllLines(sScript, New String() {"from hms.model.JythonHms import *",
                                                     "OpenProject(""" & sProject & """, """ & sDir & """)",
                                                     "Compute(""" & runName & """)",
                                                     "Exit(1)"})
        Dim pHMS As New Process
        pHMS.StartInfo.FileName = ApConfig.AppPath() & "HEC-HMS.exe"
        pHMS.StartInfo.Arguments = "-s """ & sScript & """"
        pHMS.StartInfo.WorkingDirectory = sDir
        pHMS.StartInfo.UseShellExecute = False
        pHMS.StartInfo.RedirectStandardOutput = True
        pHMS.Start()
        Dim sOut As String = pHMS.StandardOutput.ReadToEnd().Trim()
        pHMS.WaitForExit()
        If pHMS.ExitCode <> 0 Then
            strMsg = "HEC-HMS did not compute run " & runName & " of " & hmsFile & ": " & sOut
        ElseIf messages IsNot Nothing AndAlso sOut <> "" Then
            messages.AddMessage(sOut)
        End If
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunHMS: " & sOut)
    End Sub

    ''' <summary>
    ''' Writes a HEC-HMS control file: the control's name, when it was written, the start and end of the run and its
    ''' time interval (minutes). Hour and minute are written without zero padding, so 09:05 becomes 9:5. Also 007's
    ''' CreateHMSProject writes its control file here.
    ''' </summary>
    Public Shared Sub WriteHMSControlFile(ByVal path As String, ByVal controlName As String, ByVal dtStart As Date, ByVal dtEnd As Date, ByVal timeInterval As Long)
        Using tw As New IO.StreamWriter(path)
            tw.WriteLine("Control: " & controlName)
            tw.WriteLine("     Last Modified Date: " & Now.ToString("dd MMMM yyyy"))
            tw.WriteLine("     Last Modified Time: " & Now.Hour & ":" & Now.Minute)
            tw.WriteLine("     Start Date: " & dtStart.ToString("dd MMMM yyyy"))
            tw.WriteLine("     Start Time: " & dtStart.Hour & ":" & dtStart.Minute)
            tw.WriteLine("     End Date: " & dtEnd.ToString("dd MMMM yyyy"))
            tw.WriteLine("     End Time: " & dtEnd.Hour & ":" & dtEnd.Minute)
            tw.WriteLine("     Time Interval: " & timeInterval)
            tw.WriteLine("End:")
        End Using
    End Sub

    ''' <summary>
    ''' In a HEC-HMS text file of blocks ("Kind: name" ... "End:"), the value of "key:" in the block of
    ''' that kind and name; "" when the file, the block or the key is not there.
    ''' </summary>
    Private Shared Function HMSBlockValue(ByVal sFile As String, ByVal sKind As String, ByVal sName As String, ByVal sKey As String) As String
        If Not IO.File.Exists(sFile) Then Return ""
        Dim bIn As Boolean = False
        For Each sLine As String In IO.File.ReadAllLines(sFile)
            Dim sTrim As String = sLine.Trim()
            Dim i As Integer = sTrim.IndexOf(":"c)
            If i < 0 Then Continue For
            Dim sLeft As String = sTrim.Substring(0, i).Trim()
            Dim sRight As String = sTrim.Substring(i + 1).Trim()
            If Not bIn Then
                bIn = String.Equals(sLeft, sKind, StringComparison.OrdinalIgnoreCase) AndAlso sRight = sName
            ElseIf String.Equals(sLeft, "End", StringComparison.OrdinalIgnoreCase) Then
                bIn = False
            ElseIf String.Equals(sLeft, sKey, StringComparison.OrdinalIgnoreCase) Then
                Return sRight
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Computes the NSS parameters the user chose (the required fields of pRParams) for each
    ''' watershed of the Watershed layer: a parameter whose layer is a grid gets the grid's mean
    ''' over the watershed (zonal statistics, which need Spatial Analyst), written to the
    ''' watershed's field of that name. Returns 0 when done, 1 when it could not start (sMsg
    ''' says why); problems with single parameters are listed in sMsg2.
    ''' </summary>
    Public Shared Function ComputeNSSParameters(ByVal pControlLayers As ApLayers, ByVal pNSSLayers As ApLayers, ByVal pGlobalDColl As dCollection,
                                                ByVal sConfigNodeName As String, ByVal sTitle As String, ByRef sMsg2 As String, ByRef sMsg As String,
                                                ByVal pRParams As ApFields, ByVal pMap As IMap, ByVal bSilent As Boolean) As Integer
        Dim exMessage As String = ""
        RasterHelper.CheckSpatialAnalystLicense(exMessage)
        If exMessage <> "" Then
            sMsg = exMessage
            Return 1
        End If
        Dim pWshLayer As ApLayer = pControlLayers.GetApLayerByTagName("Watershed")
        If pWshLayer Is Nothing OrElse pWshLayer.pLayer Is Nothing Then
            sMsg = "Watershed layer not found."
            Return 1
        End If
        Dim pWshFC As IFeatureClass = CType(pWshLayer.pLayer, IFeatureLayer).FeatureClass
        ' The scratch tables go under the TempLocation the command passes (the system temporary folder when empty).
        Dim sTempDir As String = "" & pGlobalDColl.GetValue("TempLocation")
        If sTempDir <> "" AndAlso Not sTempDir.EndsWith("\") Then sTempDir &= "\"
        sTempDir = RasterHelper.GetTempRasterWorkspace(sTempDir)
        For Each pField As ApField In pRParams.Values
            If Not pField.Required OrElse pField.ApLayers Is Nothing Then Continue For
            Dim iFld As Integer = pWshFC.FindField(pField.Name)
            If iFld < 0 Then
                sMsg2 &= pField.Name & " is not a field of " & pWshFC.AliasName & "." & vbCrLf
                Continue For
            End If
            For Each pParamLayer As ApLayer In pField.ApLayers.Values
                Dim pRasterLayer As IRasterLayer = TryCast(pParamLayer.pLayer, IRasterLayer)
                If pRasterLayer Is Nothing Then Continue For
                exMessage = ""
                Dim pStats As ITable = RasterHelper.ZonalStatsAsTableGP(pWshLayer.pLayer, pWshFC.OIDFieldName, pRasterLayer.FilePath,
                                                                       sTempDir & pField.Name & "_zs.dbf", exMessage)
                If pStats Is Nothing Then
                    sMsg2 &= pField.Name & ": " & exMessage & vbCrLf
                    Continue For
                End If
                Dim iZone As Integer = pStats.FindField(pWshFC.OIDFieldName)
                Dim iMean As Integer = pStats.FindField("MEAN")
                Dim pCursor As ICursor = pStats.Search(Nothing, False)
                Dim pRow As IRow = pCursor.NextRow
                Do While Not pRow Is Nothing
                    Dim pFeature As IFeature = pWshFC.GetFeature(CInt(pRow.Value(iZone)))
                    pFeature.Value(iFld) = pRow.Value(iMean)
                    pFeature.Store()
                    pRow = pCursor.NextRow
                Loop
            Next
        Next
        Return 0
    End Function

    ' Names part 004 uses.
    ''' <summary>
    ''' Writes the flows of HEC-HMS run runName (project hmsFile) into the flow file of the HEC-RAS project
    ''' rasFlowFile (its .prj: the current plan's flow file, else the project's first) at the cross sections
    ''' of the XSCutLines layer of apLayers (RIVERCODE, REACHCODE, STATION): each gets the flow of the HMS
    ''' element its NODENAME names, read from the run's results in its HEC-DSS file (path parts B the
    ''' element, C FLOW, F RUN:runName). A steady flow file gets the peak flows as one profile named after
    ''' the run, an unsteady one a flow hydrograph boundary at each cross section. sError is empty on
    ''' success, else the reason it failed. Returns what was written.
    ''' </summary>
    Public Shared Function UpdateRASFlow(ByVal apLayers As ApLayers, ByVal rasFlowFile As String, ByVal hmsFile As String, ByVal runName As String,
                                         ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel, ByVal messages As IGPMessages,
                                         ByRef sError As String, ByVal isSteady As Boolean) As String
        sError = ""
        If rasFlowFile = "" OrElse Not IO.File.Exists(rasFlowFile) Then
            sError = "HEC-RAS project file " & rasFlowFile & " does not exist."
            Return ""
        ElseIf hmsFile = "" OrElse Not IO.File.Exists(hmsFile) Then
            sError = "HEC-HMS project file " & hmsFile & " does not exist."
            Return ""
        End If
        ' The flow file of the RAS project.
        Dim sFlowExt As String = RASFileValue(IO.Path.ChangeExtension(rasFlowFile, "." & RASFileValue(rasFlowFile, "Current Plan")), "Flow File")
        If sFlowExt = "" Then sFlowExt = RASFileValue(rasFlowFile, If(isSteady, "Flow File", "Unsteady File"))
        If sFlowExt = "" Then
            sError = "The HEC-RAS project " & rasFlowFile & " names no flow file."
            Return ""
        End If
        Dim sFlowFile As String = IO.Path.ChangeExtension(rasFlowFile, "." & sFlowExt)
        ' The cross sections and the HMS elements whose flows they take.
        Dim pXSLayer As ApLayer = apLayers.GetApLayerByTagName("XSCutLines")
        Dim pXSFC As IFeatureClass = CType(pXSLayer.pLayer, IFeatureLayer).FeatureClass
        Dim iRiver As Integer = pXSFC.FindField("RIVERCODE"), iReach As Integer = pXSFC.FindField("REACHCODE")
        Dim iStation As Integer = pXSFC.FindField("STATION"), iNode As Integer = pXSFC.FindField("NODENAME")
        ' The run's results: the DSS file its .run block names (else <project>.dss).
        Dim sHMSDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(hmsFile))
        Dim sDSSFile As String = HMSBlockValue(IO.Path.ChangeExtension(hmsFile, ".run"), "Run", runName, "DSS File")
        If sDSSFile = "" Then sDSSFile = IO.Path.GetFileNameWithoutExtension(hmsFile) & ".dss"
        sDSSFile = IO.Path.Combine(sHMSDir, sDSSFile)
        If Not IO.File.Exists(sDSSFile) Then
            sError = "The results of HEC-HMS run " & runName & " (" & sDSSFile & ") do not exist."
            Return ""
        End If
        Dim htFlows As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim htInterval As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim idUser(600) As Integer
        If Not OpenDSSFile(sDSSFile, idUser, sError) Then
            If sError = "" Then sError = "The HEC-DSS file " & sDSSFile & " could not be opened."
            Return ""
        End If
        Try
            If Not GenerateDSSCatalog(sDSSFile, idUser, sError) Then Return ""
            Dim nPaths As Long = 0
            Dim sPaths() As String = Nothing
            PathNamesInDSSCatalog(Left(sDSSFile, Len(sDSSFile) - 3) & "dsc", nPaths, sPaths, sError)
            If sError <> "" Then Return ""
            For i As Integer = 0 To CInt(nPaths) - 1
                Dim sPath As String = sPaths(i)
                Dim sB As String = "", sC As String = "", sD As String = "", sE As String = "", sF As String = ""
                If ExtractPathPart(sPath, "B", sB) <> 0 OrElse ExtractPathPart(sPath, "C", sC) <> 0 OrElse ExtractPathPart(sPath, "D", sD) <> 0 OrElse
                   ExtractPathPart(sPath, "E", sE) <> 0 OrElse ExtractPathPart(sPath, "F", sF) <> 0 Then Continue For
                If Not String.Equals(sC.Trim, "FLOW", StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(sF.Trim, "RUN:" & runName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim nValues As Integer, nExist As Integer, iType As Integer, iStat As Integer, iOffset As Integer
                Dim sType As String = Space(8), sUnits As String = Space(8)
                ZDTYPE(idUser(1), sPath, Len(sPath), nValues, nExist, sType, Len(sType), iType)
                If nValues <= 0 Then Continue For
                Dim sValues(nValues) As Single
                Dim sStart As String = sD.Trim, sTime As String = "0000"
                ZRRTS(idUser(1), sPath, Len(sPath), sStart, Len(sStart), sTime, Len(sTime), nValues, sValues(1), sUnits, Len(sUnits), sType, Len(sType), iOffset, iStat)
                If iStat <> 0 Then Continue For
                Dim sSeries(nValues - 1) As Single
                System.Array.Copy(sValues, 1, sSeries, 0, nValues)
                htFlows(sB.Trim) = sSeries
                htInterval(sB.Trim) = sE.Trim
            Next
        Finally
            ZCLOSE(idUser(1))
        End Try
        ' The flow entries of the flow file, one per cross section whose element has flows.
        Dim sEntries As New List(Of String)
        Dim sLocations As New List(Of String)
        Dim nEntries As Integer = 0
        Dim pCursor As IFeatureCursor = pXSFC.Search(Nothing, False)
        Dim pFeature As IFeature = pCursor.NextFeature
        Do While pFeature IsNot Nothing
            Dim sNode As String = ("" & pFeature.Value(iNode).ToString).Trim
            If htFlows.ContainsKey(sNode) Then
                Dim sSeries() As Single = CType(htFlows(sNode), Single())
                Dim sLocation As String = ("" & pFeature.Value(iRiver).ToString).PadRight(16) & "," & ("" & pFeature.Value(iReach).ToString).PadRight(16) & "," &
                                          ("" & pFeature.Value(iStation).ToString).PadRight(8)
                If isSteady Then
                    sEntries.Add("River Rch & RM=" & sLocation)
                    sEntries.Add(sSeries.Max().ToString("0.###").PadLeft(8))
                Else
                    sEntries.Add("Boundary Location=" & sLocation & ",        ,                ,                ,                ,                ")
                    sEntries.Add("Interval=" & htInterval(sNode).ToString)
                    sEntries.Add("Flow Hydrograph= " & sSeries.Length & " ")
                    For k As Integer = 0 To sSeries.Length - 1 Step 10
                        sEntries.Add(String.Concat(sSeries.Skip(k).Take(10).Select(Function(v) v.ToString("0.###").PadLeft(8))))
                    Next
                    sEntries.Add("Use DSS=False")
                End If
                sLocations.Add(sLocation)
                nEntries += 1
            ElseIf messages IsNot Nothing Then
                messages.AddWarning("No flow of " & sNode & " in run " & runName & ".")
            End If
            pFeature = pCursor.NextFeature
        Loop
        If nEntries = 0 Then
            sError = "None of the cross sections' elements (NODENAME) has a flow in run " & runName & " of " & sDSSFile & "."
            Return ""
        End If
        ' The flow file keeps its other lines; the steady flow entries (with their value lines), or the boundaries
        ' at the cross sections written, are replaced.
        Dim sKept As New List(Of String)
        Dim sHead As New List(Of String)
        If IO.File.Exists(sFlowFile) Then
            Dim bSkip As Boolean = False
            For Each sLine As String In IO.File.ReadAllLines(sFlowFile)
                If isSteady Then
                    If bSkip AndAlso Not sLine.Contains("=") Then Continue For
                    bSkip = sLine.StartsWith("River Rch & RM=")
                    If bSkip OrElse sLine.StartsWith("Number of Profiles=") OrElse sLine.StartsWith("Profile Names=") Then Continue For
                Else
                    If sLine.StartsWith("Boundary Location=") Then bSkip = sLocations.Any(Function(l) sLine.StartsWith("Boundary Location=" & l))
                    If bSkip Then Continue For
                End If
                If sLine.StartsWith("Flow Title=") OrElse sLine.StartsWith("Program Version=") Then sHead.Add(sLine) Else sKept.Add(sLine)
            Next
        End If
        If sHead.Count = 0 Then sHead.Add("Flow Title=" & runName)
        If isSteady Then
            sHead.Add("Number of Profiles= 1 ")
            sHead.Add("Profile Names=" & runName)
        End If
        IO.File.WriteAllLines(sFlowFile, sHead.Concat(sEntries).Concat(sKept).ToArray())
        Dim sBack As String = sFlowFile & ": " & nEntries & " cross section(s) given the flows of HEC-HMS run " & runName & "."
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("UpdateRASFlow: " & sBack)
        Return sBack
    End Function

    ''' <summary>The value of a "Key=value" line of a HEC-RAS text file ("" when the file or the line is not there).</summary>
    Private Shared Function RASFileValue(ByVal sFile As String, ByVal sKey As String) As String
        If Not IO.File.Exists(sFile) Then Return ""
        For Each sLine As String In IO.File.ReadAllLines(sFile)
            Dim i As Integer = sLine.IndexOf("="c)
            If i > 0 AndAlso String.Equals(sLine.Substring(0, i).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(i + 1).Trim
        Next
        Return ""
    End Function
End Class
