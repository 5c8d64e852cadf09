' Splits one patch's total value among its connection points. It builds Thiessen polygons around
' the points, intersects them with the patch feature class, and sums a raster inside each piece
' with zonal statistics. Each piece sum is scaled so that all pieces together match the patch's
' ValueSum, and the matching point takes that piece's polygon and scaled value. When a point's
' related point is already done, the two polygons are unioned and stored as a new feature in the
' unit-patch class. Both processing functions save the geoprocessor's overwrite, add-to-map,
' SnapRaster, Extent and Mask settings and restore them in Finally, and they write all
' intermediate data to OID-suffixed outputs in the scratch workspace.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Partial Public Class ApConfigGPSS 'to handle GPSS specific process
    Inherits ApConfigGP

    ''' <summary>
    ''' Returns 0 when it runs through, because the Integer result is never set on success, and
    ''' -1858 when any exception is caught. Results come back through the ByRef patch object, its
    ''' connection points and new rows in pFCUnitPatch. dMeanValue is taken ByVal and is overwritten
    ''' below, so the caller's value has no effect.
    ''' </summary>
    Public Shared Function ProcessUnitPatchWithThiessen(ByRef pFPatchMR As ApFPatch, _
                                           ByVal pFCPatchMR As IFeatureClass, _
                                           ByVal pFCConnPnt As IFeatureClass, _
                                           ByVal pRLFitGrid As IRasterLayer, _
                                           ByVal pFCUnitPatch As IFeatureClass, _
                                           ByVal dMinPatchVolume As Double, _
                                           ByVal dCellSize As Double, _
                                           ByVal dMeanValue As Double, _
                                           Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                           Optional ByRef messages As IGPMessages = Nothing, _
                                           Optional ByVal debugLevel As Integer = 0) As Integer

        Dim pGeoProcessor As IGeoProcessor
        Dim pGPUtility As IGPUtilities2 'Geoprocessor utility functions

        Dim bOverwriteOutput As Boolean
        Dim bAddOutputToMap As Boolean
        Dim sSnapRaster As String
        Dim sExtent As String
        Const gcszFN_CONNPNT As String = "FNConnPnt"
        Dim sFN_CONNPNT As String = gcszFN_CONNPNT
        ' The %scratchworkspace% prefix is an inline geoprocessing variable, so every intermediate
        ' output resolves inside the current scratch workspace.
        Dim sPathScratchWorkspace As String = "%scratchworkspace%\"
        Dim v As ESRI.ArcGIS.esriSystem.IVariantArray

        Dim sPnts2Process As String
        Dim pEnvRst As IEnvelope
        Dim sFN_THIPOLYS As String
        Dim sZoneTbl As String
        Dim sFN_SUM As String = "SUM"
        Dim lFN_SUMfound As Integer
        Dim pRow As IRow
        Dim pCur As ICursor
        Dim sFN_ZONEID As String
        Dim dSum As Double
        Dim pZoneFeat As IFeature
        Dim pFCZones As IFeatureClass
        Dim dAvg As Double
        Dim lIndex As Integer
        Dim pRowConn As IRow
        Dim pCurConn As ICursor
        Dim pConnPnt As ApFPatch.ApConnPoint
        Dim pPolyTmp As IPolygon
        Dim pConnPoly As ApFPatch.ApConnPoint
        Dim pFDSet As IFeatureDataset
        Dim sMask As String
        Try
            pGPUtility = New GPUtilities
            pGeoProcessor = New GeoProcessor
            v = New VarArray

            ' These settings are read before any change so that the Finally block can put the
            ' shared geoprocessor environment back as it found it.
            bOverwriteOutput = pGeoProcessor.OverwriteOutput
            bAddOutputToMap = pGeoProcessor.AddOutputsToMap
            sSnapRaster = pGeoProcessor.GetEnvironmentValue("SnapRaster")
            sExtent = pGeoProcessor.GetEnvironmentValue("Extent")
            sMask = pGeoProcessor.GetEnvironmentValue("Mask")

            pGeoProcessor.AddOutputsToMap = False
            ' Scratch output names repeat for the same OID, so overwrite must be on or a second
            ' run for that OID would fail on existing data.
            pGeoProcessor.OverwriteOutput = True
            ' Suffixing the layer name with the patch OID keeps the layers of different patches
            ' apart.
            sFN_CONNPNT = "PNT4Thien" & pFPatchMR.OID

            sPnts2Process = ""
            ' Collects the OIDs of this patch's connection points into a comma list, one entry per
            ' point.
            For Each pConnPnt In pFPatchMR.lConnPoints
                If sPnts2Process = "" Then
                    sPnts2Process = pConnPnt.OID
                Else
                    sPnts2Process = sPnts2Process & "," & pConnPnt.OID
                End If
            Next pConnPnt
            ' Connection points 4, 7 and 9 on a class whose OID field is OBJECTID give the clause
            ' "OBJECTID in (4,7,9)".
            sPnts2Process = pFCConnPnt.OIDFieldName & " in (" & sPnts2Process & ")"
            v = New VarArray
            v.Add(pFCConnPnt)
            v.Add(sFN_CONNPNT)
            v.Add(sPnts2Process)
            ' The layer holds only this patch's points, and both Thiessen branches below read from
            ' it by name.
            pGeoProcessor.Execute("MakeFeatureLayer_management", v, trackCancel)

            sFN_THIPOLYS = sPathScratchWorkspace & "ThiPly" & pConnPnt.OID

            pEnvRst = pFPatchMR.pPoly.Envelope
            ' Extent is passed as "XMin YMin XMax YMax" separated by spaces, so Thiessen and
            ' intersect work only over the patch's envelope.
            pGeoProcessor.SetEnvironmentValue("Extent", pEnvRst.XMin & " " & pEnvRst.YMin & " " & pEnvRst.XMax & " " & pEnvRst.YMax)

            ' At debug levels above zero, the envelope is drawn as a graphic on the map.
            If debugLevel > 0 Then ApConfigWork.pApProgMgr.pUtils.AddGraphicExtent(pEnvRst, ApConfigWork.pApProgMgr.pMap, ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSSolid, 2, Nothing, ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "poly", False, 0, False)
            Dim GPCreateThiessen As String = "CreateThiessenPolygons_analysis"

            ' The native Thiessen tool runs only under an Advanced license. Otherwise the polygons
            ' are built through the raster route.
            If ApConfig.IsLicensedForProduct(esriLicenseProductCode.esriLicenseProductCodeAdvanced) Then
                v = New VarArray
                v.Add(sFN_CONNPNT)
                v.Add(sFN_THIPOLYS)
                ' ONLY_FID gives each polygon just the FID of its source point, which the row loop
                ' later reads back to find the connection point.
                v.Add("ONLY_FID")
                pGeoProcessor.Execute(GPCreateThiessen, v, trackCancel)
            Else

                Dim pFCPnts As IFeatureClass
                Dim sPnts As String
                Dim sThieRst As String
                sPnts = sPathScratchWorkspace & "PntS" & pFPatchMR.OID

                sThieRst = sPathScratchWorkspace & "ThieRst" & pFPatchMR.OID

                v = New VarArray
                v.Add(sFN_CONNPNT)
                v.Add(sPnts)
                ' The layer is copied into a feature class because ThiessenPolyViaRaster takes an
                ' IFeatureClass, not a layer name.
                pGeoProcessor.Execute("CopyFeatures_management", v, trackCancel)

                pFCPnts = pGPUtility.OpenFeatureClassFromString(sPnts)
                Dim sFN_ConnFNR As String = pRLFitGrid.FilePath 'at this point the value need to be phi
                ' use the Grid before it convert to factor
                ApConfig.ThiessenPolyViaRaster(pFCPnts, dCellSize, FN_NEARFID, sFN_ConnFNR, sThieRst, pFPatchMR.pPoly, sFN_THIPOLYS, trackCancel, messages)

            End If

            Dim ssXFPMRPoly As String
            Dim sFDName As String = ""
            ssXFPMRPoly = sPathScratchWorkspace & "ThieXFPMR" & pFPatchMR.OID

            pFDSet = pFCPatchMR.FeatureDataset
            Dim pWS As IWorkspace = CType(pFCPatchMR, IDataset).Workspace
            sFDName = ""
            If Not pFDSet Is Nothing Then
                sFDName = pFDSet.Name & "\"
            End If
            ' This gives the full path of the patch class: workspace path, then feature dataset
            ' name if there is one, then dataset name. For example db.gdb\FDS\Patches.
            sFN_ZONEID = pWS.PathName & "\" & sFDName & CType(pFCPatchMR, IDataset).Name

            v = New VarArray
            ' Intersect takes its inputs as one semicolon-separated string: the Thiessen polygons
            ' and the full path of the patch class.
            v.Add(sFN_THIPOLYS & ";" & sFN_ZONEID)
            v.Add(ssXFPMRPoly)
            ' "ALL" keeps both inputs' attributes, including the source point FID, "#" keeps the
            ' default tolerance, and "INPUT" keeps polygon output.
            v.Add("ALL")
            v.Add("#")
            v.Add("INPUT")
            pGeoProcessor.Execute("Intersect_analysis", v, trackCancel) 'create spp from cells with value or nodata cell?

            Dim dCellSum As Double
            Dim pFCThiPolys As IFeatureClass
            ' Opened so that its OID field name can serve as the zone field and its pieces can be
            ' fetched by OID in the row loop.
            pFCThiPolys = TryToOpenFeatureClassFromString(ssXFPMRPoly, pGPUtility)
            pGeoProcessor.SetEnvironmentValue("Extent", pEnvRst.XMin & " " & pEnvRst.YMin & " " & pEnvRst.XMax & " " & pEnvRst.YMax)
            ' The mask is the whole patch class, so raster cells outside the patch features are
            ' left out of every sum.
            pGeoProcessor.SetEnvironmentValue("Mask", sFN_ZONEID)
            sZoneTbl = sPathScratchWorkspace & "ZoneTbl" & pFPatchMR.OID
            v = New VarArray
            v.Add(ssXFPMRPoly)
            ' Using the OID as the zone field makes each intersect piece its own zone and its own
            ' row in the table.
            v.Add(pFCThiPolys.OIDFieldName)
            v.Add(pRLFitGrid)
            v.Add(sZoneTbl)
            ' "Data" makes NoData cells be skipped rather than voiding a zone's sum.
            v.Add("Data")
            v.Add("SUM")
            pGeoProcessor.AddOutputsToMap = False

            ' No cancel tracker is passed, so this tool cannot be cancelled once it starts.
            pGeoProcessor.Execute("ZonalStatisticsAsTable_sa", v, Nothing)

            Dim dFCTotal As Double = 0
            Dim pTblZonal = TryToOpenTableFromString(sZoneTbl, pGPUtility)
            ' The scale factor defaults to 1.0, so raw raster sums are used when the total
            ' computed below is not positive.
            dMeanValue = 1.0

            ' The sum column is looked for as SUM first, then as Sum_.
            lFN_SUMfound = pTblZonal.Fields.FindField(sFN_SUM)
            If lFN_SUMfound < 0 Then
                sFN_SUM = "Sum_"
                lFN_SUMfound = pTblZonal.Fields.FindField(sFN_SUM)
            End If
            Dim lIndex_ID As Integer
            Dim lInputFID As Integer
            Dim lZonesOID As Integer
            lIndex_ID = pFCThiPolys.Fields.FindField(FN_InputFID)
            ' The row loop expects the zone OID to appear in the table under the OID field name
            ' with "_1" appended.
            lZonesOID = pTblZonal.Fields.FindField(pFCThiPolys.OIDFieldName & "_1")
            ' First pass: adds up the sums of all zones to get the factor that stretches them to
            ' the patch total.
            pCur = pTblZonal.Search(Nothing, False)
            dSum = 0
            Try
                pRow = pCur.NextRow
                While Not pRow Is Nothing
                    dSum = dSum + pRow.Value(lFN_SUMfound)
                    pRow = pCur.NextRow
                End While
                ' With a patch ValueSum of 90 and zone sums 20 and 40, the total is 60 and the
                ' factor is 1.5, so the points get 30 and 60.
                If dSum > 0 Then
                    dMeanValue = pFPatchMR.ValueSum / dSum

                End If
            Catch ex1 As Exception
                ' An error here is only reported. Processing goes on with whatever factor was set.
                ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithThiessen: -1818 " + ex1.Message, False, False, Nothing, 15)
            Finally
                If Not pCur Is Nothing Then
                    Marshal.ReleaseComObject(pCur)
                    pCur = Nothing
                End If
            End Try

            ' Second pass: reads the same table again to give each zone's scaled value to its
            ' point.
            pCur = pTblZonal.Search(Nothing, False)

            pRow = pCur.NextRow
            While Not pRow Is Nothing
                ' The chain runs zone OID, then intersect piece, then source point FID, then
                ' connection point of this patch.
                Dim oid As Integer = pRow.Value(lZonesOID)
                pZoneFeat = pFCThiPolys.GetFeature(oid)
                lInputFID = pZoneFeat.Value(lIndex_ID) 'OID for original connPonit ID for input point shapefile
                pConnPnt = pFPatchMR.GetPointByOID(lInputFID)
                ' Pieces whose FID matches no point of this patch are skipped and leave the patch
                ' ValueSum unchanged.
                If Not pConnPnt Is Nothing Then
                    dSum = pRow.Value(lFN_SUMfound)
                    ' ShapeCopy gives the point its own geometry, separate from the fetched
                    ' feature.
                    pPolyTmp = CType(pZoneFeat.ShapeCopy, IPolygon)
                    pConnPnt.pPoly = pPolyTmp
                    pConnPnt.ValueSum = dSum * dMeanValue

                    ' The patch ValueSum is lowered by the scaled amount, which the point also
                    ' keeps. With factor 2 and zone sums 100 and 150, ValueSum goes 500,
                    ' then 300, then 0.
                    pFPatchMR.ValueSum = pFPatchMR.ValueSum - dSum * dMeanValue
                    pConnPnt.IsDone = True
                    'Check if conn has a relating point
                    pConnPoly = pConnPnt.RelatedPoint
                    ' A related pair is finished only when the second point of the pair is
                    ' reached. The first point keeps just its own polygon and value until then.
                    If Not pConnPoly Is Nothing Then
                        If pConnPoly.IsDone Then
                            With CType(pConnPoly.pPoly, ITopologicalOperator)
                                ' The related polygon is simplified first because topological
                                ' operators such as Union need simple input geometry.
                                .Simplify()
                                pPolyTmp = CType(.Union(pPolyTmp), IPolygon)
                            End With

                            pConnPnt.pPoly = pPolyTmp
                            ' The stored value is this zone's scaled sum plus the value the
                            ' related point already holds.
                            pConnPnt.ValueSum = dSum * dMeanValue + pConnPoly.ValueSum
                            pConnPnt.IsDone = True
                            ' pZoneFeat now refers to the new output feature, no longer to the
                            ' intersect piece.
                            pZoneFeat = pFCUnitPatch.CreateFeature

                            ApConfigWork.pApProgMgr.pUtils.SetValue(pZoneFeat, "ValueSum", pConnPnt.ValueSum)
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pZoneFeat, "FEATUREID", pFPatchMR.ZoneID)
                            ' FEATUREID and the FN_ZONEID field both get the patch's ZoneID.
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pZoneFeat, FN_ZONEID, pFPatchMR.ZoneID)
                            pZoneFeat.Shape = pPolyTmp
                            pZoneFeat.Store()
                        End If
                    End If

                End If
                pRow = pCur.NextRow
            End While

            ' The patch is marked done only if the row loop ends without an exception.
            pFPatchMR.IsDone = True
        Catch ex As Exception
            ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithThiessen:" & ex.ToString, False, False, Nothing, debugLevel)
            ProcessUnitPatchWithThiessen = -1858
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddOutputToMap
                pGeoProcessor.OverwriteOutput = bOverwriteOutput

                ' SnapRaster is put back only when it was non-empty. Extent and Mask are always
                ' put back.
                If sSnapRaster <> "" Then pGeoProcessor.SetEnvironmentValue("SnapRaster", sSnapRaster)
                pGeoProcessor.SetEnvironmentValue("Extent", sExtent)
                pGeoProcessor.SetEnvironmentValue("Mask", sMask)
            End If

            ' The cursor is released here as well, in case an exception left it open.
            If Not pCur Is Nothing Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If

            ' Forcing collection and waiting on finalizers lets the COM objects made above release
            ' their resources now.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Function
    ''' <summary>
    ''' Same flow as ProcessUnitPatchWithThiessen. It also checks for cancellation, and in the
    ''' raster branch it finds points by grid value instead of by input FID. It returns 0 on success
    ''' or on cancel and -1858 on an exception.
    ''' </summary>
    Public Shared Function ProcessUnitPatchWithThiessen_ORG(ByRef pFPatchMR As ApFPatch, _
                                               ByVal pFCPatchMR As IFeatureClass, _
                                                ByVal pFCConnPnt As IFeatureClass, _
                                               ByVal pRLFitGrid As IRasterLayer, _
                                               ByVal pFCUnitPatch As IFeatureClass, _
                                                ByVal dMinPatchVolume As Double, _
                                               ByVal dCellSize As Double, _
                                               ByVal dMeanValue As Double, _
                                               Optional ByRef trackCancel As ITrackCancel = Nothing, _
                                               Optional ByRef messages As IGPMessages = Nothing, _
                                                Optional ByVal debugLevel As Integer = 0) As Integer

        Dim pGeoProcessor As IGeoProcessor
        Dim pGPUtility As IGPUtilities2 'Geoprocessor utility functions

        Dim bOverwriteOutput As Boolean
        Dim bAddOutputToMap As Boolean
        Dim sSnapRaster As String
        Dim sExtent As String
        Const gcszFN_CONNPNT As String = "FNConnPnt"
        Dim sFN_CONNPNT As String = gcszFN_CONNPNT
        Dim sPathScratchWorkspace As String = "%scratchworkspace%\"
        Dim v As ESRI.ArcGIS.esriSystem.IVariantArray

        Dim sPnts2Process As String
        Dim pEnvRst As IEnvelope
        Dim sFN_THIPOLYS As String
        Dim sZoneTbl As String
        Dim sFN_SUM As String = "SUM"
        Dim lFN_SUMfound As Integer
        Dim pRow As IRow
        Dim pCur As ICursor
        Dim sFN_ZONEID As String
        Dim dSum As Double
        Dim pZoneFeat As IFeature
        Dim pFCZones As IFeatureClass
        Dim dAvg As Double
        Dim lIndex As Integer
        Dim pRowConn As IRow
        Dim pCurConn As ICursor
        Dim pConnPnt As ApFPatch.ApConnPoint
        Dim pPolyTmp As IPolygon
        Dim pConnPoly As ApFPatch.ApConnPoint
        Dim pFDSet As IFeatureDataset
        Dim sMask As String
        Try
            ' A cancel before any work returns 0 without touching the patch or the environment.
            If Not trackCancel Is Nothing Then
                If Not trackCancel.Continue Then
                    Exit Function
                End If
            End If

            pGPUtility = New GPUtilities
            pGeoProcessor = New GeoProcessor
            v = New VarArray

            bOverwriteOutput = pGeoProcessor.OverwriteOutput
            bAddOutputToMap = pGeoProcessor.AddOutputsToMap
            sSnapRaster = pGeoProcessor.GetEnvironmentValue("SnapRaster")

            pGeoProcessor.AddOutputsToMap = False
            pGeoProcessor.OverwriteOutput = True
            sFN_CONNPNT = "PNT4Thiessen" & pFPatchMR.OID

            sPnts2Process = ""
            For Each pConnPnt In pFPatchMR.lConnPoints
                If sPnts2Process = "" Then
                    sPnts2Process = pConnPnt.OID
                Else
                    sPnts2Process = sPnts2Process & "," & pConnPnt.OID
                End If
            Next pConnPnt
            sPnts2Process = pFCConnPnt.OIDFieldName & " in (" & sPnts2Process & ")"
            v = New VarArray
            v.Add(pFCConnPnt)
            v.Add(sFN_CONNPNT)
            v.Add(sPnts2Process)
            pGeoProcessor.Execute("MakeFeatureLayer_management", v, trackCancel)

            sFN_THIPOLYS = sPathScratchWorkspace & "ThiePoly" & pFPatchMR.OID

            Dim sFN_GLOBALEXTENT As String
            Dim sFC_GLOBALEXTENT As String
            Dim sFDName As String = ""
            sFN_GLOBALEXTENT = sPathScratchWorkspace & "ThieXFPMR" & pFPatchMR.OID
            pEnvRst = pFPatchMR.pPoly.Envelope

            ' Extent and Mask are captured here, after the feature layer has been made, and
            ' restored in Finally.
            sExtent = pGeoProcessor.GetEnvironmentValue("Extent")
            sMask = pGeoProcessor.GetEnvironmentValue("Mask")

            pGeoProcessor.SetEnvironmentValue("Extent", pEnvRst.XMin & " " & pEnvRst.YMin & " " & pEnvRst.XMax & " " & pEnvRst.YMax)

            Dim bIsBasicLicensed As Boolean
            ' Holds the result of the Advanced license check. The same flag later picks the ID
            ' field and the point lookup, so those must stay in step with the branch that built
            ' the polygons.
            bIsBasicLicensed = ApConfig.IsLicensedForProduct(esriLicenseProductCode.esriLicenseProductCodeAdvanced)
            If bIsBasicLicensed Then

                v = New VarArray
                v.Add(sFN_CONNPNT)
                v.Add(sFN_THIPOLYS)
                v.Add("ONLY_FID")
                pGeoProcessor.Execute(K_GPTHIESSENPOLYGON_NAME, v, trackCancel)
            Else

                Dim pFCPnts As IFeatureClass
                Dim sPnts As String
                Dim sThieRst As String
                sPnts = sPathScratchWorkspace & "PntS" & pFPatchMR.OID

                sThieRst = sPathScratchWorkspace & "ThieRst" & pFPatchMR.OID

                v = New VarArray
                v.Add(sFN_CONNPNT)
                v.Add(sPnts)
                pGeoProcessor.Execute("CopyFeatures_management", v, trackCancel)

                pFCPnts = pGPUtility.OpenFeatureClassFromString(sPnts)
                Dim sFN_ConnFNR As String = pRLFitGrid.FilePath 'at this point the value need to be phi
                ' use the Grid before it convert to factor
                ApConfig.ThiessenPolyViaRaster(pFCPnts, dCellSize, FN_NEARFID, sFN_ConnFNR, sThieRst, pFPatchMR.pPoly, sFN_THIPOLYS, trackCancel, messages)

            End If

            pFDSet = pFCPatchMR.FeatureDataset
            Dim pWS As IWorkspace = CType(pFCPatchMR, IDataset).Workspace
            sFDName = ""
            If Not pFDSet Is Nothing Then
                sFDName = pFDSet.Name & "\"
            End If
            sFN_ZONEID = pWS.PathName & "\" & sFDName & CType(pFCPatchMR, IDataset).Name

            v = New VarArray
            v.Add(sFN_THIPOLYS & ";" & sFN_ZONEID)
            v.Add(sFN_GLOBALEXTENT)
            v.Add("ALL")
            v.Add("#")
            v.Add("INPUT")
            pGeoProcessor.Execute("Intersect_analysis", v, trackCancel) 'create spp from cells with value or nodata cell?

            Dim dCellSum As Double
            Dim pFCThiPolys As IFeatureClass
            pFCThiPolys = ApConfig.TryToOpenFeatureClassFromString(sFN_GLOBALEXTENT, pGPUtility)
            pGeoProcessor.SetEnvironmentValue("Extent", pEnvRst.XMin & " " & pEnvRst.YMin & " " & pEnvRst.XMax & " " & pEnvRst.YMax)
            pGeoProcessor.SetEnvironmentValue("Mask", sFN_ZONEID)
            sZoneTbl = sPathScratchWorkspace & "ZoneTbl" & pFPatchMR.OID
            v = New VarArray
            v.Add(sFN_GLOBALEXTENT)
            v.Add(pFCThiPolys.OIDFieldName)
            v.Add(pRLFitGrid)
            v.Add(sZoneTbl)
            v.Add("Data")
            v.Add("SUM")
            pGeoProcessor.AddOutputsToMap = False

            pGeoProcessor.Execute("ZonalStatisticsAsTable_sa", v, Nothing)

            Dim dFCTotal As Double = 0
            Dim pTblZonal = ApConfig.TryToOpenTableFromString(sZoneTbl, pGPUtility)
            dMeanValue = 1.0

            lFN_SUMfound = pTblZonal.Fields.FindField(sFN_SUM)
            If lFN_SUMfound < 0 Then
                sFN_SUM = "Sum_"
                lFN_SUMfound = pTblZonal.Fields.FindField(sFN_SUM)
            End If

            Dim lIndex_ID As Integer
            Dim lZonesOID As Integer

            If bIsBasicLicensed Then
                lIndex_ID = pFCThiPolys.Fields.FindField(FN_InputFID)
            Else
                ' Polygons from the raster branch carry a grid value in FN_GRIDCODE instead of an
                ' input FID.
                lIndex_ID = pFCThiPolys.Fields.FindField(FN_GRIDCODE)
            End If
            lZonesOID = pTblZonal.Fields.FindField(pFCThiPolys.OIDFieldName & "_1")
            pCur = pTblZonal.Search(Nothing, False)
            dSum = 0
            Try
                pRow = pCur.NextRow
                While Not pRow Is Nothing
                    dSum = dSum + pRow.Value(lFN_SUMfound)
                    pRow = pCur.NextRow
                End While
                If dSum > 0 Then
                    dMeanValue = pFPatchMR.ValueSum / dSum
                End If
            Catch ex1 As Exception
                ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithThiessen: -1818 " + ex1.Message, False, False, Nothing, 15)
            Finally
                If Not pCur Is Nothing Then
                    Marshal.ReleaseComObject(pCur)
                    pCur = Nothing
                End If
            End Try

            pCur = pTblZonal.Search(Nothing, False)

            pRow = pCur.NextRow
            While Not pRow Is Nothing
                ' Cancelling mid-loop returns 0 at once. Points already handled keep their
                ' changes, and the patch is not marked done.
                If Not trackCancel Is Nothing Then
                    If Not trackCancel.Continue Then
                        Exit Function
                    End If
                End If
                Dim oid As Integer = pRow.Value(lZonesOID)
                pZoneFeat = pFCThiPolys.GetFeature(oid)
                If bIsBasicLicensed Then
                    Dim lInputFID As Integer
                    lInputFID = pZoneFeat.Value(lIndex_ID) 'OID for original connPonit ID for input point shapefile
                    pConnPnt = pFPatchMR.GetPointByOID(lInputFID)
                Else
                    Dim lnearfid As Integer
                    lnearfid = pZoneFeat.Value(lIndex_ID) ' THIEssen Input Point AvgGRIDCODE, one note based file Cell Value
                    ' The point is found from the patch OID together with the grid value carried
                    ' by the piece.
                    pConnPnt = pFPatchMR.GetPointByIN_NEAR_FID(pFPatchMR.OID, lnearfid)
                End If


                If Not pConnPnt Is Nothing Then
                    dSum = pRow.Value(lFN_SUMfound)
                    pPolyTmp = CType(pZoneFeat.ShapeCopy, IPolygon)
                    pConnPnt.pPoly = pPolyTmp
                    pConnPnt.ValueSum = dSum * dMeanValue

                    pFPatchMR.ValueSum = pFPatchMR.ValueSum - dSum * dMeanValue
                    pConnPnt.IsDone = True
                    'Check if conn has a relating point
                    pConnPoly = pConnPnt.RelatedPoint
                    If Not pConnPoly Is Nothing Then
                        If pConnPoly.IsDone Then
                            With CType(pConnPoly.pPoly, ITopologicalOperator)
                                .Simplify()
                                pPolyTmp = CType(.Union(pPolyTmp), IPolygon)
                            End With

                            pConnPnt.pPoly = pPolyTmp
                            pConnPnt.ValueSum = dSum * dMeanValue + pConnPoly.ValueSum
                            pConnPnt.IsDone = True
                            pZoneFeat = pFCUnitPatch.CreateFeature

                            ApConfigWork.pApProgMgr.pUtils.SetValue(pZoneFeat, "ValueSum", pConnPnt.ValueSum)
                            ApConfigWork.pApProgMgr.pUtils.SetValue(pZoneFeat, "FEATUREID", pFPatchMR.ZoneID)
                            ' Unlike ProcessUnitPatchWithThiessen, only ValueSum, FEATUREID and
                            ' the shape are set on the new feature.
                            pZoneFeat.Shape = pPolyTmp
                            pZoneFeat.Store()
                        End If
                    End If

                End If
                pRow = pCur.NextRow
            End While

            pFPatchMR.IsDone = True
        Catch ex As Exception
            ApConfig.ShowMsgGP(messages, "ProcessUnitPatchWithThiessen:" & ex.ToString, False, False, Nothing, debugLevel)
            ProcessUnitPatchWithThiessen_ORG = -1858
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bAddOutputToMap
                pGeoProcessor.OverwriteOutput = bOverwriteOutput

                If sSnapRaster <> "" Then pGeoProcessor.SetEnvironmentValue("SnapRaster", sSnapRaster)
                pGeoProcessor.SetEnvironmentValue("Extent", sExtent)
                pGeoProcessor.SetEnvironmentValue("Mask", sMask)
            End If

            If Not pCur Is Nothing Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Gives the plain Euclidean distance in map units. Points (0,0) and (3,4) give 5, and the
    ''' swapped order of the Y difference does not matter once it is squared.
    ''' </summary>
    Public Shared Function GetPointsDistance(ByVal p1 As IPoint, ByVal p2 As IPoint) As Double
        Return Math.Sqrt((p1.X - p2.X) * (p1.X - p2.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y))

    End Function


End Class
