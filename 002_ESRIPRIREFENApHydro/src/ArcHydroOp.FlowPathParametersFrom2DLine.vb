' Two shared routines sample a DEM raster along the selected 2D lines of a flow-path layer and
' write elevations and slopes back onto those lines. Both follow the same path: read the selection
' through GDBHelper, derive unit factors from the DEM's projected coordinate system, open an edit
' session on the line class, then walk the cursor, identifying raster values at points on each
' line and storing the results. The first routine also writes two Z-aware sample points per line
' into the Slp1085Point class and runs the AssignHydroID tool on it afterwards. Failures come back
' through exMessage and the string codes "20003" (setup) and "20000" (cancel).
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework

Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Class ArcHydroOp
    ''' <summary>
    ''' Fills LENGTHMI, SLP, SLP1085, SLPFM, SLP1085FM, ELEVUP, ELEVDS, ELEV10 and ELEV85 for each
    ''' selected LongestFlowPath feature. Returns "20003" when a layer, selection or unit check
    ''' fails and "20000" on cancel. The success path and the exception path have no Return, so they
    ''' yield Nothing; on an exception exMessage holds the exception text.
    ''' </summary>
    Public Shared Function ComputeFlowPathParametersfrom2DLine(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel,
                                                        ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim GPUtilities As IGPUtilities2 = Nothing
        Dim pStepPro As IStepProgressor = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Try
            GPUtilities = New GPUtilitiesClass()

            'convert the demz to meters.
            Dim demzFactor As Double = 1.0
            ' demFactor becomes the DEM's meters per XY unit. demzFactor becomes the Z unit's
            ' meters divided by demFactor, so sampled elevations are expressed in the XY unit.
            Dim demFactor As Double = 1.0

            Dim rawDEMApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim rawDEMRasterLayer As IRasterLayer = rawDEMApLayer.pLayer
            'Set the right raster.
            Dim inputDEMRaster As IGeoDataset = rawDEMRasterLayer.Raster

            Dim resultLFPApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim resultLFPLayer As IFeatureLayer = resultLFPApLayer.pLayer
            Dim pResultLFPFC = resultLFPLayer.FeatureClass

            ' Field indexes must be refreshed against the live feature class before any .index
            ' below is used to write values.
            resultLFPApLayer.Fields.UpdateFieldsIndex(pResultLFPFC)
            Dim drainIdApFld = resultLFPApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim lengthMIApFld = resultLFPApLayer.Fields.GetApFieldByTagName("LENGTHMI")
            Dim slp1085FMApFld = resultLFPApLayer.Fields.GetApFieldByTagName("SLP1085FM")
            Dim slpFMApFld = resultLFPApLayer.Fields.GetApFieldByTagName("SLPFM")
            Dim slp1085ApFld = resultLFPApLayer.Fields.GetApFieldByTagName("SLP1085")
            Dim slpApFld = resultLFPApLayer.Fields.GetApFieldByTagName("SLP")
            Dim elevUpApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEVUP")
            Dim elevDsApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEVDS")
            Dim elev10ApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEV10")
            Dim elev85ApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEV85")

            Dim slp1085PointApLayer = apLayers.GetApLayerByTagName("Slp1085Point")
            ' The point layer is checked before the selection is read, so a missing target stops
            ' the run before any edits start.
            If (slp1085PointApLayer.pLayer Is Nothing) Then
                exMessage = "Could not create the Slp1085Point feature class in the target dataset."
                Return CStr(20003)
            End If

            Dim pSlp1085PointFC As IFeatureClass = CType(slp1085PointApLayer.pLayer, IFeatureLayer).FeatureClass
            slp1085PointApLayer.Fields.UpdateFieldsIndex(pSlp1085PointFC)
            Dim nameApFld = slp1085PointApLayer.Fields.GetApFieldByTagName("NAME")
            Dim slp1085PointApFld = slp1085PointApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim elevApFld = slp1085PointApLayer.Fields.GetApFieldByTagName("ELEV")
            Dim lineIdApFld = slp1085PointApLayer.Fields.GetApFieldByTagName("LineID")

            Dim lTotalCount As Long = 0
            Dim pSelSet As ISelectionSet
            ' Besides the cursor, the helper supplies lTotalCount, which later sizes the
            ' progressor. Any non-empty return string is treated as failure.
            If GDBHelper.GetLayerSelection(resultLFPLayer, pFCursor, lTotalCount, exMessage, pSelSet, False) <> "" Then
                exMessage = "Could not get the selection set for " & resultLFPApLayer.Name & ",Operation cancelled!"
                Return CStr(20003)
            End If

            Dim hasSRS = True
            Dim sr As ISpatialReference = inputDEMRaster.SpatialReference
            ' A null reference also fails the TypeOf test below, so that case ends in the Else
            ' branch, whose message replaces this one and returns "20003".
            If sr Is Nothing Then
                hasSRS = False
                exMessage = "Please specify the spatial reference for the Dataset and try again!"
            End If
            If TypeOf (sr) Is IProjectedCoordinateSystem Then
                Dim projCS As IProjectedCoordinateSystem = CType(sr, IProjectedCoordinateSystem)
                Dim lu As ILinearUnit = projCS.CoordinateUnit
                If lu Is Nothing Then
                    exMessage = "Spatial reference does not have linear unit."
                    Return CStr(20003)
                End If
                ' Example: a DEM in feet gives demFactor 0.3048.
                demFactor = lu.MetersPerUnit

                lu = projCS.ZCoordinateUnit
                If lu Is Nothing Then
                    exMessage = "Z-unit is not defined for input raster " & rawDEMApLayer.AliasName & "."
                    exMessage &= vbCrLf & "The tool used the linear unit as Z-unit."
                    demzFactor = 1.0
                Else
                    If hasSRS = False Then 'Already give specific error message
                        exMessage = "Z-unit is not defined for input raster " & rawDEMApLayer.AliasName & "."
                    End If
                    ' Example: XY in feet (0.3048) and Z in meters (1.0) give demzFactor 1/0.3048
                    ' ≈ 3.2808, so a raster value of 100 is stored as about 328.08. When the Z
                    ' unit is missing, the factor stays 1.0 and values are used as read.
                    demzFactor = CType(lu.MetersPerUnit / demFactor, System.Double)
                End If
            Else
                exMessage = "Please specify the spatial reference for the Map or Datasets and try again!"
                Return CStr(20003)
            End If

            'Stepprogressor
            Try
                ' The assignment casts the cancel tracker to a step progressor. If it does not
                ' support that interface, the exception is swallowed and pStepPro stays Nothing,
                ' so progress is simply not shown.
                If trackcancel IsNot Nothing Then
                    pStepPro = trackcancel
                End If
            Catch ex As Exception
            End Try
            If pStepPro IsNot Nothing Then
                pStepPro.Show()
                ' Range, message and step are configured only when more than one feature is
                ' selected. The loop steps the bar once per feature under the same condition.
                If lTotalCount > 1 Then
                    pStepPro.MaxRange = lTotalCount * 2
                    pStepPro.MinRange = 0
                    pStepPro.Message = "Computing flow path parameters."
                    pStepPro.StepValue = 1
                    pStepPro.Position = 0
                End If
            End If

            ' All attribute writes to the line class happen inside this session. Every exit after
            ' this point closes it: True on cancel and exception, False after the loop completes.
            GPUtilities.SetupEditSession(CType(pResultLFPFC, IClass))
            Dim pFeature As IFeature = pFCursor.NextFeature()
            Dim pCount As Long = 0

            Dim identify As IIdentify = rawDEMRasterLayer

            Dim hydroIdIndex As Integer = -1
            Dim i_hydroid As Integer

            ' HYDROID is optional. When the field is absent, i_hydroid is never assigned in the
            ' loop.
            hydroIdIndex = pFCursor.FindField("HYDROID")

            While pFeature IsNot Nothing
                pCount += 1
                If hydroIdIndex >= 0 Then
                    Try
                        ' A null or non-numeric HYDROID throws on conversion and is recorded as
                        ' -2. That value then goes to LineID on the points.
                        i_hydroid = CType(pFeature.Value(hydroIdIndex), System.Int32)
                    Catch ex As Exception
                        i_hydroid = -2
                    End Try
                End If

                ' The cancel check runs before any edits to the current feature, so a cancelled
                ' feature is left untouched.
                If trackcancel.Continue() = False Then
                    GPUtilities.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    Return CStr(20000)
                End If
                Dim pPnt1 As IPoint = New ESRI.ArcGIS.Geometry.PointClass
                Dim pPnt8585 As IPoint = New ESRI.ArcGIS.Geometry.PointClass

                ' Features whose shape is Nothing are skipped without writing attributes, but the
                ' cursor and progressor still advance.
                Dim pPLine As ICurve = pFeature.ShapeCopy
                If pPLine IsNot Nothing Then
                    ' With asRatio True, 0.9 and 0.15 are fractions of the curve length measured
                    ' from FromPoint. For a 2000-unit line, pPnt1 lies 1800 units along the line
                    ' and pPnt8585 lies 300 units along it.
                    pPLine.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 0.9, True, pPnt1)
                    pPLine.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 0.15, True, pPnt8585)

                    Dim fpnt2d As IPoint = pPLine.FromPoint
                    Dim tpnt2d As IPoint = pPLine.ToPoint

                    Dim elevXYPnt1 As Double = 0
                    Dim elevXYPnt2 As Double = 0
                    Dim elevXYFPnt2d As Double = 0
                    Dim elevXYTPnt2d As Double = 0

                    ' Each of the four lookups takes the first identify result and parses its
                    ' MapTip. A null array or a "NoData" tip leaves the elevation at 0, and that 0
                    ' is then written and used in the slopes.
                    Dim pArray As IArray = identify.Identify(pPnt1)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYPnt1 = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYPnt1 = elevXYPnt1 * demzFactor
                        End If
                    End If
                    pArray = identify.Identify(pPnt8585)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYPnt2 = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYPnt2 = elevXYPnt2 * demzFactor
                        End If
                    End If
                    pArray = identify.Identify(fpnt2d)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYFPnt2d = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYFPnt2d = elevXYFPnt2d * demzFactor
                        End If
                    End If
                    pArray = identify.Identify(tpnt2d)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYTPnt2d = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYTPnt2d = elevXYTPnt2d * demzFactor
                        End If
                    End If

                    Dim lenghtM As Double = pPLine.Length
                    ' Converts the curve length from DEM XY units to meters via demFactor, then
                    ' divides by the constant. Example: 5000 feet × 0.3048 = 1524 m, giving about
                    ' 0.947.
                    Dim lenghtMI As Double = lenghtM * demFactor / 1609.265467845169
                    ' Overall slope is the upstream (FromPoint) elevation minus the downstream
                    ' (ToPoint) elevation over the full curve length. Example: 160 and 100 over
                    ' 2000 gives 0.03.
                    Dim slp As Double = (elevXYFPnt2d - elevXYTPnt2d) / lenghtM
                    ' The two sample points are 0.9 − 0.15 = 0.75 of the length apart. Example:
                    ' 150 at the 0.15 point and 120 at the 0.9 point on a 2000-unit line give 30 /
                    ' 1500 = 0.02.
                    Dim slp8585 As Double = (elevXYPnt2 - elevXYPnt1) / (lenghtM * 0.75)
                    ' The FM fields are the unitless slopes scaled by 5280. For example, 0.02
                    ' becomes 105.6 and 0.03 becomes 158.4.
                    Dim slp8585FM As Double = slp8585 * 5280.0
                    Dim slpFM As Double = slp * 5280.0

                    pFeature.Value(lengthMIApFld.index) = lenghtMI
                    pFeature.Value(slp1085FMApFld.index) = slp8585FM
                    pFeature.Value(slpFMApFld.index) = slpFM
                    pFeature.Value(slp1085ApFld.index) = slp8585
                    pFeature.Value(slpApFld.index) = slp
                    pFeature.Value(elevUpApFld.index) = elevXYFPnt2d
                    pFeature.Value(elevDsApFld.index) = elevXYTPnt2d
                    pFeature.Value(elev10ApFld.index) = elevXYPnt1
                    pFeature.Value(elev85ApFld.index) = elevXYPnt2
                    ' Line attributes are stored before the point class is touched, so an
                    ' exception in the point edits below still leaves this feature's values
                    ' written before the session is closed.
                    pFeature.Store()

                    Dim iDrianId As Long = pResultLFPFC.Fields.FindField("DRAINID")
                    ' Old sample points for this DRAINID are removed first, so rerunning the tool
                    ' replaces a line's pair instead of duplicating it. The delete is skipped when
                    ' the field is missing or the line's DRAINID is null.
                    If iDrianId <> -1 AndAlso IsDBNull(pFeature.Value(drainIdApFld.index)) = False Then
                        Dim pFilter As IQueryFilter = New QueryFilter()
                        ' The value is concatenated unquoted, so the clause is built as a numeric
                        ' comparison.
                        pFilter.WhereClause = slp1085PointApFld.Name & " = " & pFeature.Value(drainIdApFld.index)
                        ApConfigWork.pApProgMgr.pUtils.Try2RemoveRecords(pSlp1085PointFC, pFilter)
                    End If

                    ' The points must be Z-aware before Z is set, because the stored geometry
                    ' carries the sampled elevation as Z as well as in the ELEV field.
                    CType(pPnt1, IZAware).ZAware = True
                    pPnt1.Z = elevXYPnt1
                    Dim pNewFeature As IFeature = pSlp1085PointFC.CreateFeature
                    pNewFeature.Shape = pPnt1
                    If iDrianId <> -1 Then
                        pNewFeature.Value(slp1085PointApFld.index) = pFeature.Value(drainIdApFld.index)
                    End If
                    If Not lineIdApFld Is Nothing AndAlso lineIdApFld.index >= 0 Then
                        ' LineID links each point back to its line's HYDROID, or to -2 when that
                        ' value could not be read.
                        pNewFeature.Value(lineIdApFld.index) = i_hydroid
                    End If

                    ' "10PNT" marks the sample taken at ratio 0.9 along the line, and "85PNT"
                    ' marks the one at 0.15. Each line yields exactly this pair.
                    pNewFeature.Value(nameApFld.index) = "10PNT"
                    pNewFeature.Value(elevApFld.index) = elevXYPnt1
                    pNewFeature.Store()

                    CType(pPnt8585, IZAware).ZAware = True
                    pPnt8585.Z = elevXYPnt2
                    pNewFeature = pSlp1085PointFC.CreateFeature
                    pNewFeature.Shape = pPnt8585
                    If iDrianId <> -1 Then
                        pNewFeature.Value(slp1085PointApFld.index) = pFeature.Value(drainIdApFld.index)
                    End If
                    If Not lineIdApFld Is Nothing AndAlso lineIdApFld.index >= 0 Then
                        pNewFeature.Value(lineIdApFld.index) = i_hydroid
                    End If

                    pNewFeature.Value(nameApFld.index) = "85PNT"
                    pNewFeature.Value(elevApFld.index) = elevXYPnt2
                    pNewFeature.Store()
                End If

                pFeature = pFCursor.NextFeature
                If Not pStepPro Is Nothing Then
                    If lTotalCount > 1 Then
                        pStepPro.Step()
                        pStepPro.Message = "Computing flow path parameters " & pCount
                    End If
                End If
            End While

            ' The edit session is closed before the geoprocessing tool runs, so the tool works on
            ' committed point features.
            GPUtilities.CleanupEditSession(False)
            Dim gp As New GeoProcessorClass
            Dim value As IVariantArray = New VarArray
            value.Add(slp1085PointApLayer.FullDataPathFC)
            value.Add("")
            ' Runs AssignHydroID on the point feature class by its full path, with an empty second
            ' argument. This assigns identifiers to the points created above.
            CType(gp, IGeoProcessor).Execute("AssignHydroID_archydro", value, trackcancel)
        Catch ex As Exception
            ' GPUtilities is assigned on the first line of the Try. An exception there would reach
            ' this call with GPUtilities still Nothing.
            GPUtilities.CleanupEditSession(True)

            exMessage = ex.Message
        Finally
            If Not pStepPro Is Nothing Then pStepPro.Hide()
            If Not pFCursor Is Nothing Then
                ' Releases the COM cursor explicitly instead of waiting for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' A reduced variant of the routine above. The line and DEM layers are picked by the tag-name
    ''' parameters, only SLP, ELEVUP and ELEVDS are written, and no sample points are produced. Unit
    ''' handling, edit-session handling and the return codes are the same as above.
    ''' </summary>
    Public Shared Function ComputeLineElevandSlopefrom2DLine(ByVal apLayers As ApLayers, Optional ByVal LFPTagname As String = "LongestFlowPath",
                                                        Optional ByVal DEMTagname As String = "RawDEM", Optional ByVal debug As Integer = 0,
                                           Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing,
                                           Optional ByRef exMessage As String = "") As String
        Dim GPUtilities As IGPUtilities2 = Nothing
        Dim pStepPro As IStepProgressor = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Try
            GPUtilities = New GPUtilitiesClass()

            'convert the demz to meters.
            Dim demzFactor As Double = 1.0
            Dim demFactor As Double = 1.0

            ' The tag defaults match the names the first routine uses, so a call with defaults
            ' reads the same two layers.
            Dim rawDEMApLayer = apLayers.GetApLayerByTagName(DEMTagname)
            Dim rawDEMRasterLayer As IRasterLayer = rawDEMApLayer.pLayer
            'Set the right raster.
            Dim inputDEMRaster As IGeoDataset = rawDEMRasterLayer.Raster

            Dim resultLFPApLayer = apLayers.GetApLayerByTagName(LFPTagname)
            Dim resultLFPLayer As IFeatureLayer = resultLFPApLayer.pLayer
            Dim pResultLFPFC = resultLFPLayer.FeatureClass

            resultLFPApLayer.Fields.UpdateFieldsIndex(pResultLFPFC)
            Dim drainIdApFld = resultLFPApLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim slpApFld = resultLFPApLayer.Fields.GetApFieldByTagName("SLP")
            Dim elevUpApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEVUP")
            Dim elevDsApFld = resultLFPApLayer.Fields.GetApFieldByTagName("ELEVDS")

            Dim lTotalCount As Long = 0
            Dim pSelSet As ISelectionSet
            ' Fails with "20003" when the helper reports an error. The count it returns drives the
            ' progressor the same way as above.
            If GDBHelper.GetLayerSelection(resultLFPLayer, pFCursor, lTotalCount, exMessage, pSelSet, False) <> "" Then
                exMessage = "Could not get the selection set for " & resultLFPApLayer.Name & ",Operation cancelled!"
                Return CStr(20003)
            End If

            Dim hasSRS = True
            Dim sr As ISpatialReference = inputDEMRaster.SpatialReference
            If sr Is Nothing Then
                hasSRS = False
                exMessage = "Please specify the spatial reference for the Dataset and try again!"
            End If
            If TypeOf (sr) Is IProjectedCoordinateSystem Then
                Dim projCS As IProjectedCoordinateSystem = CType(sr, IProjectedCoordinateSystem)
                Dim lu As ILinearUnit = projCS.CoordinateUnit
                If lu Is Nothing Then
                    exMessage = "Spatial reference does not have linear unit."
                    Return CStr(20003)
                End If
                demFactor = lu.MetersPerUnit

                lu = projCS.ZCoordinateUnit
                If lu Is Nothing Then
                    exMessage = "Z-unit is not defined for input raster " & rawDEMApLayer.AliasName & "."
                    exMessage &= vbCrLf & "The tool used the linear unit as Z-unit."
                    demzFactor = 1.0
                Else
                    If hasSRS = False Then 'Already give specific error message
                        exMessage = "Z-unit is not defined for input raster " & rawDEMApLayer.AliasName & "."
                    End If
                    ' Elevations are converted into XY units as above, so the slope computed below
                    ' is unitless when the line and the DEM share units.
                    demzFactor = CType(lu.MetersPerUnit / demFactor, System.Double)
                End If
            Else
                exMessage = "Please specify the spatial reference for the Map or Datasets and try again!"
                Return CStr(20003)
            End If

            'Stepprogressor
            Try
                ' trackcancel is optional here. It may be Nothing, in which case both progress
                ' reporting and cancellation are skipped.
                If trackcancel IsNot Nothing Then
                    pStepPro = trackcancel
                End If
            Catch ex As Exception
            End Try
            If pStepPro IsNot Nothing Then
                pStepPro.Show()
                If lTotalCount > 1 Then
                    pStepPro.MaxRange = lTotalCount * 2
                    pStepPro.MinRange = 0
                    pStepPro.Message = "Computing flow path parameters."
                    pStepPro.StepValue = 1
                    pStepPro.Position = 0
                End If
            End If

            GPUtilities.SetupEditSession(CType(pResultLFPFC, IClass))
            Dim pFeature As IFeature = pFCursor.NextFeature()
            Dim pCount As Long = 0

            Dim identify As IIdentify = rawDEMRasterLayer

            While pFeature IsNot Nothing
                pCount += 1

                ' Unlike the first routine, this check tolerates a missing cancel tracker and
                ' simply keeps processing.
                If Not trackcancel Is Nothing AndAlso trackcancel.Continue() = False Then
                    GPUtilities.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    Return CStr(20000)
                End If

                Dim pLFPoint As ICurve = pFeature.ShapeCopy
                If pLFPoint IsNot Nothing Then
                    Dim fpnt2d As IPoint = pLFPoint.FromPoint
                    Dim tpnt2d As IPoint = pLFPoint.ToPoint

                    Dim elevXYFPnt2d As Double = 0
                    Dim elevXYTPnt2d As Double = 0

                    ' Only the two endpoints are sampled. A "NoData" tip or a null result again
                    ' leaves that elevation at 0.
                    Dim pArray As IArray = identify.Identify(fpnt2d)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYFPnt2d = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYFPnt2d = elevXYFPnt2d * demzFactor
                        End If
                    End If
                    pArray = identify.Identify(tpnt2d)
                    If Not pArray Is Nothing Then
                        Dim pRasterIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If pRasterIdentifyObj.MapTip <> "NoData" Then
                            elevXYTPnt2d = CDbl(pRasterIdentifyObj.MapTip)
                            elevXYTPnt2d = elevXYTPnt2d * demzFactor
                        End If
                    End If

                    Dim lenghtM As Double = pLFPoint.Length

                    ' Example: endpoint elevations of 80 and 50 on a 1500-unit line give (80 − 50)
                    ' / 1500 = 0.02, stored in SLP alongside both endpoint elevations.
                    Dim slp As Double = (elevXYFPnt2d - elevXYTPnt2d) / lenghtM

                    pFeature.Value(slpApFld.index) = slp
                    pFeature.Value(elevUpApFld.index) = elevXYFPnt2d
                    pFeature.Value(elevDsApFld.index) = elevXYTPnt2d
                    pFeature.Store()
                End If

                pFeature = pFCursor.NextFeature
                If Not pStepPro Is Nothing Then
                    If lTotalCount > 1 Then
                        pStepPro.Step()
                        pStepPro.Message = "Computing flow path parameters " & pCount
                    End If
                End If
            End While

            ' Closes the session with False after every selected feature has been processed.
            ' Cancel and exception paths pass True instead.
            GPUtilities.CleanupEditSession(False)
        Catch ex As Exception
            GPUtilities.CleanupEditSession(True)

            exMessage = ex.Message
        Finally
            If Not pStepPro Is Nothing Then pStepPro.Hide()
            ' The Finally block runs on every exit, including the early "20000" return inside the
            ' loop, so the cursor is always released.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function
End Class
