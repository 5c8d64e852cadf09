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
        ' The control specifications as 007's CreateHMSProject writes them.
        Dim dtStart As Date = CDate(startDate)
        Dim dtEnd As Date = CDate(endDate)
        Using tw As New IO.StreamWriter(IO.Path.Combine(sDir, sControlFile))
            tw.WriteLine("Control: " & sControl)
            tw.WriteLine("     Last Modified Date: " & Now.ToString("dd MMMM yyyy"))
            tw.WriteLine("     Last Modified Time: " & Now.Hour & ":" & Now.Minute)
            tw.WriteLine("     Start Date: " & dtStart.ToString("dd MMMM yyyy"))
            tw.WriteLine("     Start Time: " & dtStart.Hour & ":" & dtStart.Minute)
            tw.WriteLine("     End Date: " & dtEnd.ToString("dd MMMM yyyy"))
            tw.WriteLine("     End Time: " & dtEnd.Hour & ":" & dtEnd.Minute)
            tw.WriteLine("     Time Interval: " & timeInterval)
            tw.WriteLine("End:")
        End Using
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
    ''' Writes the flows of HEC-HMS run runName (hmsFile) into the HEC-RAS flow file rasFlowFile
    ''' (steady or unsteady) at the cross sections of apLayers. sError is empty on success, else
    ''' the reason it failed. The HMS results are kept in a HEC-DSS file, which cannot be read
    ''' here, so the flow file is never updated.
    ''' </summary>
    Public Shared Function UpdateRASFlow(ByVal apLayers As ApLayers, ByVal rasFlowFile As String, ByVal hmsFile As String, ByVal runName As String,
                                         ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel, ByVal messages As IGPMessages,
                                         ByRef sError As String, ByVal isSteady As Boolean) As String
        If rasFlowFile = "" OrElse Not IO.File.Exists(rasFlowFile) Then
            sError = "HEC-RAS flow file " & rasFlowFile & " does not exist."
        ElseIf hmsFile = "" OrElse Not IO.File.Exists(hmsFile) Then
            sError = "HEC-HMS project file " & hmsFile & " does not exist."
        Else
            sError = "The HEC-HMS results of run " & runName & " (HEC-DSS) cannot be read on this machine; " & rasFlowFile & " was not updated."
        End If
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("UpdateRASFlow: " & sError)
        Return ""
    End Function
End Class
