' Computes how a watershed feature's area splits among the zones of a configured region grid, and
' writes the result into the shared parameter hashtable. CheckRegions finds the watershed layer
' and opens the region raster from the configured raster path. ApHydroConfig.GetIntersectAreas2
' then totals area per region ID under a temporary raster analysis environment. When the two
' feature IDs differ, the per-region areas are topped up from a HUC regions table read over OLE
' DB. Small regions are then folded into the largest one by percentage thresholds or a
' largest-only option. The areas are converted to the configured units and written back with the
' region list and area field tag; failures go to RETURNCODE/RETURNMSG, the log, optional
' geoprocessing messages and bReturn.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Data.OleDb

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns the same htParams hashtable it was given, with results or error entries added. lOID
    ''' picks the watershed feature used for the raster intersection and the HUC ID list. mOID picks
    ''' the feature whose shape area is checked against the summed region areas. The HUC table
    ''' correction runs only when the two IDs differ. bIsUndefined and bHasUndefined are reset only
    ''' when the intersection finds at least one region; otherwise they keep the caller's values.
    ''' </summary>
    Public Shared Function CheckRegions(ByVal pMap As IMap, ByVal oApRegionLayer As ApLayer, ByVal lOID As Long, ByVal mOID As Long, _
                               ByVal LayerName As String, ByVal htParams As Hashtable, ByRef bIsUndefined As Boolean, ByRef bHasUndefined As Boolean, _
                               Optional ByVal pWKSTmp As IWorkspace = Nothing, Optional ByRef messages As IGPMessages = Nothing, _
                               Optional ByRef exMessage As String = "", Optional ByRef bReturn As Boolean = True) As Hashtable

        'take watershed shape, which has already been calculated based on the selected station and compute region-related parameters
        'contributing area is computed as a dictionary, where key is region ID and value is area of the region in the watershed 

        'oApRegionLayer - configured region (e.g. p1, p2, etc. if the computation wshed is crossing several regions)
        'htParams - parameters hash
        Dim lDebug As Integer
        ' Start time in ticks, passed to the timing log and the debug message in the Finally
        ' block.
        Dim dtm As Long = DateTime.Now.Ticks
        Dim bFound As Boolean
        Dim pFl As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim pFeat As IFeature
        Dim pSFeat As IFeature
        Dim pWksT As IRasterWorkspace2
        ' Stays Nothing unless the largest-region-only branch runs; in that branch it holds the
        ' per-region areas before merging, published as DREGIONCOLORIG.
        Dim dRegionsAreas As dCollection
        Dim dShapeArea As Double
        Dim daaesriOLE As OleDbCommand
        Dim rdesriOLE As OleDbDataReader
        ' Starts as Nothing so the Finally block can tell whether a connection was ever created
        ' before closing it.
        Dim conOLE As OleDbConnection = Nothing
        Dim sRegList As String
        Dim sRegLoc As String
        Dim oExtractParams As ExtractParams
        Dim sMsgConv As String
        Dim sWarnings As String
        Dim CRegionFields As ApFields
        Dim sRegionType As String
        Dim sRegionDesc As String
        ' Default tag value looked for in each field's ISWATERSHEDAREA parameter; a region layer's
        ' own ISWATERSHEDAREA parameter can replace it.
        Dim sIsWatershedArea As String = "1"
        Dim oApHUCRegionsTableLayer As ApLayer
        Dim sRegID As String

        ' The Exit Try and Return statements inside this block still pass through the Finally
        ' block below, which releases readers, connections and COM objects.
        Try
            bReturn = True

            Try
                ' ApDebug is used as a bit mask: bit 8 adds region diagnostics and bit 1 adds the
                ' timing log entry. A failed lookup leaves debugging off.
                lDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                lDebug = 0
            End Try

            Dim oApProgMgr As ApProgworkMgr

            oApProgMgr = ApConfigWork.apProgMgr
            ' Without a map, bFound keeps its default False, so the lookup falls through to the
            ' application layer list below.
            If Not pMap Is Nothing Then

                ' Looks up the layer first by display name and then by dataset name; a layer that
                ' exists but is not Valid counts as not found.
                pFl = oApProgMgr.pUtils.GetpLayerByName(pMap, LayerName, False)
                If pFl Is Nothing Then pFl = oApProgMgr.pUtils.GetpLayerByDatasetName(pMap, LayerName)

                bFound = True
                If pFl Is Nothing Then
                    bFound = False
                ElseIf Not pFl.Valid Then
                    bFound = False
                End If

            End If

            If Not bFound Then
                'get layer from application
                bFound = True
                Dim oApLayers As ApLayers
                ' Fallback source: the TARGETLAYERS collection in htParams, from which the layer
                ' tagged GlobalWatershed is taken.
                oApLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS")

                If Not oApLayers Is Nothing Then
                    Dim oApLayer As ApLayer = oApLayers.GetApLayerByTagName("GlobalWatershed")
                    If Not oApLayer Is Nothing Then
                        pFl = oApLayer.pLayer
                    End If

                    If pFl Is Nothing Then
                        bFound = False
                    ElseIf Not pFl.Valid Then
                        bFound = False
                    End If

                Else
                    bFound = False
                End If
            End If
            If Not bFound Then
                'return not found
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "CheckRegions: Watershed layer not found.")
                ApConfig.Write2Log("CheckRegions: Watershed layer not found.", False)
                bReturn = False
                Exit Try
            End If

            pFC = pFl.FeatureClass
            ' Both features come from the same watershed feature class. pFeat drives the
            ' intersection and HUC lookups, and pSFeat is used only for the area cross-check.
            pFeat = pFC.GetFeature(lOID)
            pSFeat = pFC.GetFeature(mOID)

            'check if region raster exists under configuration

            'find get region grid with Apname in configuration
            'get RASTER workspace from config - same as catalog location for raster workspace

            Dim wsname As String
            Dim pRaster As IRaster

            Try
                ' The raster workspace path comes from the WshParams function settings of the
                ' active configuration node.
                wsname = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "RASTERDATAPATH")
                ' A missing path is only logged and recorded in RETURNMSG. Processing continues,
                ' and the workspace open below decides whether to stop.
                If wsname = "" Then
                    ApConfig.Write2Log("RASTERDATAPATH node not set under function WshParams for configuration node " & _
                                       ApConfig.ConfigNodeName & ".")
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "RASTERDATAPATH node not set under function WshParams for configuration node " & ApConfig.ConfigNodeName & ".")
                End If
                ' Adds a trailing backslash, so "C:\data" becomes "C:\data\" while "C:\data\" is
                ' left as is. The normalized path is stored back under RASTERDATAPATH.
                wsname = IIf(Right(wsname, 1) = "\", wsname, wsname & "\")
                ApConfigBasic.HashtableAddValue(htParams, "RASTERDATAPATH", wsname)

                pWksT = oApProgMgr.pUtils.OpenRasterWorkspace(wsname)
                If pWksT Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Problem with raster workspace " & wsname & " set as RASTERDATAPATH.")
                    bReturn = False
                    Return htParams
                End If

                'find region
                Dim pRegionRasterDS As IRasterDataset
                ' The region grid is the dataset whose name matches the configured region layer's
                ' Name, with spaces trimmed.
                pRegionRasterDS = oApProgMgr.pUtils.OpenRasterDataset(Trim(oApRegionLayer.Name), wsname, CType(pWksT, IRasterWorkspace))
                If pRegionRasterDS Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Problem with Region grid " & Trim(oApRegionLayer.Name) & _
                                                                                  "." & vbCrLf & "Grid not found in workspace " & wsname & ".")
                    bReturn = False
                    Return htParams
                End If

                ' The default raster supplies the cell size, spatial reference and pixel values
                ' used for every later area calculation.
                pRaster = pRegionRasterDS.CreateDefaultRaster()

            Catch ex As Exception
                ApConfig.Write2Log("Problem with Region grid " & Trim(oApRegionLayer.Name) & ".")
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Problem with Region grid " & Trim(oApRegionLayer.Name) & ".")
                bReturn = False
                Return htParams
            End Try

            'get intersection areas
            Dim dareas As New dCollection
            'this should be collection of regions and areas
            Dim pRR As IRasterProps
            Dim dwatershedcellarea As Double
            pRR = pRaster
            ' Area of one raster cell in the raster's linear units; for example, 30 by 30 cells
            ' give 900.
            dwatershedcellarea = pRR.MeanCellSize.X * pRR.MeanCellSize.Y

            ' Passed through to the projection and intersection helpers; an empty string is used
            ' when the entry is missing.
            Dim conversionFactor As String = ApConfigBasic.HashtableGetString(htParams, "GeoTransformationArea", "")
            'project region shape to the template coordinate system if needed
            Dim projectedRegionGeo As IGeoDataset = CType(pRaster, IGeoDataset)
            Dim projectedSelectedRegionShape As IGeometry = pFeat.ShapeCopy
            ' Reprojects only when both spatial references exist and their names differ. The
            ' projected copy is used just to size the analysis extent.
            If pFeat.Shape.SpatialReference IsNot Nothing AndAlso projectedRegionGeo.SpatialReference IsNot Nothing AndAlso _
                pFeat.Shape.SpatialReference.Name <> projectedRegionGeo.SpatialReference.Name Then
                projectedSelectedRegionShape = GeometryHelper.projectGeo(CType(pFeat.ShapeCopy, IGeometry2), _
                    projectedRegionGeo.SpatialReference, conversionFactor)
            End If

            'set raster environment 
            Dim pRAEnv As IRasterAnalysisEnvironment
            ' Limits raster analysis to the raster's settings and the watershed envelope.
            ' SetAsNewDefaultEnvironment pushes it as the default, so later Spatial Analyst calls
            ' inside GetIntersectAreas2 use it.
            pRAEnv = oApProgMgr.pUtils.SetAnalysisEnvironment(CType(pRaster, IGeoDataset), projectedSelectedRegionShape.Envelope)
            pRAEnv.SetAsNewDefaultEnvironment()
            oExtractParams = New ExtractParams

            Dim bIntersectOK As Boolean = False
            Try
                ' Fills dareas with region ID to area pairs for the watershed feature. A result of
                ' -1 means failure; the details come back in exMessage.
                If ApHydroConfig.GetIntersectAreas2(pFeat, pRaster, dareas, dwatershedcellarea, pFC, pWKSTmp, exMessage, conversionFactor) = -1 Then
                    If Not messages Is Nothing Then messages.AddWarning("Errors intersecting watershed and region " & oApRegionLayer.TagName & "." & vbCrLf & exMessage)
                    bReturn = False
                    ' Sets the return value before Exit Function, because the final assignment
                    ' after the Try block is skipped on this path.
                    CheckRegions = htParams
                    Exit Function
                End If
                bIntersectOK = True
            Finally
                ' The previous default environment is restored only on failure, including
                ' exceptions. The success path calls Reset below instead.
                If Not bIntersectOK Then pRAEnv.RestoreToPreviousDefaultEnvironment()
            End Try

            pRAEnv.Reset()

            ' Bit 8 of the debug mask logs how many regions the intersection found.
            If (lDebug And 8) = 8 Then ApConfig.Write2Log("dareas = " & CType(dareas.Count, String))
            Dim sHUCRegionsTableConnString As String
            ' Read here so it can serve as the fallback connection string when
            ' HUCRegionsTableConnString is empty.
            sHUCRegionsTableConnString = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "NSSRegionsConnectionString")

            'use dareas to compute region averages if more than one region
            If dareas.Count > 0 Then

                '+++++++++++++++++++++++++++++
                'corrections of the areas covered by each region if only a fraction of a region is in the watershed
                '+++++++++++++++++++++++++++++

                oApHUCRegionsTableLayer = oApRegionLayer.ApLayers.GetApLayerByTagName("HUCRegionsTable")
                Dim sHUCRegionsTableName As String = ""
                If Not oApHUCRegionsTableLayer Is Nothing Then
                    sHUCRegionsTableName = oApHUCRegionsTableLayer.Name

                Else
                    ApConfig.Write2Log("HUCRegionsTable not configured for region " & oApRegionLayer.TagName & ".")
                    If Not messages Is Nothing Then messages.AddMessage("HUCRegionsTable not configured for region " & oApRegionLayer.TagName & ".")
                    sHUCRegionsTableName = ""
                End If

                ' The region type is the trimmed, upper-cased tag name. It is published as
                ' REGIONTYPE and also used to build the AREATAG_ key.
                sRegionType = Trim(UCase(oApRegionLayer.TagName))
                sRegionDesc = Trim(oApRegionLayer.Desc)
                sIsWatershedArea = "1"
                If Not oApRegionLayer.GetAdditionalParams() Is Nothing Then
                    If Trim(oApRegionLayer.GetAdditionalParams().GetValueString("ISWATERSHEDAREA")) <> "" Then sIsWatershedArea = Trim(oApRegionLayer.GetAdditionalParams().GetValueString("ISWATERSHEDAREA"))
                End If

                Dim dAreaInRegion As Double

                'geregion - start update areas only if valid region, i.e. lOID <> mOID
                If mOID <> lOID Then
                    If sHUCRegionsTableName = "" Then
                        If Not messages Is Nothing Then messages.AddWarning("HUCRegionsTable not configured for region " & _
                                                                            oApRegionLayer.TagName & ".")
                        bReturn = False
                        Exit Try
                    End If

                    Dim lIndHUCOID As Long
                    ' The watershed feature class must have a WSHRELATEDOIDS field; without it, or
                    ' when its value is empty, no correction is made.
                    lIndHUCOID = pFC.Fields.FindField(WSHRELATEDOIDS)
                    If lIndHUCOID >= 0 Then
                        Dim sHUCOIDs As String
                        ' The field holds a comma-separated list of HUC object IDs, for example
                        ' "12,15,20".
                        sHUCOIDs = pFeat.Value(lIndHUCOID)
                        If sHUCOIDs <> "" Then
                            'compute corrected area based on sHUCOIDs help file
                            'open connection
                            Dim sHUCRegionsTableLocationConnString As String
                            sHUCRegionsTableLocationConnString = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "HUCRegionsTableConnString")
                            ' If the dedicated connection string is empty, the
                            ' NSSRegionsConnectionString value is used instead, with a warning.
                            If sHUCRegionsTableLocationConnString = "" Then
                                If sHUCRegionsTableConnString <> "" Then
                                    sHUCRegionsTableLocationConnString = sHUCRegionsTableConnString
                                    If Not messages Is Nothing Then messages.AddWarning("Node HUCRegionsTableConnString defining the connection string to " & _
                                                                                        "HUCRegionsTables location not set in the XML. Using node " & _
                                                                                        "NSSRegionsConnectionString instead.")
                                End If

                            End If

                            If sHUCRegionsTableLocationConnString = "" Then
                                If Not messages Is Nothing Then messages.AddWarning("Node HUCRegionsTableConnString defining the connection string to " & _
                                                                                    "HUCRegionsTables location not set in the XML.")
                                bReturn = False
                                Exit Try
                            End If

                            Dim sConnString As String
                            ' A value ending in .MDB, in any case, is treated as an Access file
                            ' path and wrapped in an ACE provider connection string. Any other
                            ' value is used as a full connection string.
                            If Right(Trim(UCase(sHUCRegionsTableLocationConnString)), 4) = ".MDB" Then
                                'assume MDB file
                                sConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sHUCRegionsTableLocationConnString
                            Else
                                'use connection string directly 
                                sConnString = sHUCRegionsTableLocationConnString
                            End If

                            conOLE = New OleDbConnection
                            conOLE.ConnectionString = sConnString
                            Try
                                ' If the ACE provider fails for an .MDB path, the connection is
                                ' rebuilt with the Jet 4.0 provider and opened again.
                                conOLE.Open()
                            Catch ex As Exception
                                Try
                                    If Right(Trim(UCase(sHUCRegionsTableLocationConnString)), 4) = ".MDB" Then
                                        'assume MDB file
                                        sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sHUCRegionsTableLocationConnString
                                        conOLE.Dispose()
                                        conOLE = New OleDbConnection
                                        conOLE.ConnectionString = sConnString
                                        conOLE.Open()
                                    Else
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("Cannot connect to HUCRegionsTables location " & sConnString & ".")
                                        End If
                                        bReturn = False
                                        ' This Exit Try leaves only the nested retry block.
                                        ' Processing then continues, and the State check below
                                        ' skips the query because the connection is not open.
                                        Exit Try
                                    End If
                                Catch exOLE As Exception
                                    If Not messages Is Nothing Then messages.AddWarning("Cannot connect to HUCRegionsTables location " & sConnString & ".")
                                    bReturn = False
                                End Try
                            End Try

                            ' The query runs only on an open connection; otherwise the table
                            ' correction is skipped and the connection is disposed.
                            If conOLE.State = ConnectionState.Open Then
                                Dim sOLEselect As String

                                'look for the new database format
                                Dim sHUCOIDsArr() As String = sHUCOIDs.Split(",")
                                Dim sHUCOIDParams As String = ""
                                For Each sHUCOID As String In sHUCOIDsArr
                                    If sHUCOIDParams = "" Then sHUCOIDParams = "?" Else sHUCOIDParams = sHUCOIDParams & ",?"
                                Next
                                ' Returns one row per region with the summed AREAINREGION over all
                                ' listed HUCs.
                                sOLEselect = "SELECT REGIONID, sum(AREAINREGION) AS SUMAREAINREGION FROM " & sHUCRegionsTableName & _
                                    " WHERE HUCOID in (" & sHUCOIDParams & ") group by REGIONID"

                                daaesriOLE = New OleDbCommand(sOLEselect, conOLE)
                                Try
                                    For Each sHUCOID As String In sHUCOIDsArr
                                        ' First tries numeric IDs. If a conversion or the query
                                        ' fails, the command is rebuilt with the IDs bound as text
                                        ' and run again.
                                        daaesriOLE.Parameters.AddWithValue("?", CDbl(sHUCOID))
                                    Next
                                    rdesriOLE = daaesriOLE.ExecuteReader()

                                Catch ex As Exception
                                    'this may be the old geoaccess, where the ids are text
                                    daaesriOLE.Dispose()
                                    daaesriOLE = New OleDbCommand(sOLEselect, conOLE)
                                    For Each sHUCOID As String In sHUCOIDsArr
                                        daaesriOLE.Parameters.AddWithValue("?", sHUCOID)
                                    Next
                                    rdesriOLE = daaesriOLE.ExecuteReader()
                                End Try

                                While rdesriOLE.Read()
                                    Dim sRegionID As String
                                    Dim sAreaInRegion As String
                                    sRegionID = rdesriOLE.Item("REGIONID")
                                    sAreaInRegion = rdesriOLE.Item("SUMAREAINREGION")
                                    ' Merges HUC table areas into the raster areas. A new region
                                    ' ID takes the table value; an existing one gets the sum. For
                                    ' example, R1 = 500 plus a table row R1 = 200 gives 700,
                                    ' stored as text.
                                    If dareas.GetValueString(sRegionID, "") = "" Then
                                        dareas.SetValue(sAreaInRegion, sRegionID)
                                        dAreaInRegion = sAreaInRegion
                                    Else
                                        dAreaInRegion = CDbl(sAreaInRegion) + CDbl(dareas.GetValueString(sRegionID, ""))
                                        dareas.SetValue(CStr(dAreaInRegion), sRegionID)
                                    End If
                                End While

                                ' Closes and clears the reader and command here so the Finally
                                ' block finds them already released.
                                If Not rdesriOLE Is Nothing Then
                                    If Not rdesriOLE.IsClosed Then rdesriOLE.Close()
                                    rdesriOLE.Dispose()
                                    rdesriOLE = Nothing
                                End If
                                If Not daaesriOLE Is Nothing Then
                                    daaesriOLE.Dispose()
                                    daaesriOLE = Nothing
                                End If
                            End If


                            'close connection
                            If Not conOLE Is Nothing Then
                                ' Closes the connection in any active state before disposing it,
                                ' and clears the variable so Finally does not handle it again.
                                If conOLE.State = ConnectionState.Open Or conOLE.State = ConnectionState.Connecting Or _
                                    conOLE.State = ConnectionState.Executing Or conOLE.State = ConnectionState.Fetching Then
                                    conOLE.Close()
                                End If
                                conOLE.Dispose()
                                conOLE = Nothing
                            End If
                        End If
                    End If
                End If
                'geregion - end update areas for valid region

                '++++++++++++++++++++++++++++++++++++
                ' remove all regions with area less than a certain amount (may be a percentage)
                '++++++++++++++++++++++++++++++++++++

                Dim dTotalArea As Double = 0
                ' The first region sets the maximum, and later regions replace it only when
                ' strictly larger. On ties the first region in key order becomes the largest.
                Dim dMaxArea As Double = 0
                Dim sMaxAreaReg As String = ""
                If dareas.Count > 0 Then
                    For Each sRegID In dareas.ReturnKeys
                        dAreaInRegion = CDbl(dareas.GetValueString(sRegID, ""))
                        dTotalArea += dAreaInRegion
                        If dMaxArea = 0 Then
                            dMaxArea = dAreaInRegion
                            sMaxAreaReg = sRegID
                        ElseIf dMaxArea < dAreaInRegion Then
                            dMaxArea = dAreaInRegion
                            sMaxAreaReg = sRegID
                        End If
                    Next
                End If

                'compare the area of the selected shape with the sum of the region areas
                If Not pSFeat Is Nothing Then
                    Dim pArea As IArea
                    pArea = CType(pSFeat.ShapeCopy, IArea)
                    If pSFeat.Shape.SpatialReference IsNot Nothing AndAlso projectedRegionGeo.SpatialReference IsNot Nothing AndAlso _
                        pSFeat.Shape.SpatialReference.Name <> projectedRegionGeo.SpatialReference.Name Then
                        pArea = CType(CType(GeometryHelper.projectGeo(CType(pSFeat.ShapeCopy, IGeometry2), _
                            projectedRegionGeo.SpatialReference, conversionFactor), IPolygon), IArea)
                    End If
                    If Not pArea Is Nothing Then
                        dShapeArea = pArea.Area
                    End If
                End If
                ' The two areas are compared at three significant digits. A mismatch is only
                ' logged and warned about; it does not stop processing.
                If ApHydroConfig.SignificantDigits(dShapeArea, 3) <> ApHydroConfig.SignificantDigits(dTotalArea, 3) Then
                    If Not messages Is Nothing Then
                        messages.AddWarning("HUC regions areas incorrectly preprocessed. Shape area = " & CStr(ApHydroConfig.SignificantDigits(dShapeArea, 3)) & _
                                            ", Sum of regions area = " & CStr(ApHydroConfig.SignificantDigits(dTotalArea, 3)))
                    End If
                    ApConfig.Write2Log("HUC regions areas incorrectly preprocessed. Shape area = " & CStr(ApHydroConfig.SignificantDigits(dShapeArea, 3)) & _
                                       ", Sum of regions area = " & CStr(ApHydroConfig.SignificantDigits(dTotalArea, 3)))
                End If

                ' USELARGESTREGIONONLY set to "1" or TRUE (any case) on the region layer sends
                ' every smaller region's area to the largest region.
                Dim bUseLargestRegionOnly = False
                Dim sUseLargestRegionOnly = "0"
                If Not oApRegionLayer.GetAdditionalParams() Is Nothing Then
                    If Trim(oApRegionLayer.GetAdditionalParams().GetValueString("USELARGESTREGIONONLY")) <> "" Then
                        sUseLargestRegionOnly = Trim(oApRegionLayer.GetAdditionalParams().GetValueString("USELARGESTREGIONONLY"))
                        If sUseLargestRegionOnly = "1" Or UCase(sUseLargestRegionOnly) = "TRUE" Then bUseLargestRegionOnly = True
                    End If
                End If
                Dim dThreshold As Double
                Dim sThresholdPct As String
                Dim sUndefinedRegionThresholdPct As String
                ' Both threshold percentages and the undefined region ID come from WshParams; the
                ' thresholds must be numeric strings for the CDbl conversions below.
                sThresholdPct = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "RegionThresholdPct")
                sRegLoc = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "UndefinedRegionID")
                sUndefinedRegionThresholdPct = oApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, "WshParams", "UndefinedRegionThresholdPct")
                Dim sMsg As String = ""

                ' A snapshot of the keys, so that dareas can have entries removed while this list
                ' is iterated.
                Dim dRegionsAreas3 As New dCollection
                For Each sRegID In dareas.ReturnKeys
                    dRegionsAreas3.Add(sRegID, sRegID)
                Next

                If bUseLargestRegionOnly = False Then
                    For Each sRegID In dRegionsAreas3.ReturnKeys

                        ' the portion is checked against the region threshold, and if it is not smaller,
                        ' against the undefined region threshold

                        dAreaInRegion = CDbl(dareas.GetValueString(sRegID, ""))
                        ' Share of the total as a percentage. For example, 30 out of a total of
                        ' 1000 gives 3; with a RegionThresholdPct of 5 that region is merged.
                        dThreshold = dAreaInRegion / dTotalArea * 100

                        If dThreshold < CDbl(sThresholdPct) Then
                            ' exclude it from the region dict, and add it to the maximum area
                            ' otherwise it will bring up cases where no region of a station is found

                            ApConfig.Write2Log("region " & sRegID & " removed")
                            'assign the excluded regions to the largest one
                            dMaxArea += dAreaInRegion
                            ' The removed region's area is added to the running largest area,
                            ' which is written back under the largest region's key. The total area
                            ' stays the same.
                            dareas.SetValue(dMaxArea, sMaxAreaReg)
                            dareas.RemoveByKey(sRegID)
                        ElseIf dThreshold < CDbl(sUndefinedRegionThresholdPct) Then
                            'region below undefined region threshold, and is an undefined region
                            If Trim(UCase(sRegID)) = Trim(UCase(sRegLoc)) Then
                                'For the undefined subregions, check whether it is smaller than UndefinedRegionThresholdPct. 
                                'If so, display "n% of the selected watershed is partly in an area for which flow equations 
                                'were not defined. This area was added to the area of the biggest region."
                                sMsg = ApHydroConfig.SignificantDigits(dThreshold, 3) & " percent of the selected watershed is partly in " & _
                                        "an area for which flow equations were not defined. This area was " & _
                                        "added to the area of the biggest region."
                                If Not messages Is Nothing Then
                                    messages.AddWarning(sMsg)
                                End If
                                ApConfig.Write2Log(sMsg)

                                dMaxArea += dAreaInRegion
                                dareas.SetValue(dMaxArea, sMaxAreaReg)
                                dareas.RemoveByKey(sRegID)
                            End If
                        End If
                    Next
                Else

                    'test for largest region, remove all other
                    dRegionsAreas = New dCollection
                    ' Keeps the unmerged areas in dRegionsAreas before the other regions are
                    ' removed from dareas.
                    For Each sRegID In dareas.ReturnKeys
                        dRegionsAreas.Add(dareas.GetValueString(sRegID, ""), sRegID)
                    Next

                    For Each sRegID In dRegionsAreas3.ReturnKeys
                        ' Every region except the largest is removed, and its area is added to the
                        ' largest, which ends up with the whole total.
                        If sRegID <> sMaxAreaReg Then
                            dAreaInRegion = CDbl(dareas.GetValueString(sRegID, ""))
                            If Not messages Is Nothing Then messages.AddMessage("region " & sRegID & " removed and added to largest area " & sMaxAreaReg)
                            dMaxArea += dAreaInRegion
                            dareas.SetValue(dMaxArea, sMaxAreaReg)
                            dareas.RemoveByKey(sRegID)
                        End If
                    Next
                End If

                bHasUndefined = False
                bIsUndefined = False

                ' The watershed is flagged as wholly undefined only when the undefined region is
                ' the single region left.
                If dareas.Count = 1 Then
                    For Each sRegID In dareas.ReturnKeys
                        If Trim(UCase(sRegID)) = Trim(UCase(sRegLoc)) Then
                            bIsUndefined = True
                        End If
                    Next
                End If

                ' When the watershed is not wholly undefined, the remaining IDs other than the
                ' undefined one are joined with ", ", and bHasUndefined records whether the
                ' undefined one was present.
                If Not bIsUndefined Then
                    ' remove undefined and get the list of the remaining regions
                    sRegList = ""
                    If dareas.Count > 0 Then
                        For Each sRegID In dareas.ReturnKeys
                            If Trim(UCase(sRegID)) <> Trim(UCase(sRegLoc)) Then

                                If sRegList = "" Then
                                    sRegList = sRegID
                                Else
                                    sRegList = sRegList & ", " & sRegID
                                End If
                            Else
                                ApConfig.Write2Log("One of the region is undefined.")
                                If Not messages Is Nothing Then messages.AddWarning("One of the regions is undefined.")
                                bHasUndefined = True
                            End If
                        Next
                    End If
                End If
            End If

            Dim oApPa As ApField
            Dim dAddParams As dCollection
            Dim oApPnode As Xml.XmlNode

            'get fields for project wshed
            oApPnode = oApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "WshParams", _
                        ApConfigWork.K_Fields & "[@TagName='ApFields']")

            If oApPnode Is Nothing Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName( _
                                                GetType(ApHydroConfig.EnumReturns), CInt(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"))
                ApConfig.Write2Log("ComputeParams: ApFields node not found.", True)
                bReturn = False
                Exit Try
            End If

            Dim oApPFs As ApFields
            oApPFs = ApConfigWork.apProgMgr.GetApFields(oApPnode)

            Dim sAreaFieldTag As String = ""
            ' Finds the field whose ISWATERSHEDAREA parameter matches sIsWatershedArea (trimmed,
            ' any case). If several match, the last one in the collection wins.
            For Each oApPa In oApPFs.Values
                dAddParams = oApPa.GetAdditionalParams()
                If Not dAddParams Is Nothing AndAlso Trim(UCase(dAddParams.GetValueString("ISWATERSHEDAREA", ""))) = Trim(UCase(sIsWatershedArea)) Then
                    sAreaFieldTag = oApPa.TagName
                End If
            Next
            If sAreaFieldTag = "" Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound, True)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName( _
                                                GetType(ApHydroConfig.EnumReturns), CInt(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"))
                If Not messages Is Nothing Then messages.AddWarning("CheckRegions: NSS Area field not set for region " & oApRegionLayer.TagName & _
                                                                    " (ISWATERSHEDAREA = " & sIsWatershedArea & ").")
                bReturn = False
                Exit Try
            End If

            oApPa = oApPFs.GetApFieldByTagName(sAreaFieldTag)
            dAddParams = oApPa.GetAdditionalParams()

            Dim sParamUnits As String
            sParamUnits = dAddParams.GetValueString("UNITS", "")

            ApConfig.Write2Log("region area units " & sParamUnits)
            ' The units default to mi2 when the chosen field declares none.
            If sParamUnits = "" Then sParamUnits = "mi2"
            Dim dUnitFromConv As Double = 1
            ' Gets a linear conversion factor from the raster's units to sParamUnits. A non-empty
            ' sMsgConv means no conversion was made, and the factor is expected to stay at 1.
            bFound = oExtractParams.GetDatasetLinearUnitConv(pRaster, sParamUnits, dUnitFromConv, , sMsgConv)

            If sMsgConv <> "" Then
                ApConfig.Write2Log("No unit conversion was performed for the parameter " & sAreaFieldTag & ". " & sMsgConv)
                ' The warning is added as a WARNING element string to sWarnings.
                sWarnings = sWarnings & vbCrLf & _
                        "<WARNING msg=""No unit conversion was performed for the parameter " & sAreaFieldTag & ". " & sMsgConv & """/>"
            End If

            If dareas.Count > 0 Then
                CRegionFields = New ApFields
                For Each sRegID In dareas.ReturnKeys
                    Dim sArea As String
                    Dim oApPC As ApField
                    sArea = dareas.GetValueString(sRegID, "")
                    oApPC = CRegionFields.Create(sRegID, ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                    If IsNumeric(sArea) Then
                        ' The linear factor is applied twice because the values are areas. For
                        ' example, with a factor of 0.001, 1,000,000 square raster units become 1.
                        ' Non-numeric values get no field.
                        oApPC.Value = CStr(CDbl(sArea) * dUnitFromConv * dUnitFromConv)
                        CRegionFields.Add(oApPC, oApPC.TagName)
                    End If
                Next
            End If

            If Not dRegionsAreas Is Nothing Then
                If dRegionsAreas.Count > 0 Then
                    ' Copies the original areas first, so dRegionsAreas can be overwritten with
                    ' converted values while the copy's keys are iterated.
                    Dim dRegionsAreas_conv As New dCollection
                    For Each sRegID In dRegionsAreas.ReturnKeys
                        dRegionsAreas_conv.Add(dRegionsAreas.GetValueString(sRegID, ""), sRegID)
                    Next
                    For Each sRegID In dRegionsAreas_conv.ReturnKeys
                        Dim sArea As String
                        sArea = dRegionsAreas_conv.GetValueString(sRegID, "")
                        If IsNumeric(sArea) Then
                            sArea = CType(CDbl(sArea) * dUnitFromConv * dUnitFromConv, String)
                            dRegionsAreas.SetValue(sArea, sRegID)
                        End If
                    Next
                End If
            End If

            If (lDebug And 8) = 8 Then
                ApConfig.Write2Log("REGIONTYPE " & sRegionType & " REGIONLIST " & sRegList)
            End If

            ' Publishes the results, each added with the last argument True. DREGIONCOL holds the
            ' merged, converted areas, and CREGIONFIELDS holds one string field per region.
            ApConfigBasic.HashtableAddValue(htParams, "REGIONTYPE", sRegionType, True)
            ApConfigBasic.HashtableAddValue(htParams, "REGIONDESC", sRegionDesc, True)
            ApConfigBasic.HashtableAddValue(htParams, "REGIONLIST", sRegList, True)
            ApConfigBasic.HashtableAddValue(htParams, "DREGIONCOL", dareas, True)
            ApConfigBasic.HashtableAddValue(htParams, "DREGIONCOLORIG", dRegionsAreas, True)
            ApConfigBasic.HashtableAddValue(htParams, "CREGIONFIELDS", CRegionFields, True)
            ' The area field tag is stored under a region-type-specific key and also under the
            ' generic AREATAG key, which is shared by all region types.
            ApConfigBasic.HashtableAddValue(htParams, "AREATAG_" & sRegionType, sAreaFieldTag, True)
            ApConfigBasic.HashtableAddValue(htParams, "AREATAG", sAreaFieldTag, True)
            ApConfigBasic.HashtableAddValue(htParams, "UndefinedRegionID", sRegLoc, True)
            ApConfigBasic.HashtableAddValue(htParams, "dUnitConv", dUnitFromConv, True)

        Catch ex As Exception
            ' An unexpected exception sets RETURNCODE to -1 and puts the exception text in
            ' RETURNMSG, the log and any geoprocessing messages.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ESRI.PRIREFEN.WshpTools.ExtractParams: " & ex.Message)
            bReturn = False
            ApConfig.Write2Log("Check Regions: " & ex.ToString(), True)
            If Not messages Is Nothing Then
                messages.AddWarning("Error in Check Regions: " & ex.ToString)
            End If

        Finally

            ' The reader, command and connection are released here too, covering exits that
            ' skipped the inline cleanup above.
            If Not rdesriOLE Is Nothing Then
                If Not rdesriOLE.IsClosed Then rdesriOLE.Close()
                rdesriOLE.Dispose()
                rdesriOLE = Nothing
            End If

            If Not daaesriOLE Is Nothing Then
                daaesriOLE.Dispose()
                daaesriOLE = Nothing
            End If

            If Not conOLE Is Nothing Then
                If conOLE.State = ConnectionState.Open Or conOLE.State = ConnectionState.Connecting Or _
                    conOLE.State = ConnectionState.Executing Or conOLE.State = ConnectionState.Fetching Then
                    conOLE.Close()
                End If
                conOLE.Dispose()
                conOLE = Nothing
            End If

            If Not pWksT Is Nothing Then
                ' Releases the COM references to the workspace, features and feature class that
                ' this method obtained, so they are not held until garbage collection.
                Marshal.ReleaseComObject(pWksT)
                pWksT = Nothing
            End If

            If Not oExtractParams Is Nothing Then
                oExtractParams = Nothing
            End If

            If Not pSFeat Is Nothing Then
                Marshal.ReleaseComObject(pSFeat)
                pSFeat = Nothing
            End If
            If Not pFeat Is Nothing Then
                Marshal.ReleaseComObject(pFeat)
                pFeat = Nothing
            End If
            If Not pFC Is Nothing Then
                Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If
            If Not oApHUCRegionsTableLayer Is Nothing Then
                oApHUCRegionsTableLayer = Nothing
            End If
            ' Bit 1 of the debug mask logs the elapsed time since dtm, and bit 8 also stores a
            ' timing message in htParams.
            If (lDebug And 1) = 1 Then
                ApConfig.Write2Log("ESRI.PRIREFEN.WshpTools.ExtractParamsCheckRegions: ", True, dtm)
            End If
            If (lDebug And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "ESRI.PRIREFEN.WshpTools.ExtractParams_ds:", ApConfigBasic.GetDSMsg(dtm))
            End If
        End Try

        ' Every path that reaches here returns the caller's hashtable. Callers must read bReturn,
        ' RETURNCODE and RETURNMSG to tell success from failure.
        CheckRegions = htParams
    End Function

End Class
