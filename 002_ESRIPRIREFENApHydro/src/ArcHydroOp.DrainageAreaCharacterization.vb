' Builds an elevation–area–volume table for drainage-area polygons by slicing a DEM surface at
' successive elevations and storing one row per slice level. DrainageAreaCharacterization
' validates the layers, HydroIDs and slice settings, then walks the drainage areas (only the
' selected ones when a selection exists). For each area it fills the min/max elevation fields,
' clips the raster to the polygon, optionally with the exclusion area applied, and steps an
' elevation from bottom to top. At each level, GetAreaAndVolume counts the DEM cells at or below
' that level and derives cumulative area and volume. Rows are written inside an edit session that
' is closed and reopened after each feature, and the ISDONE field marks each area as done or
' failed.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing

Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Partial Public Class ArcHydroOp

#Region "Drainage Area Characterization"
    ''' <summary>
    ''' Returns a summary string on success. Early validation failures and cancellation return the
    ''' same text they place in exMessage. An exception returns "" and puts the exception text in
    ''' exMessage. A non-zero sliceCount selects slicing by count, otherwise sliceIncrement is used.
    ''' A positive extrusion adds one extra slice above the top elevation. When overwrite is set,
    ''' existing table rows for the processed areas are deleted first; otherwise areas that already
    ''' have rows are skipped.
    ''' </summary>
    Public Shared Function DrainageAreaCharacterization(ByVal apLayers As ApLayers, _
                                 ByVal debug As Integer, _
                                 ByRef trackcancel As ITrackCancel, _
                                 ByRef messages As IGPMessages, _
                                 ByRef exMessage As String, _
                                 Optional ByVal sliceCount As Double = 0, _
                                 Optional ByVal sliceIncrement As Double = 0, _
                                 Optional ByVal extrusion As Double = 0, _
                                 Optional ByVal overwrite As Boolean = False) As String

        ' Holds the success summary. It stays "" on every path that does not reach the end of the
        ' loop.
        Dim s As String = ""

        Dim gpUtilitiesEdit As IGPUtilities2 = Nothing
        Dim pFeatCur As IFeatureCursor
        Dim pDrainEAVCur As ESRI.ArcGIS.Geodatabase.ICursor

        Try
            gpUtilitiesEdit = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            'flags
            Dim errorCode As Integer = 0, notProcessCode As Integer = 0

            Dim minZ2 As Double
            Dim maxZ2 As Double, deltaz As Double, ZUnitFactor As Double
            Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter
            Dim i As Integer
            Dim isZFactorZero As Boolean
            Dim pRasterClip As IGeoDataset

            ' The EAV table, the drainage-area layer and the DEM are looked up by tag. The
            ' exclusion area is the only layer treated as optional.
            Dim apEAV As ApLayer = apLayers.GetApLayerByTagName("DrainEAV")
            Dim pEAVTable As ESRI.ArcGIS.Geodatabase.ITable = apEAV.pTable
            Dim apdrainarea As ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            Dim pDrainAreaLayer As ESRI.ArcGIS.Carto.IFeatureLayer = CType(apdrainarea.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pDrainAreaClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pDrainAreaLayer.FeatureClass

            ' Stops before any edit session is opened when the class has no features at all, even
            ' if a selection exists.
            If pDrainAreaClass.FeatureCount(Nothing) = 0 Then
                exMessage = "No features found in drainage area layer."
                Return exMessage
            End If

            Dim apExclusionArea As ApLayer = apLayers.GetApLayerByTagName("ExclusionArea")
            Dim pExclusionAreaLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pExclusionAreaClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim Exclusion As Boolean = False

            ' Exclusion ends up True only when the exclusion tag resolves to a layer. The second
            ' test below repeats that decision from the layer variable alone.
            If Not apExclusionArea Is Nothing Then
                pExclusionAreaLayer = CType(apExclusionArea.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)

                If Not pExclusionAreaLayer Is Nothing Then
                    pExclusionAreaClass = pExclusionAreaLayer.FeatureClass
                    Exclusion = True
                End If
            End If

            If pExclusionAreaLayer Is Nothing Then
                Exclusion = False
            Else
                Exclusion = True
                pExclusionAreaClass = pExclusionAreaLayer.FeatureClass
            End If

            Dim hydroIDField As ApField = apdrainarea.Fields.GetApFieldByTagName("HYDROID")

            Dim hydroID2 As Integer = pDrainAreaClass.FindField(hydroIDField.Name)
            ' A result of -99 is reported as invalid HydroIDs, and any other non-zero value is
            ' reported as the OID of a feature with a null HydroID. Processing continues only on
            ' 0.
            Dim checkValue As Long = GDBHelper.CheckHydroID(pDrainAreaClass, hydroID2)
            If checkValue <> 0 Then
                If checkValue = -99 Then
                    exMessage = "HydroID for drainage area features are invalid."
                Else
                    exMessage = "HydroID for drainage area feature OID " & checkValue & " is null."
                End If
                Return exMessage
            End If

            '*************************************************************************
            ' Check on Slice Count and Slice Increment
            '*************************************************************************
            Dim byCount As Boolean = False
            ' A non-zero count always wins, even when an increment is also given. With a zero
            ' count, a zero increment is rejected because neither mode could step the elevation.
            If (sliceCount = 0) Then
                byCount = False
                If (sliceIncrement = 0) Then
                    exMessage = "Both slice count and slice increment can not be zero!"
                    Return exMessage
                End If
            Else
                byCount = True
            End If

            '*************************************************************************
            ' Prepare raster DEM surface
            '*************************************************************************
            Dim pRasterLayer As IRasterLayer
            Dim pRaster As IRaster
            Dim pSurface As ISurface

            ' The first band of the DEM becomes the 3D surface that is handed to the min/max
            ' elevation helpers together with the raster itself.
            pRasterLayer = CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer)
            pRaster = pRasterLayer.Raster  'input raster

            pRaster = pRasterLayer.Raster
            Dim pRasterBand As IRasterBandCollection
            Dim pSurf As New ESRI.ArcGIS.Analyst3D.RasterSurface
            pRasterBand = pRaster
            pSurf.RasterBand = pRasterBand.Item(0)
            pSurface = pSurf

            ZUnitFactor = 1.0
            ' The factor converts between the elevation units stored in the attribute fields and
            ' the raster's own z units. Divisions by it below move feature-unit values into raster
            ' units.
            ZUnitFactor = GDBHelper.ReturnZUnitFactorGP(pRaster, messages, exMessage)
            Dim extrusionValue As Double
            ' The extrusion is given in feature units. For example, an extrusion of 3 with a
            ' factor of 0.3048 becomes about 9.84 raster z units, and that value is added to maxZ2
            ' for the extra top slice.
            extrusionValue = extrusion / ZUnitFactor

            '*************************************************************************
            ' Prepare all index for fields
            '*************************************************************************
            Dim areaIDField As ApField = apdrainarea.Fields.GetApFieldByTagName("HYDROID")

            Dim areaMaxElevField As ApField = apdrainarea.Fields.GetApFieldByTagName("MAXELEV")
            Dim areaMinElevField As ApField = apdrainarea.Fields.GetApFieldByTagName("MINELEV")
            Dim isDoneField As ApField = apdrainarea.Fields.GetApFieldByTagName("ISDONE")

            Dim sliceFeatureIDField As ApField = apEAV.Fields.GetApFieldByTagName("FEATUREID")
            Dim sliceBottomElevField As ApField = apEAV.Fields.GetApFieldByTagName("SLCELEV")
            Dim sliceTopElevField As ApField = apEAV.Fields.GetApFieldByTagName("TOPELEV")
            Dim sliceTopElevField2 As ApField = apEAV.Fields.GetApFieldByTagName("BOTTOMELEV")
            Dim sliceCumVolField As ApField = apEAV.Fields.GetApFieldByTagName("CUMVOLUME")
            Dim sliceCumAreaField As ApField = apEAV.Fields.GetApFieldByTagName("CUMAREA")

            ' Field indexes are resolved once by the names held in the ApField definitions. The
            ' same indexes are reused for every feature and every row created in the loop.
            Dim areaID As Integer = pDrainAreaClass.FindField(areaIDField.Name)
            Dim areaMaxElev As Integer = pDrainAreaClass.FindField(areaMaxElevField.Name)
            Dim areaMinElev As Integer = pDrainAreaClass.FindField(areaMinElevField.Name)
            Dim isDoneFlag As Integer = pDrainAreaClass.FindField(isDoneField.Name)
            Dim sliceFeatureIDIndex As Integer = pEAVTable.FindField(sliceFeatureIDField.Name)
            Dim sliceBottomElevIndex As Integer = pEAVTable.FindField(sliceBottomElevField.Name)
            Dim sliceTopElevIndex As Integer = pEAVTable.FindField(sliceTopElevField.Name)
            Dim sliceTopElev2Index As Integer = pEAVTable.FindField(sliceTopElevField2.Name)
            Dim sliceCumVolIndex As Integer = pEAVTable.FindField(sliceCumVolField.Name)
            Dim sliceCumAreaIndex As Integer = pEAVTable.FindField(sliceCumAreaField.Name)

            '*************************************************************************
            ' Prepare drainage Area feature class and cursor
            '*************************************************************************
            Dim numFeatures As Long
            Dim pDrainSel As ISelectionSet

            ' A non-empty layer selection restricts all later work, including the overwrite
            ' delete, to the selected features.
            pDrainSel = CType(pDrainAreaLayer, IFeatureSelection).SelectionSet

            If pDrainSel.Count > 0 Then  ' selected features only
                pDrainSel.Refresh()
                pDrainSel.Search(Nothing, False, pFeatCur)
                numFeatures = pDrainSel.Count
            Else
                pFeatCur = pDrainAreaClass.Search(Nothing, False)
                numFeatures = pDrainAreaClass.FeatureCount(Nothing)
            End If

            '*************************************************************************
            ' Prepare step progresser
            '*************************************************************************
            Dim pStepProgressor As IStepProgressor

            ' The progressor is taken from the cancel tracker only when that object also supports
            ' step progress. A failed cast is swallowed, so progress display is optional.
            If Not trackcancel Is Nothing Then
                Try
                    pStepProgressor = trackcancel
                Catch
                End Try
            End If

            If Not pStepProgressor Is Nothing Then
                pStepProgressor.MinRange = 0
                ' The range allows two steps per feature, while the loop below advances one step
                ' per visited feature.
                pStepProgressor.MaxRange = numFeatures * 2  'calculate min/max and interpolate faces
                pStepProgressor.StepValue = 1

                'initialize the cancel and progress bar
                pStepProgressor.Message = "Calculating Elevation Range for Drainage Area... "
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Calculating Elevation Range for Drainage Area...")
            End If

            'Enable Edit Operation
            gpUtilitiesEdit.SetupEditSession(CType(pDrainAreaClass, ESRI.ArcGIS.Geodatabase.IClass))

            '*************************************************************************
            ' Delete existing data
            '*************************************************************************
            Dim pFeature As IFeature
            Dim featureIDList As String = ""
            ' The first cursor pass only collects HydroIDs. For example, areas 12 and 15 give the
            ' list "(12,15)", which is used in an IN clause to delete their old table rows in one
            ' call.
            If overwrite = True Then
                pFeature = pFeatCur.NextFeature
                While Not pFeature Is Nothing
                    If featureIDList = "" Then
                        featureIDList = "(" & pFeature.Value(areaID)
                    Else
                        featureIDList &= "," & pFeature.Value(areaID)
                    End If

                    pFeature = pFeatCur.NextFeature
                End While
                ' The cursor was consumed by the ID pass, so after the delete a fresh cursor is
                ' opened over the same selection or the whole class for the processing loop.
                featureIDList &= ")"
                pFeatCur = Nothing

                qf = New QueryFilterClass
                qf.WhereClause = sliceFeatureIDField.Name & " in " & featureIDList
                Try
                    ' A failed delete stops processing.
                    pEAVTable.DeleteSearchedRows(qf)
                Catch ex As Exception
                    Throw
                End Try

                If pDrainSel.Count > 0 Then  ' selected features only
                    pDrainSel.Search(Nothing, False, pFeatCur)
                    numFeatures = pDrainSel.Count
                Else
                    pFeatCur = pDrainAreaClass.Search(Nothing, False)
                    numFeatures = pDrainAreaClass.FeatureCount(Nothing)
                End If

            End If

            '*************************************************************************
            ' Loop through drainage area
            '*************************************************************************
            Dim m_dSliceArea As Double
            Dim m_dSliceVolume As Double
            ' numFeatures is reused as the count of features actually visited, so the final
            ' summary reflects this loop rather than the class or selection size.
            numFeatures = 0

            pFeature = pFeatCur.NextFeature()
            ' Cancellation is checked once per feature before any work. The open edit session is
            ' closed first so that rows already stored for earlier features are not discarded.
            Do Until pFeature Is Nothing
                ' continue only if it's not cancelled
                If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                    gpUtilitiesEdit.CleanupEditSession(False)
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If

                ' Every visited feature counts here, including skipped and failed ones. Successes
                ' are derived at the end as visited minus failed minus skipped.
                numFeatures = numFeatures + 1

                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Calculating Elevation-Volume data for drainage area (OID = " & pFeature.OID & "), now processing " & numFeatures & " ... Hit Esc to Cancel"
                End If

                'check that the area ID has a valid value
                If IsDBNull(pFeature.Value(areaID)) Then
                    exMessage = vbCrLf + "HydroID attribute is not defined" + vbCrLf & "for drainage Area OID = " & pFeature.OID
                    Return exMessage
                End If

                '*****************************************************************************
                ' Only process the drainage area if it is not processed before
                '*****************************************************************************
                If overwrite = False Then
                    ' Without overwrite, any existing table row for this HydroID counts the area
                    ' as skipped, and the area's fields and ISDONE flag are left untouched.
                    qf = New QueryFilterClass
                    qf.WhereClause = sliceFeatureIDField.Name & " = " & pFeature.Value(areaID)
                    If pEAVTable.RowCount(qf) > 0 Then
                        notProcessCode = notProcessCode + 1
                        pFeature = pFeatCur.NextFeature()
                        Continue Do
                    End If
                End If

                Dim pDrainAreaGeom As IGeometry
                Dim pG As IGeometry

                ' With an exclusion layer, the feature's shape is intersected against the
                ' exclusion class. The resulting geometry replaces the feature shape both for the
                ' elevation range and for the raster clip.
                If Exclusion Then
                    pG = pFeature.ShapeCopy

                    pDrainAreaGeom = GeometryHelper.GetIntersectedGeometry(pG, pExclusionAreaClass)
                End If

                '*****************************************************************************
                ' Check whether minElev/maxElev field values are valid or not
                '*****************************************************************************
                If Not Exclusion Then
                    ' The helper receives the min/max field indexes, and those fields are read
                    ' back immediately afterwards. It also returns the clipped raster and the
                    ' raster-unit range minZ2..maxZ2 used for slicing.
                    GeometryHelper.GetMinMaxElevation(pFeature, areaMinElev, areaMaxElev, pSurface, Nothing, pRaster, ZUnitFactor, pRasterClip, minZ2, maxZ2)
                Else
                    GeometryHelper.GetMinMaxZExcludeArea(pDrainAreaGeom, pFeature, areaMinElev, areaMaxElev, pSurface, Nothing, pRaster, ZUnitFactor, pRasterClip, minZ2, maxZ2)
                End If

                Dim isNullOrEmpty As Boolean
                ' An area fails when either elevation field is still null, or when the exclusion
                ' intersection leaves an empty geometry. A failed area gets ISDONE = -1 and no
                ' table rows.
                If (Exclusion) Then
                    isNullOrEmpty = IsDBNull(pFeature.Value(areaMinElev)) Or IsDBNull(pFeature.Value(areaMaxElev)) Or pDrainAreaGeom.IsEmpty
                Else
                    isNullOrEmpty = IsDBNull(pFeature.Value(areaMinElev)) Or IsDBNull(pFeature.Value(areaMaxElev))
                End If

                If Not isNullOrEmpty Then
                    '*****************************************************************************
                    ' Interpolate points and create empty slice features
                    '*****************************************************************************
                    Dim bottomElev As Double
                    Dim topElev As Double

                    ' bottomElev and topElev are in field units and drive the stored elevations,
                    ' while minZ2 and maxZ2 are raster units and drive the area/volume threshold.
                    bottomElev = CType(pFeature.Value(areaMinElev), Double)
                    topElev = CType(pFeature.Value(areaMaxElev), Double)

                    Dim m_lNumberOfSlices As Long
                    Dim sliceIncrementFinal As Double

                    '*************************************************************************
                    ' 1. use fixed slice count
                    '*************************************************************************
                    If byCount = True Then
                        ' By count, both ranges are divided evenly. For example, fields 100..110
                        ' with 5 slices give a step of 2 in field units, and the raster step is
                        ' (maxZ2 - minZ2) / 5.
                        m_lNumberOfSlices = sliceCount
                        sliceIncrementFinal = (topElev - bottomElev) / m_lNumberOfSlices
                        deltaz = (maxZ2 - minZ2) / m_lNumberOfSlices
                    Else
                        '*************************************************************************
                        ' 2. use fixed slice increment
                        '*************************************************************************
                        m_lNumberOfSlices = CType((topElev - bottomElev) / sliceIncrement, Long)
                        ' By increment, the slice count is first derived from the field range and
                        ' then recomputed from the raster range. CType to Long rounds to nearest,
                        ' so 100..107 with an increment of 2 gives 3.5, which rounds to 4 slices.
                        sliceIncrementFinal = sliceIncrement

                        ' The raster step is the increment converted to z units, so the count
                        ' follows the raster range rather than the field range.
                        If isZFactorZero = False Then
                            deltaz = (sliceIncrement / ZUnitFactor)
                            m_lNumberOfSlices = CType(((maxZ2 - minZ2) / deltaz), Long)
                        End If
                    End If

                    '*************************************************************************
                    ' Calculate the number of slices
                    '*************************************************************************
                    If extrusion > 0 Then
                        ' A positive extrusion adds one slice beyond the top for the extruded
                        ' level.
                        m_lNumberOfSlices = m_lNumberOfSlices + 1
                    End If

                    Dim num_features_processed As Long
                    ' A flat area, where top equals bottom, has no range to divide. It gets one
                    ' level, or two when extrusion adds the level above.
                    If topElev = bottomElev Then
                        If extrusion > 0 Then
                            num_features_processed = 2   'slice to slice ; top to bottom+DeltaSliceIncrement
                        Else
                            num_features_processed = 1   'top to bottom at one level only
                        End If
                    Else
                        num_features_processed = m_lNumberOfSlices
                    End If

                    '*****************************************************************************
                    ' Determine which clipping region to use and clip raster
                    '*****************************************************************************
                    Dim pClipPolygon As IPolygon

                    ' The clip polygon's envelope sets the analysis extent, snapped to the clipped
                    ' raster, as the new default environment. The raster operators in
                    ' GetAreaAndVolume then work only within that extent.
                    If (Exclusion) Then
                        pClipPolygon = CType(pDrainAreaGeom, IPolygon)
                    Else
                        pClipPolygon = CType(pFeature.Shape, IPolygon)
                    End If

                    Dim pEnv As IEnvelope
                    pEnv = pClipPolygon.Envelope

                    Dim pRasterAnalysis As New RasterAnalysisClass
                    pRasterAnalysis.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pEnv, pRasterClip)
                    pRasterAnalysis.SetAsNewDefaultEnvironment()

                    '*****************************************************************************
                    ' Start interpolating EAV relationship
                    '*****************************************************************************
                    Dim m_dCurrentSliceElev As Double
                    Dim m_dUpperElev As Double
                    Dim m_dLowerElev As Double
                    Dim topElevZValue As Double

                    ' The walk starts at the bottom in both unit systems. m_dLowerElev trails one
                    ' level behind so each row records the span between the previous level and the
                    ' current one.
                    m_dCurrentSliceElev = bottomElev
                    m_dLowerElev = bottomElev
                    topElevZValue = minZ2

                    ' The loop runs num_features_processed + 1 times because index 0 writes the
                    ' zero-height row at the bottom level before any step is taken.
                    For i = 0 To num_features_processed

                        m_dSliceArea = 0
                        m_dSliceVolume = 0

                        ' The area and volume are cumulative for everything at or below
                        ' topElevZValue, so each row's CUMAREA and CUMVOLUME grow as the level
                        ' rises.
                        GetAreaAndVolume(pRasterClip, m_dSliceVolume, m_dSliceArea, topElevZValue, ZUnitFactor, exMessage)

                        Dim currentCumArea As Double
                        Dim currentCumVolume As Double
                        currentCumVolume = m_dSliceVolume
                        currentCumArea = m_dSliceArea

                        '********************************************************************
                        ' Avoid adding records with
                        ' TopElev=BottomElev=bottomElev
                        '********************************************************************
                        If (Not (i = 0 And bottomElev = topElev)) Then

                            ' Each row spans m_dLowerElev to the current level, with the midpoint
                            ' stored in the SLCELEV field. For example, the span 102..104 stores
                            ' 103, and the next row starts at 104.
                            m_dUpperElev = m_dCurrentSliceElev
                            Dim area As Double = currentCumArea
                            Dim vol As Double = currentCumVolume

                            Dim p1Row As ESRI.ArcGIS.Geodatabase.IRow = pEAVTable.CreateRow()
                            p1Row.Value(sliceFeatureIDIndex) = pFeature.Value(areaID)
                            p1Row.Value(sliceTopElev2Index) = m_dLowerElev
                            p1Row.Value(sliceTopElevIndex) = m_dUpperElev
                            p1Row.Value(sliceBottomElevIndex) = (m_dLowerElev + m_dUpperElev) / 2
                            p1Row.Value(sliceCumVolIndex) = vol
                            p1Row.Value(sliceCumAreaIndex) = area
                            p1Row.Store()
                            m_dLowerElev = m_dUpperElev
                        End If

                        '********************************************************************
                        ' 1. Increment the slice elevation
                        ' 2. Increment the top elevation
                        '********************************************************************
                        If extrusion > 0 Then
                            ' With extrusion by increment, the second-to-last step snaps exactly
                            ' to the top and the last step lands at top + extrusion. By count, the
                            ' regular increment already reaches the top, so only the last step is
                            ' special.
                            If ((i = num_features_processed - 2) And (byCount = False)) Then
                                m_dCurrentSliceElev = topElev
                                topElevZValue = maxZ2
                            ElseIf (i = num_features_processed - 1) Then
                                m_dCurrentSliceElev = topElev + extrusion
                                topElevZValue = maxZ2 + extrusionValue
                            Else
                                m_dCurrentSliceElev = m_dCurrentSliceElev + sliceIncrementFinal
                                topElevZValue = topElevZValue + deltaz
                            End If
                        Else
                            ' Without extrusion by increment, the final step jumps to the exact
                            ' top. In the 100..107 example, the levels are 100, 102, 104, 106 and
                            ' then 107, so the rounded count never overshoots or stops short of
                            ' the top.
                            If ((i = num_features_processed - 1) And (byCount = False)) Then
                                m_dCurrentSliceElev = m_dCurrentSliceElev + (topElev - m_dCurrentSliceElev)
                                topElevZValue = topElevZValue + (maxZ2 - topElevZValue)
                            Else
                                m_dCurrentSliceElev = m_dCurrentSliceElev + sliceIncrementFinal
                                topElevZValue = topElevZValue + deltaz
                            End If
                        End If
                    Next
                    '********************************************************************
                    ' Set is_done flag to 1
                    '********************************************************************
                    pFeature.Value(isDoneFlag) = 1
                    ' ISDONE = 1 marks a completed area, including one written with overwrite
                    ' where its old rows were removed first.
                    pFeature.Store()
                Else
                    '********************************************************************
                    ' Set error flag to -1
                    '********************************************************************
                    pFeature.Value(isDoneFlag) = -1
                    ' Failed areas are counted in errorCode and reported as failed in the summary.
                    pFeature.Store()
                    errorCode = errorCode + 1
                End If

                ' Closing and reopening the edit session after every feature keeps each area's
                ' rows and flag in their own session, so a later exception only affects the area
                ' in progress.
                gpUtilitiesEdit.CleanupEditSession(False)

                gpUtilitiesEdit.SetupEditSession(CType(pDrainAreaClass, ESRI.ArcGIS.Geodatabase.IClass))

                '****************************************************************
                ' set next feature
                '****************************************************************
                pFeature = pFeatCur.NextFeature()
            Loop
            gpUtilitiesEdit.CleanupEditSession(False)
            ' The summary is built only after the cursor is exhausted. For example, 10 visited
            ' with 2 skipped and 1 failed reports 7 processed.
            s = "Drainage Area Characterization successfully completed!" + vbCrLf + CType((numFeatures - errorCode - notProcessCode), String) + " drainage area(s) successfully processed, " + CType(notProcessCode, String) + " skipped and " + CType(errorCode, String) + " failed."
        Catch ex As Exception
            ' Any exception closes the current edit session with True and leaves s empty, so
            ' callers must read exMessage for details.
            exMessage = ex.ToString
            If Not gpUtilitiesEdit Is Nothing Then
                gpUtilitiesEdit.CleanupEditSession(True)
            End If
            s = ""
        Finally
            ' The cursor is a COM object and is released explicitly whether the method returns
            ' early, completes or throws.
            If Not pFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If Not pDrainEAVCur Is Nothing Then
                Marshal.ReleaseComObject(pDrainEAVCur)
                pDrainEAVCur = Nothing
            End If
        End Try

        Return s

    End Function

    ''' <summary>
    ''' Computes the cumulative area and volume below a water level in raster z units. A cell counts
    ''' when its elevation is less than or equal to the level. The area is the count of such cells
    ''' times the squared cell size, and the volume is that area times the level minus the mean
    ''' elevation of those cells, scaled by zFactor. Returns True when an attribute table was
    ''' available; exceptions are rethrown after the result is set to False.
    ''' </summary>
    Public Shared Function GetAreaAndVolume( _
         ByVal pRasterClip As IGeoDataset, _
         ByRef m_dSliceVolume As Double, _
            ByRef m_dSliceArea As Double, _
            ByVal dZValinZunits As Double, _
            ByVal zFactor As Double, _
     ByRef exMessage As String) As Boolean

        Dim dArea As Double
        Dim dSliceVolume As Double
        Dim pTable As ITable
        Dim pRow As IRow
        Dim pRowCur As ICursor

        Try

            ' Both outputs are reset first, so a raster without an attribute table reports zero
            ' area and zero volume rather than values from a previous level.
            m_dSliceVolume = 0.0
            m_dSliceArea = 0.0

            Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            ' The helper applies the clipped raster as the analysis environment, so the constant
            ' raster and the logical result share its extent and cell size.
            Dim pRasterAnalysis As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(pRasterClip, exMessage, pWS)

            Dim pRasterMakerOp As IRasterMakerOp = New RasterMakerOpClass()

            Dim pLocalCon As IConditionalOp = New RasterConditionalOpClass()
            Dim pLogicalOp As ILogicalOp = New RasterMathOpsClass()
            Dim pMathOp As IMathOp = New RasterMathOpsClass()

            ' A constant raster at the level lets LessThanEqual compare every DEM cell against it,
            ' giving 1 where the cell is at or below the level and 0 elsewhere.
            Dim pZValueGeoDataset As IGeoDataset = pRasterMakerOp.MakeConstant(dZValinZunits, False)

            'get the slice raster
            Dim pGeoDSSlice As IGeoDataset = pLogicalOp.LessThanEqual(pRasterClip, pZValueGeoDataset)

            'Get the value of area within the zValue Slice
            Dim pRasterBandSlice As IRasterBand = CType(pGeoDSSlice, IRasterBandCollection).Item(0)
            ' Without an attribute table, the cell counts per value cannot be read, so the outputs
            ' stay at zero.
            Dim bHasTable As Boolean
            pRasterBandSlice.HasTable(bHasTable)

            If bHasTable = False Then

                m_dSliceVolume = 0.0
                m_dSliceArea = 0.0
            Else
                Dim dPixelSize As Double
                Dim dPixelArea As Double
                Dim eCellSldType As esriRasterEnvSettingEnum
                ' The cell size comes from the analysis environment set above, and the area of one
                ' cell is its square.
                pRasterAnalysis.GetCellSize(eCellSldType, dPixelSize)
                dPixelArea = dPixelSize * dPixelSize
                pTable = pRasterBandSlice.AttributeTable
                pRowCur = pTable.Search(Nothing, False)
                pRow = pRowCur.NextRow

                Do While Not pRow Is Nothing
                    ' Only the row with Value 1, the cells at or below the level, sets the area.
                    ' For example, 250 cells of 10 by 10 give 25000.
                    If pRow.Value(pTable.FindField("Value")) = 1 Then
                        dArea = pRow.Value(pTable.FindField("Count")) * dPixelArea
                        m_dSliceArea = dArea
                    End If
                    pRow = pRowCur.NextRow
                Loop
                If Not pRowCur Is Nothing Then
                    Marshal.ReleaseComObject(pRowCur)
                    pRowCur = Nothing
                End If

                ' Con keeps the DEM elevation where the slice raster is true and leaves the other
                ' cells without a value, so the band statistics describe only the submerged cells.
                Dim pGeoDSSliceVol As IGeoDataset = pLocalCon.Con(pGeoDSSlice, pRasterClip)

                'Get the Mean elevation value of the slice
                Dim pRasterBandSliceV As IRasterBand = CType(pGeoDSSliceVol, IRasterBandCollection).Item(0)
                Dim dMeanElev As Double
                dMeanElev = pRasterBandSliceV.Statistics.Mean
                ' For example, an area of 25000, a level of 105, a mean of 102 and a zFactor of 1
                ' give 25000 × 3 = 75000. The depth below the level times the area of the cells
                ' equals the summed depth of each cell times its area.
                dSliceVolume = dArea * (dZValinZunits - dMeanElev) * zFactor
                m_dSliceVolume = dSliceVolume
                GetAreaAndVolume = True
            End If
            ' Returns the value assigned to the function name: True after the volume is computed,
            ' otherwise the default False.
            Return GetAreaAndVolume
        Catch ex As Exception
            GetAreaAndVolume = False
            ' The exception is rethrown, so the main routine's handler closes the edit session and
            ' reports the error.
            Throw

        Finally
            If Not pRowCur Is Nothing Then
                Marshal.ReleaseComObject(pRowCur)
                pRowCur = Nothing
            End If

        End Try

    End Function
#End Region

End Class
