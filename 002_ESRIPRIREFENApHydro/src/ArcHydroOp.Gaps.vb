Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Operations of ArcHydroOp that the parts' tools call (004's RunRAS and RunHMS, 005's
''' ComputeNSSParameters) and that no piece declared.
''' </summary>
Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Runs the HEC-RAS project projFile. outComplete is empty on success, else the reason it
    ''' failed; sdfFile is the spatial data file the run exports. HEC-RAS is an outside program
    ''' that is not installed here, so a run never completes.
    ''' </summary>
    Public Shared Function RunRAS(ByVal projFile As String, ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel,
                                  ByVal messages As IGPMessages, ByRef outComplete As String, ByRef sdfFile As String) As String
        sdfFile = ""
        If projFile = "" OrElse Not IO.File.Exists(projFile) Then
            outComplete = "HEC-RAS project file " & projFile & " does not exist."
        Else
            outComplete = "HEC-RAS is not available on this machine; " & projFile & " was not run."
        End If
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunRAS: " & outComplete)
        Return ""
    End Function

    ''' <summary>
    ''' Runs the HEC-HMS project hmsFile for runName from startDate to endDate at timeInterval
    ''' minutes. strMsg is empty on success, else the reason it failed. HEC-HMS is an outside
    ''' program that is not installed here, so a run never completes.
    ''' </summary>
    Public Shared Sub RunHMS(ByVal hmsFile As String, ByVal startDate As String, ByVal endDate As String, ByVal timeInterval As Long,
                             ByVal runName As String, ByVal debuglevel As Integer, ByVal trackcancel As ITrackCancel,
                             ByVal messages As IGPMessages, ByRef strMsg As String)
        If hmsFile = "" OrElse Not IO.File.Exists(hmsFile) Then
            strMsg = "HEC-HMS project file " & hmsFile & " does not exist."
        Else
            strMsg = "HEC-HMS is not available on this machine; run " & runName & " of " & hmsFile & " was not made."
        End If
        If (debuglevel And 1) = 1 Then ApConfig.Write2Log("RunHMS: " & strMsg)
    End Sub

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
