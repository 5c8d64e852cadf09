' Fills configured attribute fields on a subwatershed polygon layer or a line layer by running one
' geoprocessing tool per required field. Each function finds its layer by tag in ApLayers and
' checks whether that layer has a selection. It then calls ComputeLocalParameters and walks the
' sorted fields, handing each required one to ExecuteGPTool with the same cFieldsOut collection.
' The line variant can also pass a line raster layer and its grid ID field name, so that chosen
' fields read the raster instead of the features. Field failure text reaches the caller through
' sMessage, and unexpected errors reach it through exMessage.
Partial Public Class ExtractParams

#Region "ComputeSubwatershedParameters"
    Public Shared Function ComputeSubwatershedParameters(ByVal ApLayers As ApFramework.ApLayers, ByVal m_sPath As String, ByVal m_ConfigNodeName As String, ByVal sTitle As String, ByVal bMap As Boolean, ByRef sMessage As String, ByRef exMessage As String, Optional ByVal cApFieldsSorted As ApFramework.ApFields = Nothing, Optional ByVal dataPath As String = "", Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal sCustomFunctionNode As String = "", Optional ByVal bSilent As Boolean = False, Optional ByRef htParams As Hashtable = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Long
        'compute all attribute fields defined in configuration file

        Dim ms As New ApFramework.ApUtilsGen
        Dim pGeoprocUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim rcGP As Long
        Dim cFieldsDefault As ApFramework.dCollection
        Dim cFieldsOut As New ApFramework.dCollection
        Dim sMsgSubWshd As String = ""
        Dim pAPlayerSubWshd As ApFramework.ApLayer
        Dim pAPlayerOutlet As ApFramework.ApLayer
        Dim sSQL As String
        Dim sSQLFields As String = ""
        Dim sMsg As String = ""
        Dim sTaskReport As String = ""

        Dim pTableBufferResult As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFcursorIn As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFCursorFeatureClass As ESRI.ArcGIS.ArcMapUI.IFeatureLayerCursor
        Dim pFSubWshd As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFCLayerSubWshd As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFSelect As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelSetSubWshd As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pSelSetOutlet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim lSelCount As Long
        Dim bSelRecords As Boolean
        Dim sTmpWorkspace As String = ""
        Dim conKeyStreamID As String
        Dim conKeyDrainID As String
        Dim apHydroIDField As ApFramework.ApField, HydroIDFieldName As String
        Dim apDrainIDField As ApFramework.ApField, DrainIDFieldName As String

        Try
            ' An empty m_sPath skips this check. A non-empty path that cannot be opened as a
            ' raster workspace returns 20003, with the path in exMessage, before any layer is
            ' read. The Finally block below still runs on this early exit.
            If m_sPath <> "" AndAlso CType(ms.OpenRasterWorkspace(m_sPath), ESRI.ArcGIS.Geodatabase.IWorkspace) Is Nothing Then
                exMessage = "Invalid datapath " & m_sPath & "."
                ComputeSubwatershedParameters = 20003
                Exit Function
            End If

            ' The layer and its HydroID and DrainID fields are looked up by tag rather than by
            ' name, so the actual field names come from configuration.
            pAPlayerSubWshd = ApLayers.GetApLayerByTagName("Subwatershed")
            pFCLayerSubWshd = pAPlayerSubWshd.pLayer
            pFSubWshd = pFCLayerSubWshd.FeatureClass
            apHydroIDField = pAPlayerSubWshd.Fields.GetApFieldByTagName("HYDROID")
            apDrainIDField = pAPlayerSubWshd.Fields.GetApFieldByTagName("DRAINID")
            HydroIDFieldName = apHydroIDField.Name
            DrainIDFieldName = apDrainIDField.Name
            pFSubWshd.FindField(HydroIDFieldName)
            pFSubWshd.FindField(DrainIDFieldName)

            If Not cApFieldsSorted Is Nothing Then
                ' Builds a comma-separated list of the sorted field names; for example, fields A,
                ' B and C give "A,B,C", and an empty collection leaves the list empty.
                For Each pField As ApFramework.ApField In cApFieldsSorted.Values
                    If sSQLFields = "" Then
                        sSQLFields = pField.Name
                    Else
                        sSQLFields += "," & pField.Name
                    End If

                Next
            End If

            'Get selection
            pFSelect = pFCLayerSubWshd
            ' The feature layer is read through its IFeatureSelection interface. The size of its
            ' selection decides whether the tools work on selected features or on every feature.
            pSelSetSubWshd = pFSelect.SelectionSet
            lSelCount = pSelSetSubWshd.Count
            sTmpWorkspace = ApHydro.RasterHelper.GetTempRasterWorkspace("")

            'if nothing is selected, process all records
            bSelRecords = False
            ' A count of 0 leaves bSelRecords False, so the whole layer is processed. Otherwise
            ' the selection set is refreshed, and only those features are passed on through the
            ' flag.
            If lSelCount = 0 Then
                bSelRecords = False
            Else
                bSelRecords = True
                pSelSetSubWshd.Refresh()
            End If 'lSelCount = 0 Then

            ''make sure datapath ends with \
            If m_sPath <> "" Then
                ' Ensures a trailing backslash, so "work" becomes "work\" and "work\" is left
                ' unchanged.
                m_sPath = IIf(Right(m_sPath, 1) = "\", m_sPath, m_sPath & "\")
            End If

            Dim pLineFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            Dim pOutletFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            ' The cFieldsOut collection passed here is the same one given to every ExecuteGPTool
            ' call below, so whatever it holds is shared by all fields in this run.
            ComputeLocalParameters(cApFieldsSorted, m_ConfigNodeName, pMap, pLineFeature, pOutletFeature, pAPlayerSubWshd, pAPlayerOutlet, sSQL, cFieldsOut, cFieldsDefault, m_sPath, "", messages, htParams, Nothing)

            ApFramework.ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for each parameter...")
            ' Tools run in the order of the sorted collection, and fields not marked Required are
            ' skipped.
            For Each pField As ApFramework.ApField In cApFieldsSorted.Values
                If pField.Required = True Then

                    ApFramework.ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for  " & pField.Name)

                    ' Exceptions from one field are caught here and their text kept in sMsg so
                    ' the remaining required fields still run. Such a field gets no timing line
                    ' in sTaskReport.
                    Try
                        Dim dtStart As Long
                        Dim msg As String = ""
                        dtStart = DateTime.Now.Ticks
                        ' Passes no raster layer and the literal grid field name "GridID". A
                        ' return other than 1 copies the "MSG" entry of cFieldsOut into sMsg and
                        ' replaces any earlier text, so sMsg holds only the latest failure.
                        If ApHydro.ArcHydroOp.ExecuteGPTool(pField, pFCLayerSubWshd, cFieldsOut, False, bSelRecords, msg, True, Nothing, "GridID") <> 1 Then
                            sMsg = cFieldsOut.GetValueString("MSG", "")
                        End If
                        If sTaskReport = "" Then
                            ' Adds a timing entry: the field tag, the time elapsed since dtStart
                            ' scaled by 10,000,000 ticks per second, and then the tool's own msg
                            ' on the next line.
                            sTaskReport = pField.TagName & " : dt=" & ApFramework.ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0", "s") & vbCrLf & msg
                        Else
                            sTaskReport = sTaskReport & vbCrLf & pField.TagName & " : dt=" & ApFramework.ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0", "s") & vbCrLf & msg
                        End If

                    Catch Ex As Exception
                        sMsg = pField.Name & ": " & Ex.Message
                    End Try
                End If
            Next

        Catch ex As Exception
            ' Any exception outside the per-field Try, for example from the layer or field
            ' lookups, ends the run. exMessage receives the full exception text, and the
            ' geoprocessing edit session is cleaned up.
            exMessage = ex.ToString
            pGeoprocUtils.CleanupEditSession(True)
        Finally
            ' Runs on every exit, including the 20003 return. sMsg is appended to whatever the
            ' caller passed in sMessage, after a line break when sMessage is already non-empty.
            If sMessage = "" Then
                sMessage = sMsg
            Else
                sMessage += vbCrLf & sMsg
            End If

            cFieldsDefault = Nothing
            cFieldsOut = Nothing
        End Try


    End Function
#End Region

#Region "ComputeLineSegmentParameters"
    ''' <summary>
    ''' Follows the same flow as ComputeSubwatershedParameters but works on the layer tagged "Line".
    ''' A required field can read the line raster instead of the features when a LineRaster layer
    ''' exists and the line layer carries a usable grid ID field.
    ''' </summary>
    Public Shared Function ComputeLineSegmentParameters(ByVal ApLayers As ApFramework.ApLayers, ByVal m_sPath As String, ByVal m_ConfigNodeName As String, ByVal sTitle As String, ByVal bMap As Boolean, ByRef sMessage As String, ByRef exMessage As String, Optional ByVal cApFieldsSorted As ApFramework.ApFields = Nothing, Optional ByVal dataPath As String = "", Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal sCustomFunctionNode As String = "", Optional ByVal bSilent As Boolean = False, Optional ByRef htParams As Hashtable = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Long
        'compute all attribute fields defined in configuration file

        Dim ms As New ApFramework.ApUtilsGen
        Dim pGeoprocUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim rcGP As Long
        Dim cFieldsDefault As ApFramework.dCollection
        Dim cFieldsOut As New ApFramework.dCollection
        Dim sMsgLinSeg As String = ""
        Dim pApLayerLinSEg As ApFramework.ApLayer
        Dim pAPlayerOutlet As ApFramework.ApLayer
        Dim sSQL As String
        Dim sSQLFields As String = ""
        Dim sMsg As String = ""
        Dim sTaskReport As String = ""

        Dim pTableBufferResult As ESRI.ArcGIS.Geodatabase.ITable
        Dim pFcursorIn As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFCursorFeatureClass As ESRI.ArcGIS.ArcMapUI.IFeatureLayerCursor
        Dim pFCLayerLinSEg As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFSelect As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelSetLinSEg As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pSelSetOutlet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim lSelCount As Long
        Dim bSelRecords As Boolean
        Dim sTmpWorkspace As String = ""
        Dim conKeyStreamID As String
        Dim conKeyDrainID As String
        Dim apHydroIDField As ApFramework.ApField, HydroIDFieldName As String
        Dim apDrainIDField As ApFramework.ApField, DrainIDFieldName As String

#Region "use streamlinegridid"


        Dim pFeatClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim bHaveGridID As Boolean = False

        Dim pApLayerStrmLnRstr As ApFramework.ApLayer
        Dim apFgridID As ApFramework.ApField, apGridIDFieldName As String

#End Region

        Try
            If m_sPath <> "" AndAlso CType(ms.OpenRasterWorkspace(m_sPath), ESRI.ArcGIS.Geodatabase.IWorkspace) Is Nothing Then
                exMessage = "Invalid datapath " & m_sPath & "."
                ' As in the subwatershed variant, an unopenable non-empty path returns 20003
                ' before any layer lookup, and the Finally block still merges sMsg into sMessage.
                ComputeLineSegmentParameters = 20003
                Exit Function
            End If

            pApLayerLinSEg = ApLayers.GetApLayerByTagName("Line")
            pFCLayerLinSEg = pApLayerLinSEg.pLayer
            pFeatClass = pFCLayerLinSEg.FeatureClass

            Dim bHaveLineRaster As Boolean = False
            pApLayerStrmLnRstr = ApLayers.GetApLayerByTagName("LineRaster")

            Dim sLineRasterGridIDFieldName As String
            ' Refreshes each ApField's index against the feature class. The checks below treat an
            ' index of -1 as a field that is not present in the class.
            pApLayerLinSEg.Fields.UpdateFieldsIndex(pFeatClass)

            apHydroIDField = pApLayerLinSEg.Fields.GetApFieldByTagName("HYDROID")

            ' Raster input requires both the LineRaster layer and a grid ID field on the line
            ' layer. The GRIDID tag is tried first and the "gridcode" tag second. If neither
            ' exists with a valid index, bHaveLineRaster stays False and every field uses feature
            ' input.
            If Not pApLayerStrmLnRstr Is Nothing Then
                'if have LineRaster have LineHydroid and LineDrainID fields in original LineSegment layer the sHyInHydroName and DrainIDName has been updated by updateindex function
                apFgridID = pApLayerLinSEg.Fields.GetApFieldByTagName("GRIDID")
                If Not apFgridID Is Nothing AndAlso apFgridID.index > -1 Then
                    bHaveLineRaster = True
                    sLineRasterGridIDFieldName = apFgridID.Name
                Else
                    'GRIDID field does not exist
                    apFgridID = pApLayerLinSEg.Fields.GetApFieldByTagName("gridcode")
                    If Not apFgridID Is Nothing Then
                        If apFgridID.index > -1 Then
                            bHaveLineRaster = True
                            sLineRasterGridIDFieldName = apFgridID.Name
                        End If
                    End If
                End If


            End If

            pFeatClass.FindField(apHydroIDField.Name)

            ' Same comma-separated name list as in the subwatershed variant, built from the sorted
            ' fields.
            If Not cApFieldsSorted Is Nothing Then
                For Each pField As ApFramework.ApField In cApFieldsSorted.Values
                    If sSQLFields = "" Then
                        sSQLFields = pField.Name
                    Else
                        sSQLFields += "," & pField.Name
                    End If

                Next
            End If

            'Get selection
            pFSelect = pFCLayerLinSEg
            ' The selection count on the line layer sets bSelRecords in the same way, with 0
            ' meaning that every line feature is processed.
            pSelSetLinSEg = pFSelect.SelectionSet
            lSelCount = pSelSetLinSEg.Count
            sTmpWorkspace = ApHydro.RasterHelper.GetTempRasterWorkspace("")

            'if nothing is selected, process all records
            bSelRecords = False
            If lSelCount = 0 Then
                bSelRecords = False
            Else
                bSelRecords = True
                pSelSetLinSEg.Refresh()
            End If 'lSelCount = 0 Then


            ''make sure datapath ends with \
            If m_sPath <> "" Then
                ' Same trailing backslash rule as above.
                m_sPath = IIf(Right(m_sPath, 1) = "\", m_sPath, m_sPath & "\")
            End If


            Dim pLineFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            Dim pOutletFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing

            ' The line layer is passed where the subwatershed variant passes its polygon layer,
            ' and cFieldsOut is again shared by every tool call that follows.
            ComputeLocalParameters(cApFieldsSorted, m_ConfigNodeName, pMap, pLineFeature, pOutletFeature, pApLayerLinSEg, pAPlayerOutlet, sSQL, cFieldsOut, cFieldsDefault, m_sPath, "", messages, htParams, Nothing)

            ApFramework.ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for each parameter...")
            For Each pField As ApFramework.ApField In cApFieldsSorted.Values
                If pField.Required = True Then

                    ApFramework.ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for  " & pField.Name)
                    Dim bLINEZonal As Boolean = False
                    ' The per-field raster switch is read only when a usable grid ID field was
                    ' found. Otherwise bLINEZonal stays False whatever the field's parameters say.
                    If bHaveLineRaster = True Then

                        Dim cApFields As ApFramework.dCollection
                        Dim sUseLINEZonalStats As String = ""
                        ' Parses the field's additional parameter string as key=value pairs
                        ' separated by semicolons. For example, "USERASTERASINPUT=true" yields the
                        ' key USERASTERASINPUT with the value "true".
                        cApFields = pField.GetAdditionalParams("", ";", "=", False)
                        If Not cApFields Is Nothing Then
                            sUseLINEZonalStats = cApFields.GetValueString("USERASTERASINPUT", "")

                        End If
                        ' After trimming, "1" or "true" in any letter case turns on raster input.
                        ' Values such as "yes", "0" or an empty value keep feature input.
                        If Trim(sUseLINEZonalStats) = "1" Or Trim(UCase(sUseLINEZonalStats)) = "TRUE" Then
                            bLINEZonal = True
                        End If

                    End If

                    Try
                        Dim dtStart As Long
                        Dim msg As String = ""
                        dtStart = DateTime.Now.Ticks
                        Dim ret As Integer = -1

                        If bLINEZonal = True Then
                            ' Passes the LineRaster layer and the grid ID field name found above,
                            ' so the tool can join raster results back to line features through
                            ' that field.
                            ret = ApHydro.ArcHydroOp.ExecuteGPTool(pField, pFCLayerLinSEg, cFieldsOut, False, bSelRecords, msg, True, pApLayerStrmLnRstr, sLineRasterGridIDFieldName)
                        Else
                            ' Without raster input the call matches the subwatershed variant, with
                            ' no raster layer and the literal field name "GridID".
                            ret = ApHydro.ArcHydroOp.ExecuteGPTool(pField, pFCLayerLinSEg, cFieldsOut, False, bSelRecords, msg, True, Nothing, "GridID")
                        End If


                        ' A return other than 1 takes the "MSG" text from cFieldsOut, overwriting
                        ' any message kept from an earlier field.
                        If ret <> 1 Then
                            sMsg = cFieldsOut.GetValueString("MSG", "")
                        End If
                        If sTaskReport = "" Then
                            ' Timing entries accumulate one per successful call, separated by line
                            ' breaks, in the same format as the subwatershed variant.
                            sTaskReport = pField.TagName & " : dt=" & ApFramework.ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0", "s") & vbCrLf & msg
                        Else
                            sTaskReport = sTaskReport & vbCrLf & pField.TagName & " : dt=" & ApFramework.ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0", "s") & vbCrLf & msg
                        End If

                    Catch Ex As Exception
                        sMsg = pField.Name & ": " & Ex.Message
                    End Try
                End If
            Next

        Catch ex As Exception
            ' Errors outside the per-field block, such as a failed layer or field lookup, stop the
            ' loop. Their full text goes to exMessage, and the edit session is cleaned up.
            exMessage = ex.ToString
            pGeoprocUtils.CleanupEditSession(True)
        Finally
            ' Merges the latest field message into sMessage on every exit path, adding a line
            ' break only when the caller's text is non-empty.
            If sMessage = "" Then
                sMessage = sMsg
            Else
                sMessage += vbCrLf & sMsg
            End If


            cFieldsDefault = Nothing
            cFieldsOut = Nothing
        End Try


    End Function


#End Region

End Class
