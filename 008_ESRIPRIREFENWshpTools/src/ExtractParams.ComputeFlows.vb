' Computes basin characteristics and regional flow results for one watershed, and keeps everything
' in the htParams hashtable that is passed in and returned. ComputeFlows first prepares a session
' temp workspace, looks up drainage, location and reach identifiers, and computes two fixed
' parameters. It then walks the configured region layers, after dropping those whose exclude code
' matches the watershed. Each remaining region takes either a coordinated-reach path or the
' regression path through CheckRegions, CheckForMultiEquationRegions, GetParamsForRegions,
' ComputeBasinParams, ComposeXMLString and BuildResultXML. Any step that reports failure leaves
' through Exit Try, so callers read RETURNMSG and RETURNCODE from the returned table.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports System.IO
Imports System.Collections
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports libStreamstatsDB

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns htParams itself, or a new table only when an exception arrives while htParams is
    ''' Nothing, so results and error messages both travel in the hashtable. Every failure path ends
    ''' normally at the Return, so callers must inspect RETURNMSG. sMessage is forwarded only to the
    ''' first ComputeBasinParams call; later calls pass an empty string.
    ''' </summary>
    Public Shared Function ComputeFlows(ByVal pMap As IMap, ByVal lOID As Long, ByVal mOID As Long, ByVal LayerName As String, ByVal htParams As Hashtable, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef sMessage As String = "", Optional ByVal workspacedir As String = "") As Hashtable
        ' lDebug is a bit mask read from the ApDebug entry; a missing or unreadable value falls
        ' back to 0, which turns off all debug logging and timing.
        Dim lDebug As Integer
        ' Start time in ticks, used by the Finally block and by the exception log to report
        ' elapsed time.
        Dim DS As Long = System.DateTime.Now.Ticks

        Dim sReturn As String
        Dim bRet As Boolean
        Dim tempdir As String = "" ' initialize to get from config
        Dim wsTemp As IWorkspace = Nothing
        Dim newRegionsLayers As ApFramework.ApLayers
        Dim checkRegionList As String

        Try

            Try
                lDebug = ApFramework.ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                lDebug = 0
            End Try

            'Get a temp directory for Generate Watershed - preserves previous layers in session temp dir
            tempdir = ApConfigWork.apProgMgr.GetProgramParam(ApHydro.ApConfig.ConfigNodeName(""), "TempLocation", "")
            ' The session folder is TempLocation plus SessionTimeStamp, with a backslash added
            ' only when missing: "D:\work" becomes "D:\work\" and then has the stamp appended. A
            ' folder that cannot be created clears tempdir so the fallback below is used.
            If tempdir <> "" Then
                tempdir = IIf(Microsoft.VisualBasic.Right(tempdir, 1) = "\", tempdir, tempdir & "\")
                tempdir = tempdir & ApFramework.ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                If Not System.IO.Directory.Exists(tempdir) Then
                    Try
                        Directory.CreateDirectory(tempdir)
                    Catch ex As Exception
                        tempdir = ""
                    End Try
                End If
            End If

            If tempdir <> "" Then wsTemp = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(tempdir, 0)

            ' If there is no session folder or its workspace fails to open, both tempdir and
            ' wsTemp switch to the raster temp workspace, so later ComputeBasinParams and
            ' CheckRegions calls share one location.
            If wsTemp Is Nothing Then
                tempdir = RasterHelper.GetTempRasterWorkspace("")
                wsTemp = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(tempdir, 0)
            End If

            Dim errString As String = ""
            ' Each helper returns the updated table. DRAINID is read back afterwards, and only a
            ' numeric value triggers the reach code and measure lookup.
            htParams = ArcHydroOp.GetDrainID(pMap, mOID, LayerName, htParams)
            htParams = ArcHydroOp.ComputeLatLon(pMap, htParams, errString)
            Dim drainID As String = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "DRAINID", Nothing, True)

            If IsNumeric(drainID) Then
                htParams = ArcHydroOp.GetReachCodeandMeasure(pMap, htParams)
            End If


            ' Two fixed parameters are computed before any region work; a failure here stops the
            ' whole run before anything region-specific is written.
            bRet = ComputeBasinParams(pMap, lOID, mOID, LayerName, "URBNLCD01,IMPNLCD01", htParams, errString, Nothing, False, tempdir, sMessage, workspacedir)
            If (bRet = False) Then
                Exit Try
            End If

            Dim oApRegionsLayers As ApFramework.ApLayers
            Dim oApRegionLayer As ApFramework.ApLayer
            Dim i, irc As Integer
            Dim bMultiEquation, bIsWaterShedPoint As Boolean
            Dim bIsUndefinedRegion As Boolean
            ' oRegions and oRegionsRes are both created New here and collect one boolean per
            ' processed region, keyed by upper-cased tag.
            Dim oRegions, oRegionsRes As New Hashtable
            Dim oFields As System.Xml.XmlNode
            Dim oField As ApFramework.ApField
            Dim dAdditionlParams As ApFramework.dCollection

            Dim regionlist, areatag As String
            Dim isVAF As Boolean

            Dim isUrban As Boolean = False


            ' A caller may supply preloaded region layers under APREGIONSLAYERS. Otherwise they
            ' are built from the RegionLayers node of the WshParams configuration, and a missing
            ' node ends the run with ConfigNodeNotFound.
            oApRegionsLayers = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "APREGIONSLAYERS", Nothing, True)
            If oApRegionsLayers Is Nothing Then

                Dim RegionLayersNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApFramework.ApConfigWork.K_LayersNode & "[@TagName='RegionLayers']", "", "")
                If RegionLayersNode Is Nothing Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Region layers node not found.", False)
                    Exit Try
                End If
                oApRegionsLayers = ApConfigWork.apProgMgr.GetApLayers(RegionLayersNode, "TagName")
            End If


            i = 0
            irc = oApRegionsLayers.Count
            ' LASTREGION is reset to False here and switched to True only while the final region
            ' of the filtered list is processed.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LASTREGION", False, True)
            If lDebug And ApHydroConfig.EnumDebug.DebugConsole Then
                ApHydro.ApConfig.Write2Log("iRegionCount " & irc, False, -1, True, "", Nothing)
            End If
            If irc > 0 Then
                Dim watershedExcludeCode As Int32
                ' watershedExcludeCode is read back after the call; zero or a negative value means
                ' no region is filtered and the configured list is used as is.
                htParams = ArcHydroOp.GetWatershedExcludeCode(pMap, mOID, LayerName, htParams, watershedExcludeCode)
                If watershedExcludeCode > 0 Then

                    newRegionsLayers = New ApFramework.ApLayers()
                    For Each oApRegionLayer In oApRegionsLayers.Values
                        bIsUndefinedRegion = False
                        Dim sExcludeVal As String = ""
                        Dim lExcludeVal As String = -1
                        Dim dAddParams As ApFramework.dCollection = oApRegionLayer.GetAdditionalParams("", ";", "=", False)
                        If Not dAddParams Is Nothing Then
                            sExcludeVal = dAddParams.GetValueString("EXCLUDECODE", "")
                            If IsNumeric(sExcludeVal) Then
                                lExcludeVal = CInt(sExcludeVal)
                            End If
                        End If

                        ' A region is skipped when every bit of its EXCLUDECODE is also set in the
                        ' watershed code. With watershed code 6, an EXCLUDECODE of 2 gives 6 And 2
                        ' = 2 and is skipped, while 1 gives 0 and 3 gives 2, so both are kept. A
                        ' region without a numeric EXCLUDECODE is kept.
                        If lExcludeVal > 0 AndAlso ((watershedExcludeCode And lExcludeVal) = lExcludeVal) Then
                            If lDebug And ApHydroConfig.EnumDebug.DebugConsole Then
                                ApHydro.ApConfig.Write2Log("Do not compute flows for region: " & oApRegionLayer.Name, False, -1, True, "", Nothing)
                            End If
                            bIsUndefinedRegion = True
                        End If
                        If bIsUndefinedRegion = False Then
                            newRegionsLayers.Add(oApRegionLayer, oApRegionLayer.TagName)
                        End If

                    Next
                End If
                ' newRegionsLayers is created only when an exclude code is active. If every region
                ' is excluded, the list is empty, the loop below does nothing, and only the two
                ' empty result tables are stored.
                If Not newRegionsLayers Is Nothing Then
                    oApRegionsLayers = newRegionsLayers
                End If
                ' irc and i are recomputed against the filtered list so that the LASTREGION test
                ' matches its real last element.
                irc = oApRegionsLayers.Count
                i = 0
                For Each oApRegionLayer In oApRegionsLayers.Values
                    isUrban = False
                    If i = irc - 1 Then
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LASTREGION", True, True)
                    End If
                    Dim FlowsDisplayOrder As String = ""
                    Dim prob As String = ""
                    Dim displayparams As String = ""
                    Dim isUrbanGrowth As String = ""

                    dAdditionlParams = oApRegionLayer.GetAdditionalParams("", ";", "=", False)
                    displayparams = "1"
                    Dim isNumericRegion As String = ""
                    Dim CoordReaches As Boolean = False
                    If Not dAdditionlParams Is Nothing Then
                        isNumericRegion = dAdditionlParams.GetValueString("HASCOORDINATEDREACHES", "")
                    End If
                    ' A region opts into coordinated reaches with HASCOORDINATEDREACHES set to 1
                    ' or TRUE. CheckCoordinatedReach must also confirm it through
                    ' bHasCoordinatedReach before that path is taken.
                    If Trim(isNumericRegion) = "1" Or Trim(UCase(isNumericRegion)) = "TRUE" Then
                        CoordReaches = True

                    End If
                    Dim bHasCoordinatedReach As Boolean = False
                    If CoordReaches = True Then 'check if the region shapefile has coordinatedreaches attribute.
                        bRet = ArcHydroOp.CheckCoordinatedReach(pMap, lOID, mOID, htParams, bHasCoordinatedReach)
                    End If
                    ' On the coordinated-reach path only the watershed area is computed, and flows
                    ' come from ComputeCoordReachFlows instead of the regression equations. Such a
                    ' region is written to neither oRegions nor oRegionsRes.
                    If bHasCoordinatedReach = True Then

                        oFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApFramework.ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
                        If oFields Is Nothing Then
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApFramework.ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), ApHydroConfig.EnumReturns.ConfigNodeNotFound & ",WshParams"), False)
                            ApHydro.ApConfig.Write2Log("ComputeParams: ApFields node not found.", True, -1, True, "", Nothing)
                            Exit Try
                        End If

                        Dim oApFields As ApFramework.ApFields = ApConfigWork.apProgMgr.GetApFields(oFields)

                        For Each oField In oApFields.Values

                            dAdditionlParams = oField.GetAdditionalParams("", ";", "=", False)
                            If Not dAdditionlParams Is Nothing Then
                                ' The first ApFields entry flagged ISWATERSHEDAREA=1 wins here
                                ' because of Exit For; that tag is both the parameter list and the
                                ' AREATAG entry.
                                If Trim(dAdditionlParams.GetValueString("ISWATERSHEDAREA", "")) = "1" Then
                                    areatag = oField.TagName
                                    Exit For
                                End If
                            End If
                        Next

                        regionlist = areatag

                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "AREATAG", areatag, False)

                        bRet = ComputeBasinParams(pMap, lOID, mOID, LayerName, regionlist, htParams, errString, Nothing, False, tempdir, "", workspacedir)
                        If (bRet = False) Then
                            Exit Try
                        End If

                        ' ComputeCoordReachFlows and BuildCoordReachResultXML each return the
                        ' updated table, and both read the area computed just above.
                        htParams = ArcHydroOp.ComputeCoordReachFlows(pMap, lOID, mOID, htParams)
                        htParams = ArcHydroOp.BuildCoordReachResultXML(htParams, regionlist, pMap, lOID, mOID, LayerName, oApRegionLayer)

                    Else

                        ' Display order and probability are stored under keys prefixed with the
                        ' upper-cased tag, so several regions can coexist. DISPLAYPARAMS is a
                        ' single shared key that each region overwrites, and it is left unchanged
                        ' when a region has no additional params.
                        If Not dAdditionlParams Is Nothing Then
                            FlowsDisplayOrder = dAdditionlParams.GetValueString("FLOWSDISPLAYORDER", "")
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(oApRegionLayer.TagName)) & "FLOWSDISPLAYORDER", FlowsDisplayOrder, True)
                            prob = dAdditionlParams.GetValueString("PROBABILITY", "")
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, Trim(UCase(oApRegionLayer.TagName)) & "PROBABILITY", prob, True)
                            displayparams = dAdditionlParams.GetValueString("DISPLAYPARAMS", "1")
                            ' Any value other than "0" or FALSE becomes "1": for example, "false"
                            ' gives "0" and "yes" gives "1".
                            If displayparams <> "0" And Trim(UCase(displayparams)) <> "FALSE" Then
                                displayparams = "1"
                            Else
                                displayparams = "0"
                            End If
                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "DISPLAYPARAMS", displayparams, True)
                            isUrbanGrowth = dAdditionlParams.GetValueString("URBAN", "")
                            ' URBAN set to 1 or TRUE makes isUrban go into ComposeXMLString,
                            ' CalculateFlow and BuildResultXML for this region; it is reset to
                            ' False at the top of each iteration.
                            If Trim(UCase(isUrbanGrowth)) = "1" Or Trim(UCase(isUrbanGrowth)) = "TRUE" Then
                                isUrban = True

                            End If
                        End If


                        bIsWaterShedPoint = False
                        bMultiEquation = False
                        bRet = False
                        If lDebug And ApHydroConfig.EnumDebug.DebugConsole Then
                            ApHydro.ApConfig.Write2Log("oApRegionLayer " & oApRegionLayer.Name & " " & oApRegionLayer.TagName, False, -1, True, "", Nothing)
                        End If
                        bRet = True
                        ' bRet is preset to True and read back after CheckRegions. CheckRegions
                        ' also reports whether the point is a watershed point and whether several
                        ' equations apply.
                        htParams = CheckRegions(pMap, oApRegionLayer, lOID, mOID, LayerName, htParams, bIsWaterShedPoint, bMultiEquation, wsTemp, messages, checkRegionList, bRet)

                        If (bRet = False) Then
                            Exit Try
                        End If
                        ' oRegionsRes maps each upper-cased tag to its watershed-point result and
                        ' is returned under ISUNDEFINEDREGION.
                        ApFramework.ApConfigBasic.HashtableAddValue(oRegionsRes, Trim(UCase(oApRegionLayer.TagName)), bIsWaterShedPoint, True)
                        If bIsWaterShedPoint = False Then


                            ' REGIONLIST is read after CheckRegions; an empty value means no
                            ' intersecting region was found for this layer, and the whole run
                            ' stops.
                            Dim sRegions As String = ApFramework.ApConfigBasic.HashtableGetString(htParams, "REGIONLIST", "")
                            If sRegions = "" Then
                                sReturn = "ComputeFlows: No intersecting region found for " & oApRegionLayer.TagName & "."
                                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sReturn, True)
                                ApHydro.ApConfig.Write2Log(sReturn, True, -1, True, "", Nothing)
                                Exit Try
                            End If
                            ' CheckForMultiEquationRegions receives bIsWaterShedPoint as well,
                            ' which is why it is tested again below. A region can therefore still
                            ' end in the watershed-point branch after this call.
                            bRet = CheckForMultiEquationRegions(pMap, lOID, mOID, LayerName, htParams, bIsWaterShedPoint, bMultiEquation, errString, messages, tempdir)

                            If (bRet = False) Then
                                Exit Try
                            End If
                            If bIsWaterShedPoint = False Then

                                bRet = GetParamsForRegions(pMap, lOID, mOID, LayerName, htParams, messages)
                                If (bRet = False) Then
                                    Exit Try
                                End If
                                ' DALLPARAMS is read after GetParamsForRegions. If it is missing,
                                ' an existing RETURNMSG is kept, and a generic message is written
                                ' only when none exists.
                                Dim dAllParams As ApFramework.dCollection = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "DALLPARAMS", Nothing, True)
                                If dAllParams Is Nothing Then
                                    sReturn = ApFramework.ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                                    If sReturn = "" Then
                                        sReturn = "dAllParams is nothing for regionlist " & sRegions & "."
                                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sReturn, True)
                                    End If
                                    ApHydro.ApConfig.Write2Log(sReturn, True, -1, True, "", Nothing)
                                    Exit Try
                                End If
                                Dim sList As String


                                '2007-09-25
                                'Local params only
                                'Return regression values for ALL parameters in this region
                                Dim oKey

                                sList = ""
                                ' Only keys of DALLPARAMS not already present in htParams are
                                ' computed. For example, keys P1, P2 and P3 with P1 already stored
                                ' give sList "P2,P3". An empty list skips the extra
                                ' ComputeBasinParams call.
                                For Each oKey In dAllParams.ReturnKeys
                                    If ApFramework.ApConfigBasic.HashtableGetValue(htParams, CStr(oKey), Nothing, True) Is Nothing Then
                                        If sList = "" Then
                                            sList = CStr(oKey)
                                        Else
                                            sList = sList & "," & CStr(oKey)
                                        End If

                                    End If


                                Next
                                If lDebug And ApHydroConfig.EnumDebug.DebugConsole Then
                                    ApHydro.ApConfig.Write2Log(" sParams: " & sList, True, -1, True, "", Nothing)
                                End If

                                If sList <> "" Then
                                    bRet = ComputeBasinParams(pMap, lOID, mOID, LayerName, sList, htParams, errString, messages, False, tempdir, "", workspacedir)
                                    If (bRet = False) Then
                                        Exit Try
                                    End If
                                End If

                                ' ComposeXMLString supplies isVAF. When it is set, CalculateFlow
                                ' evaluates the XMLSTRING entry, and its result replaces isVAF for
                                ' BuildResultXML.
                                bRet = ComposeXMLString(htParams, isVAF, oApRegionLayer.TagName, messages, isUrban)
                                If (bRet = False) Then
                                    Exit Try
                                End If

                                If isVAF Then
                                    isVAF = CalculateFlow(htParams, "XMLSTRING", "", isUrban)
                                End If

                            End If
                        End If


                        ' On the watershed-point path no regression flows are computed, isVAF is
                        ' cleared, and only the watershed area is calculated. Unlike the
                        ' coordinated-reach path, this loop has no Exit For, so the last field
                        ' flagged ISWATERSHEDAREA=1 supplies the tag.
                        If bIsWaterShedPoint = True Then
                            isVAF = False
                            oFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApFramework.ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
                            If oFields Is Nothing Then
                                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApFramework.ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), ApHydroConfig.EnumReturns.ConfigNodeNotFound & ",WshParams"), False)
                                ApHydro.ApConfig.Write2Log("ComputeParams: ApFields node not found.", True, -1, True, "", Nothing)
                                Exit Try
                            End If

                            Dim oApFields As ApFramework.ApFields = ApConfigWork.apProgMgr.GetApFields(oFields)

                            For Each oField In oApFields.Values

                                dAdditionlParams = oField.GetAdditionalParams("", ";", "=", False)
                                If Not dAdditionlParams Is Nothing Then
                                    If Trim(dAdditionlParams.GetValueString("ISWATERSHEDAREA", "")) = "1" Then
                                        areatag = oField.TagName
                                    End If
                                End If
                            Next

                            regionlist = areatag

                            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "AREATAG", areatag, False)

                            bRet = ComputeBasinParams(pMap, lOID, mOID, LayerName, regionlist, htParams, errString, messages, False, tempdir, "", workspacedir)

                        End If

                        ' oRegions maps each upper-cased tag to its multi-equation result and is
                        ' returned under HASUNDEFINEDREGION.
                        ApFramework.ApConfigBasic.HashtableAddValue(oRegions, Trim(UCase(oApRegionLayer.TagName)), bMultiEquation, True)

                        ' BuildResultXML runs for both the regression and watershed-point paths
                        ' and uses the XMLSTRING entry together with the flags decided above.
                        bRet = BuildResultXML(htParams, isVAF, pMap, lOID, mOID, LayerName, bIsWaterShedPoint, bMultiEquation, "XMLSTRING", messages, isUrban)

                        If (bRet = False) Then
                            Exit Try
                        End If
                    End If
                    ' i counts every region in the filtered list, coordinated-reach ones included,
                    ' so the LASTREGION test stays aligned with irc.
                    i = i + 1
                Next

                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "HASUNDEFINEDREGION", oRegions, True)
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "ISUNDEFINEDREGION", oRegionsRes, True)

            End If


        Catch ex As Exception
            ' Any exception is logged with the time elapsed since DS and turned into a RETURNMSG.
            ' The function still returns a table instead of passing the error on.
            ApHydro.ApConfig.Write2Log("Compute Flows: " & ex.ToString, False, DS, True, "", Nothing)
            If htParams Is Nothing Then htParams = New Hashtable
            If Not htParams Is Nothing Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Compute Flows:" & ex.Message, True)
            End If

        Finally
            ' With the console debug bit set, the elapsed time is stored as ds_ComputeFlows; the
            ' divisor 10000000 is the number of .NET ticks in one second.
            If (lDebug And ApHydroConfig.EnumDebug.DebugConsole) = ApHydroConfig.EnumDebug.DebugConsole Then
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "ds_ComputeFlows", ApFramework.ApConfigBasic.GetDSMsg(DS, -1, 10000000, "0.00", "s"), False)
            End If
            ' With the function debug bit set, the elapsed time since DS is also written to the
            ' log.
            If (lDebug And ApHydroConfig.EnumDebug.DebugFunctions) = ApHydroConfig.EnumDebug.DebugFunctions Then
                ApHydro.ApConfig.Write2Log("ComputeFlows: ", False, DS, True, "", Nothing)
            End If

            ' The workspace is released in Finally, so it is also released on the early-exit
            ' and Exit Try paths.
            If Not wsTemp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wsTemp)
                wsTemp = Nothing
            End If

        End Try


        ' htParams now holds the region results, the two per-region boolean tables, any RETURNMSG
        ' or RETURNCODE, and optional timing.
        Return htParams

    End Function

End Class
