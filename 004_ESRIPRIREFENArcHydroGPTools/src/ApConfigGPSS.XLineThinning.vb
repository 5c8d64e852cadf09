' Thins the vertices of 3D polylines while keeping the shape of each line's vertical profile. It
' writes one thinned feature per input line and one table row per original vertex. For each
' selected line, or for every line when nothing is selected, XLineThinning builds a 2D convex hull
' through the geoprocessor and turns the line into a profile of distance along the line against Z.
' It scores each vertex by the profile area it contributes, protects hull contacts, line ends and
' smoothed peaks and valleys, and drops the lowest-scoring vertices until the target count is
' reached. The output feature class and table are emptied first, and geoprocessor settings saved
' at the start are restored in the outer Finally.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApCommonFunctions
Imports ESRI.PRIREFEN.ApFramework.ApCommonErrCodes
Imports ESRI.PRIREFEN.ApFramework.ApErrorCodes
Imports ESRI.PRIREFEN.ApFramework.ApConstants

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP


    ''' <param name="DebugLevel">
    ''' 0 for no debugging, 
    ''' 1 for general intermediate message, 
    ''' 2 or 3 for more detailed messages.
    ''' 5 for Graphic point for Peaks and bottoms.
    ''' 7 for 1,2,4.
    ''' </param>
    Public Shared Function XLineThinning(ByVal pFLXLine3D As IFeatureLayer, _
                                         ByVal pTBLXLine3D As ITable, _
                                         ByVal pFLXLine3DOut As IFeatureLayer, _
                                         ByVal thinningType As ApConfig.LineThinningType, _
                                         ByVal dValue As Double, _
                                         ByRef trackcancel As ITrackCancel, _
                                         ByRef messages As IGPMessages, _
                                         ByRef exMessage As String, _
                                         Optional ByVal DebugLevel As Integer = 0, _
                                         Optional ByVal nChkPoints As Integer = 4, _
                                         Optional ByVal HPeaksChecking As Integer = 1) As Integer
        ' pFCurLines walks the lines to thin and pFCur holds the one-row search for each line's
        ' hull polygon. Both are COM cursors released with ReleaseComObject in the Finally blocks,
        ' so any new exit path must leave them either assigned or Nothing.
        Dim pFCurLines As IFeatureCursor
        Dim pFCur As IFeatureCursor
        Dim pGeoProc As IGeoProcessor
        Dim pGPUtilities As IGPUtilities2
        Dim bAddToMap As Boolean
        Dim bOverwriteOut As Boolean
        Dim strExtentOld As String
        Dim strSnapRasterOld As String
        Dim strZFlagOld As String
        Dim sMsg As String
        Dim pStepProg As IStepProgressor
        Dim itInsert As ICursor
        Dim pPolylineBound As IPolyline
        Dim pPolyCollRot As IPointCollection
        ' dBaseLen is the plan-view chord length from the first to the last vertex. It is only
        ' recomputed when HPeaksChecking is 1, and later code reads it together with
        ' HPeaksChecking to decide whether the rotated copy pPolyCollRot belongs to the current
        ' line.
        Dim dBaseLen As Double
        ' pVPoints gathers the per-vertex scores (VPoint entries in lPoints) and the per-line
        ' totals for the line being processed. It is dropped in the per-line Finally, so each line
        ' starts with a new instance.
        Dim pVPoints As VPoints
        Dim pXLineZ As VPoint
        Dim pPointZP As IPoint
        Dim dAlong As Double
        Dim dFromLine As Double
        Dim bRightSide As Boolean
        Dim pPolyCollNew As IPointCollection
        ' nLastIdx is the index of the final input vertex and nLastPntCount is the target vertex
        ' count. The deletion loop keeps removing candidates only while nLastIdx minus the
        ' deletions so far is at least nLastPntCount.
        Dim nLastIdx As Integer
        Dim nCountXLinesProcessed As Integer
        Dim nLastPntCount As Integer
        Dim pPolygonBP As IPolygon
        Dim pLineFeat As IFeature
        Dim pPolyPoly As IPolygon
        Dim p3DLine As IPolyline
        Dim pPolyCollBound As IPointCollection
        Dim nIdx As Integer = 0
        Dim strFCnameBP As String
        Dim pFCBoundingPolys As IFeatureClass
        Dim pFCXLine3D As IFeatureClass
        Dim pFCOutXLine3D As IFeatureClass
        ' Tick timestamps: dtStart times the whole run, dtLast times each line or phase, and
        ' dtStep times each sub-step. The 10000000 passed to GetDSMsg equals the number of .NET
        ' ticks in one second.
        Dim dtStart As Long = System.DateTime.Now.Ticks
        Dim dtLast As Long = System.DateTime.Now.Ticks
        Dim dtStep As Long = System.DateTime.Now.Ticks
        Dim pRowBuffer As IRowBuffer
        Dim pSelectionSet As ISelectionSet
        ' nCountSkip counts lines copied unchanged because they had too few vertices, too small a
        ' target, or were already within the maximum. It appears in the progress and summary
        ' messages.
        Dim nCountSkip As Integer = 0
        Dim bSkipLine As Boolean

        ' The outer Try guards all setup, and its Finally restores the geoprocessor and ends the
        ' edit session whatever happens. Every path out of this function returns 0, including both
        ' Exit Function calls and both cancellations, so callers must read messages and exMessage
        ' to tell success, error and cancel apart.
        Try
            ' The progressor is optional. Casting trackcancel to IStepProgressor is attempted
            ' inside an empty Catch, so a cancel tracker without progress support leaves pStepProg
            ' as Nothing and every progress call below is skipped.
            If Not trackcancel Is Nothing Then
                Try
                    pStepProg = trackcancel
                Catch

                End Try

            End If

            ' The peak and valley window is clamped to 3..10. It sets how many vertices at each
            ' end the extremum scan skips and how many neighbours on each side a candidate must
            ' dominate (offsets 1 to nChkPoints-1).
            If nChkPoints < 3 Then nChkPoints = 3
            If nChkPoints > 10 Then nChkPoints = 10

            'set ProcessEnvironment
            Dim pUtils As ApFramework.ApUtilsGen = ApConfigWork.pApProgMgr.pUtils
            ' AddOutputsToMap, OverwriteOutput, SnapRaster and Extent are read before anything
            ' changes so the outer Finally can put them back. Overwrite is forced on so the
            ' in-memory hull class written below can replace one of the same name.
            pGPUtilities = New GPUtilitiesClass
            pGeoProc = New GeoProcessorClass
            bAddToMap = pGeoProc.AddOutputsToMap
            pGeoProc.AddOutputsToMap = False
            bOverwriteOut = pGeoProc.OverwriteOutput
            pGeoProc.OverwriteOutput = True
            strSnapRasterOld = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))
            strExtentOld = CStr(pGeoProc.GetEnvironmentValue("Extent"))

            'check that input features have a Z
            pFCXLine3D = pFLXLine3D.FeatureClass
            ' The profiles are built from vertex Z values, so an input class without Z ends the
            ' run before either output is touched.
            If Not ApConfig.FCHasZ(pFCXLine3D, False) Then
                messages?.AddError(-2735, "Z-value is required. " & pFCXLine3D.AliasName & " does not have Z-value")
                Exit Function
            End If
            pFCOutXLine3D = pFLXLine3DOut.FeatureClass
            Dim strOutFCNameShort As String
            If GetFCFullPath(CType(pFCOutXLine3D, ITable)) = "" Then
                strOutFCNameShort = pFCOutXLine3D.AliasName
            End If

            'add feature ID
            Dim nFeatureID As Integer
            ' These blocks make sure the output feature class carries FEATUREID, length percent,
            ' area percent and both point-count fields. A missing field is added through
            ' AddField_management and its index is looked up again, because the first FindField
            ' returns a negative index for an absent field.
            nFeatureID = pFCOutXLine3D.Fields.FindField("FEATUREID")
            If nFeatureID < 0 Then
                ' Create the new field
                Dim vArr As IVariantArray = New VarArray
                ' The arguments follow AddField_management's positional order: table, field name,
                ' type, precision, scale, length, alias, nullability, required. The same pattern
                ' is repeated for every field added below.
                vArr.Add(pFCOutXLine3D)
                vArr.Add("FEATUREID") 'field name
                vArr.Add("LONG")
                vArr.Add("")
                vArr.Add("")
                vArr.Add("")
                vArr.Add(FN_LENGTHPCT)
                vArr.Add("NULLABLE")
                vArr.Add("")
                pGeoProc.Execute("AddField_management", vArr, trackcancel)
                nFeatureID = pFCOutXLine3D.Fields.FindField("FEATUREID")
            End If
            Dim nLenPctFld As Integer = pFCOutXLine3D.Fields.FindField(FN_LENGTHPCT)
            If nLenPctFld < 0 Then
                ' Create the new field
                Dim vArr As IVariantArray = New VarArray
                vArr.Add(pFCOutXLine3D)
                vArr.Add(FN_LENGTHPCT) 'field name
                vArr.Add("DOUBLE")
                vArr.Add("")
                vArr.Add("")
                vArr.Add("")
                vArr.Add(FN_LENGTHPCT)
                vArr.Add("NULLABLE")
                vArr.Add("")
                pGeoProc.Execute("AddField_management", vArr, trackcancel)
                nLenPctFld = pFCOutXLine3D.Fields.FindField(FN_LENGTHPCT)
            End If
            Dim nAreaPctFld As Integer = pFCOutXLine3D.Fields.FindField(FN_AREAPCT)
            If nAreaPctFld < 0 Then
                ' Create the new field
                Dim vArr As IVariantArray = New VarArray
                vArr.Add(pFCOutXLine3D)
                vArr.Add(FN_AREAPCT) 'field name
                vArr.Add("DOUBLE")
                vArr.Add("")
                vArr.Add("")
                vArr.Add("")
                vArr.Add(FN_AREAPCT)
                vArr.Add("NULLABLE")
                vArr.Add("")
                pGeoProc.Execute("AddField_management", vArr, trackcancel)
                nAreaPctFld = pFCOutXLine3D.Fields.FindField(FN_AREAPCT)
            End If
            Dim nPntCoutFld1 As Integer = pFCOutXLine3D.Fields.FindField(FN_PNTCOUNT1)
            If nPntCoutFld1 < 0 Then
                ' Create the new field
                Dim vArr As IVariantArray = New VarArray
                vArr.Add(pFCOutXLine3D)
                vArr.Add(FN_PNTCOUNT1) 'field name
                vArr.Add("LONG")
                vArr.Add("")
                vArr.Add("")
                vArr.Add("")
                vArr.Add(FN_PNTCOUNT1)
                vArr.Add("NULLABLE")
                vArr.Add("")
                pGeoProc.Execute("AddField_management", vArr, trackcancel)
                nPntCoutFld1 = pFCOutXLine3D.Fields.FindField(FN_PNTCOUNT1)
            End If
            Dim nPntCoutFld0 As Integer = pFCOutXLine3D.Fields.FindField(FN_PNTCOUNT0)
            If nPntCoutFld0 < 0 Then
                ' Create the new field
                Dim vArr As IVariantArray = New VarArray
                vArr.Add(pFCOutXLine3D)
                vArr.Add(FN_PNTCOUNT0) 'field name
                vArr.Add("LONG")
                vArr.Add("")
                vArr.Add("")
                vArr.Add("")
                vArr.Add(FN_PNTCOUNT0)
                vArr.Add("NULLABLE")
                vArr.Add("")
                pGeoProc.Execute("AddField_management", vArr, trackcancel)
                nPntCoutFld0 = pFCOutXLine3D.Fields.FindField(FN_PNTCOUNT0)
            End If

            'delete all existing records
            If pFCOutXLine3D.FeatureCount(Nothing) > 0 Then
                CType(pFCOutXLine3D, ITable).DeleteSearchedRows(Nothing)
            End If

            If pTBLXLine3D.RowCount(Nothing) > 0 Then
                pTBLXLine3D.DeleteSearchedRows(Nothing)
            End If

            'set Z-flag for the enviroment variable
            strZFlagOld = CStr(pGeoProc.GetEnvironmentValue("OutputZFlag"))
            pGeoProc.SetEnvironmentValue("OutputZFlag", "disabled")
            ' MinimumBoundingGeometry with CONVEX_HULL and group option NONE writes one hull
            ' polygon per input feature into an in-memory class. The tool records the source OID
            ' in ORIG_FID, and the per-line lookup below uses that field. The tool runs on the
            ' layer name, so a selection on the layer limits which hulls are made.
            strFCnameBP = "in_memory\BoundingPoly"

            'creat bounding polygons
            Dim pVarArray As IVariantArray = New VarArray
            pVarArray.Add(pFLXLine3D.Name)
            pVarArray.Add(strFCnameBP)
            pVarArray.Add("CONVEX_HULL")
            pVarArray.Add("NONE")
            pVarArray.Add("#")
            pVarArray.Add("NO_MBG_FIELDS")

            pGeoProc.Execute("MinimumBoundingGeometry_management", pVarArray, trackcancel)

            pFCBoundingPolys = pGPUtilities.OpenFeatureClassFromString(strFCnameBP)

            ' add bounding polygon to the map
            If ((DebugLevel And 4) = 4) Then
                Dim pFLBoundingPolys As IFeatureLayer = New FeatureLayer
                pFLBoundingPolys.FeatureClass = pFCBoundingPolys
                pFLBoundingPolys.Name = pFCBoundingPolys.AliasName
                If Not ApConfigWork.pApProgMgr.pMap Is Nothing Then ApConfigWork.pApProgMgr.pMap.AddLayer(pFLBoundingPolys)

            End If

            Dim nCountXPntsIn As Integer = 0
            Dim nCountXPntsOut As Integer = 0
            ' This is the tolerance for a degenerate chord. When the first and last vertices are
            ' closer than this in plan, the rotation is not built and MY is not assigned for that
            ' line.
            Dim dDistTolerance As Double = 0.000001  'less than a mm

            Dim pFCOutHIDIndex As Integer = pFCBoundingPolys.Fields.FindField(FN_ORIG_FID)
            'HYDROID
            Dim nXLineHID As Integer = pFCXLine3D.Fields.FindField("HYDROID")

            Try
                ' The log file is opened only when debugging. The bit-2 sorted listing writes to
                ' it through Write2Log, and its name is reported at the very end.
                If DebugLevel > 0 AndAlso Not ApConfigBasic.LogFileOpened Then
                    ApConfigBasic.OpenLogFile("AP", "", True, 14)
                End If

                If (DebugLevel And 2) = 2 Then
                    sMsg = "Done with creating H-plane bounding polygons.  dt=" & ApConfigBasic.GetDSMsg(dtLast, -1, 10000000, "0.00", "s")
                    messages?.AddMessage(sMsg)
                    dtLast = System.DateTime.Now.Ticks
                End If

                Dim pPolylineZP As IPolyline
                Dim pPolyCollZP As IPointCollection
                Dim pPointOnLine As IPoint
                Dim pPolygonZP As IPolygon
                Dim pPolyCollZPPoly As IPointCollection
                Dim dAreaZP As Double
                Dim dAreaWO As Double
                Dim pFeatureNewA As IFeature
                Dim pPolylineOut As IPolyline
                Dim pPolyCollLine3DOut As IPointCollection
                Dim pPolylineNew As IPolyline
                Dim nDeletedPnts As Integer = 0
                Dim lSortedIdx As List(Of Integer)
                Dim nSortedIdx As Integer
                Dim nIdx2 As Integer
                Dim nFeatCount As Integer
                Dim dictOutIdx As Dictionary(Of Integer, Integer)
                Dim nIdxOut As Integer = 0
                Dim nPntCount As Integer

                ' These are the field indexes on the per-vertex table. Missing fields are added
                ' the same way as on the output class, and each index is read again after AddField
                ' so the row buffer writes below land on real columns.
                Dim nl As Integer = pTBLXLine3D.Fields.FindField("FEATUREID")
                Dim npi As Integer = pTBLXLine3D.Fields.FindField(FN_POINTINDEX)
                Dim iIncludedField As Integer = pTBLXLine3D.Fields.FindField(FN_INCLUDED)
                Dim ngpct As Integer = pTBLXLine3D.Fields.FindField(FN_AREAPCT)
                Dim nAcreageA As Integer = pTBLXLine3D.Fields.FindField(FN_ACCAREA0)
                Dim nAcreageB As Integer = pTBLXLine3D.Fields.FindField(FN_ACCAREA1)

                If nl < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add("FEATUREID") 'field name
                    vArr.Add("LONG")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("FEATUREID")
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    nl = pTBLXLine3D.Fields.FindField("FEATUREID")
                End If
                If npi < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add(FN_POINTINDEX) 'field name
                    vArr.Add("LONG")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add(FN_POINTINDEX)
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    npi = pTBLXLine3D.Fields.FindField(FN_POINTINDEX)
                End If
                If iIncludedField < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add(FN_INCLUDED) 'field name
                    vArr.Add("LONG")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add(FN_INCLUDED)
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    iIncludedField = pTBLXLine3D.Fields.FindField(FN_INCLUDED)
                End If
                If ngpct < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add(FN_AREAPCT) 'field name
                    vArr.Add("LONG")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add(FN_AREAPCT)
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    ngpct = pTBLXLine3D.Fields.FindField(FN_AREAPCT)
                End If
                If nAcreageA < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add(FN_ACCAREA0) 'field name
                    vArr.Add("DOUBLE")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add(FN_ACCAREA0)
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    nAcreageA = pTBLXLine3D.Fields.FindField(FN_ACCAREA0)
                End If
                If nAcreageB < 0 Then
                    ' Create the new field
                    Dim vArr As IVariantArray = New VarArray
                    vArr.Add(pTBLXLine3D)
                    vArr.Add(FN_ACCAREA1) 'field name
                    vArr.Add("DOUBLE")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add("")
                    vArr.Add(FN_ACCAREA1)
                    vArr.Add("NULLABLE")
                    vArr.Add("")
                    pGeoProc.Execute("AddField_management", vArr, trackcancel)
                    nAcreageB = pTBLXLine3D.Fields.FindField(FN_ACCAREA1)
                End If

                ' Both outputs join an edit session through the geoprocessing utilities before any
                ' feature is created or the insert cursor opens. The outer Finally closes the
                ' session with CleanupEditSession.
                pGPUtilities.SetupEditSession(CType(pTBLXLine3D, IClass))
                pGPUtilities.SetupEditSession(CType(pFCOutXLine3D, IClass))

                ' MaxNumberOfVertices takes dValue as the vertex target, rounded by CInt (12.6
                ' gives 13). A target of zero or less falls back to 500 and is used for every
                ' line.
                If thinningType = ApConfig.LineThinningType.MaxNumberOfVertices Then
                    nLastPntCount = CInt(dValue)
                    If nLastPntCount <= 0 Then
                        messages?.AddMessage("invalid MaxPoints (" & nLastPntCount & ") entered, using nMaxPoints=500")
                        nLastPntCount = 500

                    End If
                End If
                ' FractionOfVertices needs a fraction strictly between 0 and 1. The per-line
                ' target is computed later as CInt(vertex count * fraction): 25 vertices at 0.3
                ' give 7.5, which CInt rounds to the even value 8.
                If thinningType = ApConfig.LineThinningType.FractionOfVertices Then
                    If dValue <= 0 OrElse dValue >= 1 Then
                        messages?.AddMessage("invalid point fraction (" & dValue & ") entered, using 0.3.")
                        dValue = 0.3
                    End If
                End If

                If (DebugLevel And 2) = 2 Then
                    sMsg = "Done with preparation.  dt=" & ApConfigBasic.GetDSMsg(dtLast, -1, 10000000, "0.00", "s")
                    messages?.AddMessage(sMsg)
                    dtLast = System.DateTime.Now.Ticks
                End If

                ' The first cancellation check comes after all fields exist and both outputs have
                ' been cleared, but before any line is written.
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        Return 0
                    End If
                End If

                ' When the layer has a selection, only the selected lines are thinned; otherwise
                ' every feature is read. nFeatCount drives the progress scaling and the messages.
                pSelectionSet = CType(pFLXLine3D, IFeatureSelection).SelectionSet
                nFeatCount = pSelectionSet.Count
                Dim pListString As List(Of String)
                Dim str1 As String
                Dim pQF As IQueryFilter
                Dim nStepValue As Integer
                Dim nPos As Integer
                If nFeatCount > 0 Then
                    pSelectionSet.Search(Nothing, False, pFCurLines)
                Else
                    nFeatCount = pFCXLine3D.FeatureCount(Nothing)
                    pFCurLines = pFCXLine3D.Search(Nothing, False)
                End If
                ' Progress granularity depends on the line count. Over 1000 lines the bar has 100
                ' steps and nStepValue is nFeatCount/100 (2500 lines give 25). From 101 to 1000
                ' lines it has 10 steps of nFeatCount/10, and up to 100 lines there is one step
                ' per line. nStepValue also sets how often cancellation is polled inside the loop.
                nStepValue = 1
                nPos = 100
                If (Not pStepProg Is Nothing) Then
                    If nFeatCount > 1000 Then
                        nStepValue = nFeatCount / 100
                        nPos = 100
                    ElseIf nFeatCount > 100 Then
                        nStepValue = nFeatCount / 10
                        nPos = 10
                    Else
                        nPos = nFeatCount
                        nStepValue = 1
                    End If
                    pStepProg.MinRange = 0
                    pStepProg.MaxRange = nPos
                    pStepProg.StepValue = 1
                    pStepProg.Message = "Thinning XLine: " & pFCXLine3D.AliasName
                    pStepProg.Position = 0
                    pStepProg.Show()
                End If
                ' One buffered insert cursor and a single row buffer are reused for every vertex
                ' row of every line. The buffer is not cleared between rows, so a field not
                ' assigned for a row keeps the previous row's value. Flush runs after each line
                ' and once more in the outer Finally.
                itInsert = pTBLXLine3D.Insert(True)
                pRowBuffer = pTBLXLine3D.CreateRowBuffer

                Dim OIDXLine As Integer
                Dim nHydroID As Integer
                Dim pPointOfLine As IPoint
                Dim pPointColl As IPointCollection
                Dim pPoint As IPoint
                Dim overlapRel As IRelationalOperator2
                Dim bIsPeak As Boolean
                Dim bIsValley As Boolean
                Dim nCountPeaks As Integer
                Dim zMax As Double
                Dim zMin As Double
                Dim lAccArea As List(Of Double)
                Dim dA1X As Double
                Dim dA1Y As Double
                Dim pPntR As IPoint
                Dim dXRot, dYRot, dXRel, dYRel, dCos, dSin, dDX, dDY As Double
                Dim pPointFirst, pPointLast As IPoint
                Dim pPolylineTemp As IPolyline
                Dim pPolyCollTemp As IPointCollection
                Dim pPntTemp As IPoint
                Dim dXDelta, dYDelta As Double
                Dim dAreaMBR As Double             'area of the min bounding rectangle

                ' The main loop handles one input line per pass. It finds the line's hull, decides
                ' whether to thin, scores the vertices, marks deletions, writes the thinned
                ' feature and the per-vertex rows, then polls for cancellation.
                pLineFeat = pFCurLines.NextFeature()
                Do While Not pLineFeat Is Nothing
                    ' zMax and zMin are reset for each line. zMax is passed to GetAreaUpToPoint
                    ' for both the original and the thinned profile, so both accumulated areas use
                    ' the same reference level.
                    zMax = Double.MinValue
                    zMin = Double.MaxValue
                    nCountXLinesProcessed += 1
                    ' ShapeCopy gives a geometry separate from the feature. It serves as the
                    ' vertex source and, for skipped lines, as the output shape.
                    p3DLine = CType(pLineFeat.ShapeCopy, IPolyline)
                    OIDXLine = pLineFeat.OID
                    pQF = New QueryFilter
                    pQF.WhereClause = "ORIG_FID=" & OIDXLine

                    'get bounding polygon
                    Try
                        ' If no hull row has this ORIG_FID, NextFeature returns Nothing and
                        ' reading .Shape throws. The Catch then sets pPolyPoly to Nothing, and the
                        ' Finally releases the cursor either way.
                        pFCur = pFCBoundingPolys.Search(pQF, False)
                        pPolyPoly = CType(pFCur.NextFeature().Shape, IPolygon)
                    Catch ex1 As Exception
                        pPolyPoly = Nothing
                    Finally
                        If Not pFCur Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                            pFCur = Nothing
                        End If
                    End Try

                    Try
                        Try
                            If Not pPolyPoly Is Nothing Then
                                dAreaMBR = Math.Abs(CType(pPolyPoly, IArea).Area)
                                ' The hull ring is copied into a polyline so the Disjoint test
                                ' below checks contact with the hull boundary rather than the hull
                                ' interior. Each hull vertex is also stored as an X,Y string with
                                ' six decimals, so vertices can be matched to hull corners by
                                ' exact text.
                                pPolylineBound = New Polyline
                                pPolyCollBound = CType(pPolylineBound, IPointCollection)
                                pPolyCollBound.AddPointCollection(CType(pPolyPoly, IPointCollection))
                                pListString = New List(Of String)
                                For nIdx = 0 To pPolyCollBound.PointCount - 1
                                    pPointOfLine = pPolyCollBound.Point(nIdx)
                                    str1 = Format(pPointOfLine.X, "0.000000") & "," & Format(pPointOfLine.Y, "0.000000")
                                    pListString.Add(str1)
                                Next
                            Else
                                pPolygonBP = Nothing
                                pListString = Nothing
                            End If

                            Try
                                ' HydroID must convert to Integer. A missing HYDROID field (index
                                ' -1) or a value that does not convert ends the whole run with
                                ' error -2776; the line is not skipped.
                                nHydroID = CInt(pLineFeat.Value(nXLineHID))
                            Catch ex3 As Exception
                                sMsg = "HydroID field of " & pFLXLine3D.Name & " is not properly populated. "
                                messages?.AddError(-2776, sMsg)
                                Exit Function
                            End Try

                            pPointColl = CType(p3DLine, IPointCollection)
                            nPntCount = pPointColl.PointCount
                            ' Under FractionOfVertices the target is recomputed for every line
                            ' from its own vertex count. Under MaxNumberOfVertices it stays fixed.
                            If thinningType = ApConfig.LineThinningType.FractionOfVertices Then
                                nLastPntCount = CInt(nPntCount * dValue)
                            End If
                            bSkipLine = False
                            ' A line is thinned only if it has more than 10 vertices and its
                            ' target exceeds 2. For example, a 10-vertex line, or a 20-vertex line
                            ' at fraction 0.1 (target 2), goes to the skip branch and is copied
                            ' unchanged.
                            If nPntCount > 10 AndAlso nLastPntCount > 2 Then
                                dtStep = System.DateTime.Now.Ticks
                                nLastIdx = pPointColl.PointCount - 1
                                ' With a fixed maximum, lines already at or below the maximum are
                                ' also copied unchanged. A fraction always thins once the size
                                ' test above has passed.
                                If thinningType = ApConfig.LineThinningType.FractionOfVertices OrElse (thinningType = ApConfig.LineThinningType.MaxNumberOfVertices AndAlso nPntCount > nLastPntCount) Then
                                    bSkipLine = False
                                    If HPeaksChecking = 1 Then
                                        'rotate the line to the axis from its first to its last point
                                        pPointFirst = pPointColl.Point(0)
                                        dA1X = pPointFirst.X
                                        dA1Y = pPointFirst.Y
                                        pPointLast = pPointColl.Point(nLastIdx)
                                        dDX = pPointLast.X - pPointFirst.X
                                        dDY = pPointLast.Y - pPointFirst.Y
                                        dBaseLen = Math.Sqrt(dDX * dDX + dDY * dDY)
                                        If dBaseLen > dDistTolerance Then
                                            dSin = dDY / dBaseLen
                                            dCos = dDX / dBaseLen
                                            pPolyCollRot = CType(New Polyline, IPointCollection)
                                            ' The first vertex is added directly as the origin so
                                            ' pPolyCollRot stays index-aligned with the input
                                            ' vertices for the MY averaging below.
                                            pPntR = New PointClass With {.X = 0, .Y = 0}
                                            pPolyCollRot.AddPoint(pPntR)
                                            For nIdx = 1 To nLastIdx
                                                pPoint = pPointColl.Point(nIdx)
                                                dXRel = pPoint.X - dA1X
                                                dYRel = pPoint.Y - dA1Y
                                                dXRot = dXRel * dCos + dYRel * dSin
                                                dYRot = dYRel * dCos - dXRel * dSin
                                                pPntR = New PointClass With {.X = dXRot, .Y = dYRot}
                                                pPolyCollRot.AddPoint(pPntR)
                                            Next
                                            If (DebugLevel And 2) = 2 Then
                                                sMsg = "Construct the rotated polyline " & pPolyCollRot.PointCount & " points. dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                                messages?.AddMessage(sMsg)
                                            End If
                                            ' Debug bit 8 draws the rotated line shifted back by
                                            ' the first vertex, its chord and a perpendicular of
                                            ' chord length in blue. It also draws the original
                                            ' chord and its perpendicular in red. None of this
                                            ' affects the result.
                                            If (DebugLevel And 8) = 8 Then
                                                pPolylineTemp = New Polyline
                                                pPolyCollTemp = CType(pPolylineTemp, IPointCollection)
                                                For nIdx = 0 To nLastIdx
                                                    pPntR = pPolyCollRot.Point(nIdx)
                                                    pPntTemp = New PointClass With {.X = dA1X + pPntR.X, .Y = dA1Y + pPntR.Y}
                                                    pPolyCollTemp.AddPoint(pPntTemp)
                                                Next
                                                pUtils.AddGraphicLine(pPolylineTemp, ApConfigWork.pApProgMgr.pMap, 2, New RgbColorClass With {.Red = 127, .Blue = 127, .Green = 127}, 0, "line", False, 0, False)
                                                pPolylineNew = New Polyline
                                                pPolyCollNew = CType(pPolylineNew, IPointCollection)
                                                pPolyCollNew.AddPoint(pPolyCollTemp.Point(0))
                                                pPolyCollNew.AddPoint(pPolyCollTemp.Point(pPolyCollTemp.PointCount - 1))
                                                pUtils.AddGraphicLine(CType(pPolyCollNew, ICurve), ApConfigWork.pApProgMgr.pMap, 1, New RgbColorClass With {.Red = 0, .Blue = 250, .Green = 0}, 0, "line", False, 0, False)
                                                dXDelta = pPolyCollTemp.Point(pPolyCollTemp.PointCount - 1).X - pPolyCollTemp.Point(0).X
                                                dYDelta = pPolyCollTemp.Point(pPolyCollTemp.PointCount - 1).Y - pPolyCollTemp.Point(0).Y
                                                pPointOnLine = New PointClass With {.X = pPolyCollTemp.Point(0).X - dYDelta, .Y = pPolyCollTemp.Point(0).Y + dXDelta}
                                                pPolylineNew = New Polyline
                                                pPolyCollNew = CType(pPolylineNew, IPointCollection)
                                                pPolyCollNew.AddPoint(pPolyCollTemp.Point(0))
                                                pPolyCollNew.AddPoint(pPointOnLine)
                                                pUtils.AddGraphicLine(CType(pPolyCollNew, ICurve), ApConfigWork.pApProgMgr.pMap, 1, New RgbColorClass With {.Red = 0, .Blue = 250, .Green = 0}, 0, "line", False, 0, False)
                                                pPolylineTemp = New Polyline
                                                pPolyCollTemp = CType(pPolylineTemp, IPointCollection)
                                                pPolyCollTemp.AddPoint(pPointFirst)
                                                pPolyCollTemp.AddPoint(pPointLast)
                                                pUtils.AddGraphicLine(pPolylineTemp, ApConfigWork.pApProgMgr.pMap, 1, New RgbColorClass With {.Red = 250}, 0, "line", False, 0, False)
                                                pPolylineTemp = New Polyline
                                                pPolyCollTemp = CType(pPolylineTemp, IPointCollection)
                                                dXDelta = pPointLast.X - pPointFirst.X
                                                dYDelta = pPointLast.Y - pPointFirst.Y
                                                pPointOnLine = New PointClass With {.X = pPointFirst.X - dYDelta, .Y = pPointFirst.Y + dXDelta}
                                                pPolyCollTemp.AddPoint(pPointFirst)
                                                pPolyCollTemp.AddPoint(pPointOnLine)
                                                pUtils.AddGraphicLine(pPolylineTemp, ApConfigWork.pApProgMgr.pMap, 1, New RgbColorClass With {.Red = 250}, 0, "line", False, 0, False)
                                            End If
                                        End If
                                    End If

                                    ' overlapRel is the hull boundary used to find vertices that
                                    ' touch the hull. It is Nothing only when no boundary polyline
                                    ' has been built yet.
                                    If Not pPolylineBound Is Nothing Then
                                        overlapRel = CType(pPolylineBound, IRelationalOperator2)
                                    Else
                                        overlapRel = Nothing
                                    End If

                                    'construct the Z-profile of the line
                                    pVPoints = New VPoints With {.OIDPolyline = OIDXLine, .HID = nHydroID}
                                    pPolylineZP = New Polyline
                                    pPolyCollZP = CType(pPolylineZP, IPointCollection)
                                    pPolygonZP = New Polygon
                                    pPolyCollZPPoly = CType(pPolygonZP, IPointCollection)
                                    dtStep = System.DateTime.Now.Ticks
                                    For nIdx = 0 To nLastIdx
                                        pPoint = pPointColl.Point(nIdx)
                                        CType(pPoint, IZAware).ZAware = True
                                        pPointOnLine = New PointClass
                                        ' QueryPointAndDistance with no extension and asRatio
                                        ' False returns in dAlong the distance along p3DLine, in
                                        ' map units, to the location nearest the vertex.
                                        p3DLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointOnLine, dAlong, dFromLine, bRightSide)
                                        pPointZP = New PointClass
                                        pPointZP.X = dAlong
                                        pPointZP.Y = pPoint.Z
                                        If zMax < pPoint.Z Then
                                            zMax = pPoint.Z
                                        End If
                                        If zMin > pPoint.Z Then
                                            zMin = pPoint.Z
                                        End If
                                        pPolyCollZP.AddPoint(pPointZP)
                                        ' Every vertex starts out deletable. A vertex touching the
                                        ' hull boundary is protected when GetAreaWOPoint for
                                        ' pPolygonBP at this index exceeds 10, or when its
                                        ' six-decimal X,Y string equals a hull vertex. A vertex
                                        ' not touching the hull is protected only if it is the
                                        ' first or the last vertex.
                                        pXLineZ = New VPoint With {.index = nIdx, .CanDelete = True}
                                        If Not overlapRel Is Nothing AndAlso Not overlapRel.Disjoint(pPoint) Then
                                            Dim dAreaWOPnt As Double = Math.Abs(ApConfig.GetAreaWOPoint(pPolygonBP, nIdx))
                                            str1 = Format(pPoint.X, "0.000000") & "," & Format(pPoint.Y, "0.000000")
                                            If dAreaWOPnt > 10 OrElse pListString.Contains(str1) Then
                                                pXLineZ.CanDelete = False
                                                If (DebugLevel And 4) = 4 Then
                                                    pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                                End If
                                            Else
                                                pXLineZ.CanDelete = True
                                            End If
                                        Else
                                            If nIdx = 0 Then
                                                pXLineZ.CanDelete = False
                                                If (DebugLevel And 4) = 4 Then
                                                    pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 8, Nothing, 0, "pnt", False, 0, False)
                                                End If
                                            End If
                                            If nIdx = nLastIdx Then
                                                pXLineZ.CanDelete = False
                                                If (DebugLevel And 4) = 4 Then
                                                    pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 8, Nothing, 0, "pnt", False, 0, False)
                                                End If
                                            End If
                                        End If
                                        ' Vertices are appended in order from index 0, so
                                        ' lPoints(n) is always input vertex n. The lookups by nIdx
                                        ' below and the dictOutIdx mapping rely on this.
                                        pVPoints.lPoints.Add(pXLineZ)
                                    Next
                                    pVPoints.zMax = zMax
                                    ' GetAreaUpToPoint returns one value per profile vertex,
                                    ' relative to zMax. Each value becomes that vertex's AccArea0,
                                    ' and the last one becomes the line total in Area.
                                    lAccArea = GetAreaUpToPoint(pPolylineZP, False, zMax)
                                    For nIdx = 0 To nLastIdx
                                        pXLineZ = pVPoints.lPoints(nIdx)
                                        pXLineZ.AccArea0 = lAccArea(nIdx)
                                    Next
                                    sMsg = "Construct ZP line for line, oid=" & OIDXLine & " and getting Areas, nPnts=" & pVPoints.lPoints.Count & " zMax,zMin=" & Format(zMax, "0.000") & "," & Format(zMin, "0.000") & ". dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                    pVPoints.Area = lAccArea(nLastIdx)
                                    If (DebugLevel And 2) = 2 AndAlso Not messages Is Nothing Then
                                        messages.AddMessage(sMsg)
                                    End If

                                    'delta area of each point and moving averages
                                    dtStep = System.DateTime.Now.Ticks
                                    ' The profile is closed back to its first point to form a
                                    ' polygon. Its absolute area is the reference from which each
                                    ' vertex's contribution is measured.
                                    pPolyCollZPPoly.AddPointCollection(pPolyCollZP)
                                    pPolyCollZPPoly.AddPoint(pPolyCollZP.Point(0))
                                    dAreaZP = CType(pPolygonZP, IArea).Area
                                    dAreaZP = Math.Abs(dAreaZP)
                                    pVPoints.AreaPoly = dAreaZP
                                    ' AreaDelta is the polygon area minus the GetAreaWOPoint area
                                    ' for this vertex, and AreaAbs is its magnitude, which is the
                                    ' deletion score. MZ and MY are three-point moving averages of
                                    ' profile Z and of rotated offset, with the end vertices
                                    ' keeping their own values. For example, Z values 10, 13 and
                                    ' 16 give MZ 13 for the middle vertex.
                                    For nIdx = 0 To nLastIdx
                                        pXLineZ = pVPoints.lPoints(nIdx)
                                        pPointZP = pPolyCollZP.Point(nIdx)
                                        If HPeaksChecking = 1 AndAlso dBaseLen > dDistTolerance Then
                                            pPntR = pPolyCollRot.Point(nIdx)
                                            Select Case nIdx
                                                Case 0
                                                    pXLineZ.MY = pPntR.Y
                                                Case nLastIdx
                                                    pXLineZ.MY = pPntR.Y
                                                Case Else
                                                    pXLineZ.MY = (pPolyCollRot.Point(nIdx - 1).Y + pPntR.Y + pPolyCollRot.Point(nIdx + 1).Y) / 3
                                            End Select
                                        End If
                                        dAreaWO = Math.Abs(ApConfig.GetAreaWOPoint(pPolygonZP, nIdx))
                                        pXLineZ.AreaDelta = dAreaZP - dAreaWO
                                        pXLineZ.AreaAbs = Math.Abs(pXLineZ.AreaDelta)
                                        pXLineZ.IsDeleted = False
                                        Select Case nIdx
                                            Case 0
                                                pXLineZ.MZ = pPointZP.Y
                                            Case nLastIdx
                                                pXLineZ.MZ = pPointZP.Y
                                            Case Else
                                                pXLineZ.MZ = (pPolyCollZP.Point(nIdx - 1).Y + pPointZP.Y + pPolyCollZP.Point(nIdx + 1).Y) / 3
                                        End Select
                                    Next
                                    If (DebugLevel And 2) = 2 Then
                                        sMsg = "Compute delta area (Z-Plane) and z-moving average of " & pVPoints.lPoints.Count & " points. dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                        messages?.AddMessage(sMsg)
                                    End If

                                    'find local max/min points, they are kept
                                    dtStep = System.DateTime.Now.Ticks
                                    nCountPeaks = 0
                                    ' The extremum scan runs over the smoothed profile and skips
                                    ' nChkPoints vertices at each end, so neighbours up to
                                    ' nChkPoints-1 away always exist. A deletable vertex is kept
                                    ' as a peak when both immediate neighbours have strictly lower
                                    ' MZ and no neighbour 2..nChkPoints-1 away is higher; valleys
                                    ' mirror this. With nChkPoints 4 and 30 vertices, indexes 4 to
                                    ' 25 are tested against offsets 1, 2 and 3.
                                    For nIdx = nChkPoints To nLastIdx - nChkPoints
                                        pXLineZ = pVPoints.lPoints(nIdx)
                                        If pXLineZ.CanDelete Then
                                            If pVPoints.lPoints(nIdx - 1).MZ < pXLineZ.MZ AndAlso pVPoints.lPoints(nIdx + 1).MZ < pXLineZ.MZ Then
                                                bIsPeak = True
                                                For nIdx2 = 2 To nChkPoints - 1
                                                    If pVPoints.lPoints(nIdx - nIdx2).MZ > pXLineZ.MZ OrElse pVPoints.lPoints(nIdx + nIdx2).MZ > pXLineZ.MZ Then
                                                        bIsPeak = False
                                                        Exit For
                                                    End If
                                                Next
                                                If bIsPeak Then
                                                    pXLineZ.CanDelete = False
                                                    pPoint = pPointColl.Point(nIdx)
                                                    If (DebugLevel And 4) = 4 Then
                                                        pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Red = 0, .Blue = 255, .Green = 0}, 0, "pnt", False, 0, False)
                                                    End If
                                                    nCountPeaks += 1
                                                End If
                                            ElseIf pVPoints.lPoints(nIdx - 1).MZ > pXLineZ.MZ AndAlso pVPoints.lPoints(nIdx + 1).MZ > pXLineZ.MZ Then
                                                bIsValley = True
                                                For nIdx2 = 2 To nChkPoints - 1
                                                    If pVPoints.lPoints(nIdx - nIdx2).MZ < pXLineZ.MZ OrElse pVPoints.lPoints(nIdx + nIdx2).MZ < pXLineZ.MZ Then
                                                        bIsValley = False
                                                        Exit For
                                                    End If
                                                Next
                                                If bIsValley Then
                                                    pXLineZ.CanDelete = False
                                                    pPoint = pPointColl.Point(nIdx)
                                                    If (DebugLevel And 4) = 4 Then
                                                        pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Red = 0, .Blue = 0, .Green = 255}, 0, "pnt", False, 0, False)
                                                    End If
                                                    nCountPeaks += 1
                                                End If
                                            End If
                                        End If
                                        ' The same peak and valley test is repeated on MY, the
                                        ' smoothed offset from the first-to-last chord, so local
                                        ' extremes of the plan-view offset are kept too. It only
                                        ' runs for vertices the Z test left deletable.
                                        If HPeaksChecking = 1 AndAlso pXLineZ.CanDelete Then
                                            If pVPoints.lPoints(nIdx - 1).MY < pXLineZ.MY AndAlso pVPoints.lPoints(nIdx + 1).MY < pXLineZ.MY Then
                                                bIsPeak = True
                                                For nIdx2 = 2 To nChkPoints - 1
                                                    If pVPoints.lPoints(nIdx - nIdx2).MY > pXLineZ.MY OrElse pVPoints.lPoints(nIdx + nIdx2).MY > pXLineZ.MY Then
                                                        bIsPeak = False
                                                        Exit For
                                                    End If
                                                Next
                                                If bIsPeak Then
                                                    pXLineZ.CanDelete = False
                                                    pPoint = pPointColl.Point(nIdx)
                                                    If (DebugLevel And 4) = 4 Then
                                                        pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Red = 100, .Blue = 150, .Green = 0}, 0, "pnt", False, 0, False)
                                                    End If
                                                    nCountPeaks += 1
                                                End If
                                            ElseIf pVPoints.lPoints(nIdx - 1).MY > pXLineZ.MY AndAlso pVPoints.lPoints(nIdx + 1).MY > pXLineZ.MY Then
                                                bIsValley = True
                                                For nIdx2 = 2 To nChkPoints - 1
                                                    If pVPoints.lPoints(nIdx - nIdx2).MY < pXLineZ.MY OrElse pVPoints.lPoints(nIdx + nIdx2).MY < pXLineZ.MY Then
                                                        bIsValley = False
                                                        Exit For
                                                    End If
                                                Next
                                                If bIsValley Then
                                                    pXLineZ.CanDelete = False
                                                    pPoint = pPointColl.Point(nIdx)
                                                    If (DebugLevel And 4) = 4 Then
                                                        pUtils.AddGraphicPoint(pPoint, ApConfigWork.pApProgMgr.pMap, 6, New RgbColorClass With {.Red = 100, .Blue = 0, .Green = 150}, 0, "pnt", False, 0, False)
                                                    End If
                                                    nCountPeaks += 1
                                                End If
                                            End If
                                        End If
                                    Next
                                    If (DebugLevel And 2) = 2 Then
                                        sMsg = "Finding local Max/Min points... " & nCountPeaks & " (Max/Min) points found. dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                        messages?.AddMessage(sMsg)
                                    End If

                                    'sort the points by their delta area
                                    dtStep = System.DateTime.Now.Ticks
                                    nDeletedPnts = 0
                                    pPolylineNew = New Polyline
                                    pPolyCollNew = CType(pPolylineNew, IPointCollection)
                                    ' Vertices are ordered by AreaAbs, smallest contribution
                                    ' first, and lSortedIdx holds their vertex indexes. OrderBy is
                                    ' a stable sort, so ties keep their original vertex order.
                                    lSortedIdx = pVPoints.lPoints.OrderBy(Function(o) o.AreaAbs).Select(Function(o) o.index).ToList()
                                    If (DebugLevel And 2) = 2 Then
                                        sMsg = "Sorting " & pVPoints.lPoints.Count & " points. dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                        messages?.AddMessage(sMsg)
                                    End If
                                    If (DebugLevel And 2) = 2 Then
                                        For nIdx = 0 To nLastIdx
                                            nSortedIdx = lSortedIdx(nIdx)
                                            pPointZP = pPolyCollZP.Point(nIdx)
                                            pXLineZ = pVPoints.lPoints(nSortedIdx)
                                            sMsg = Str(nIdx) & ", " & pXLineZ.index & ", " & pXLineZ.AreaAbs & ", " & pXLineZ.AreaDelta & ", " & pXLineZ.CanDelete & ", " & Format(pXLineZ.AreaAbs / pVPoints.Area, "0.00000") & " pPoint.X  Y MZ," & Format(pPointZP.X, "0.00") & "," & Format(pPointZP.Y, "0.000") & "," & Format(pXLineZ.MZ, "0.000")
                                            ApConfig.Write2Log(sMsg, False, -1, True, "", Nothing)
                                        Next
                                    End If

                                    'mark the least significant points as deleted
                                    dtStep = System.DateTime.Now.Ticks
                                    nIdxOut = 0
                                    nDeletedPnts = 0
                                    ' Deletion walks the sorted order and removes each deletable
                                    ' vertex while nLastIdx minus the deletions is at least the
                                    ' target; it stops once the vertices left equal the target.
                                    ' Example: 21 vertices (nLastIdx 20) and a target of 8 allow
                                    ' 13 deletions, leaving 8. Protected vertices are passed over
                                    ' without counting, so more than the target remain when too
                                    ' few are deletable. Scores are not recomputed after each
                                    ' removal.
                                    For nIdx = 0 To nLastIdx
                                        nSortedIdx = lSortedIdx(nIdx)
                                        pXLineZ = pVPoints.lPoints(nSortedIdx)
                                        If pXLineZ.CanDelete AndAlso nLastIdx - nDeletedPnts >= nLastPntCount Then
                                            nDeletedPnts += 1
                                            pXLineZ.IsDeleted = True
                                        End If
                                    Next
                                    If (DebugLevel And 2) = 2 Then
                                        sMsg = (nLastIdx + 1 - nLastPntCount) & " points deleted. dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                        messages?.AddMessage(sMsg)
                                        dtStep = System.DateTime.Now.Ticks
                                    End If

                                    'make the result line
                                    pPolylineOut = New Polyline
                                    CType(pPolylineOut, IZAware).ZAware = True
                                    pPolyCollLine3DOut = CType(pPolylineOut, IPointCollection)
                                    pPolylineNew = New Polyline
                                    pPolyCollNew = CType(pPolylineNew, IPointCollection)
                                    nIdxOut = 0
                                    dictOutIdx = New Dictionary(Of Integer, Integer)
                                    For nIdx = 0 To nLastIdx
                                        pXLineZ = pVPoints.lPoints(nIdx)
                                        If Not pXLineZ.IsDeleted Then
                                            dictOutIdx.Add(nIdxOut, nIdx)
                                            nIdxOut += 1
                                            pPoint = CType(CType(pPointColl.Point(pXLineZ.index), IClone).Clone(), IPoint)
                                            pPolyCollLine3DOut.AddPoint(pPoint)
                                        End If
                                    Next
                                    ' The thinned line's profile is built the same way but
                                    ' measured along the thinned line itself. Dropping vertices
                                    ' can only shorten the path, so these X values can be smaller
                                    ' than the original distances for the same vertex.
                                    For nIdx = 0 To pPolyCollLine3DOut.PointCount - 1
                                        pPoint = pPolyCollLine3DOut.Point(nIdx)
                                        pPointOnLine = New PointClass
                                        pPolylineOut.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointOnLine, dAlong, dFromLine, bRightSide)
                                        pPointZP = New PointClass
                                        pPointZP.X = dAlong
                                        pPointZP.Y = pPoint.Z
                                        pPolyCollNew.AddPoint(pPointZP)
                                    Next
                                    ' AccArea1 is filled only for surviving vertices, through
                                    ' dictOutIdx. The last value becomes AreaModified, the thinned
                                    ' total that is compared against Area.
                                    lAccArea = GetAreaUpToPoint(pPolylineNew, False, zMax)
                                    For nIdx2 = 0 To lAccArea.Count - 1
                                        pXLineZ = pVPoints.lPoints(dictOutIdx(nIdx2))
                                        pXLineZ.AccArea1 = lAccArea(nIdx2)
                                    Next
                                    pVPoints.AreaModified = lAccArea(lAccArea.Count - 1)
                                    pVPoints.OutPolyline = pPolylineOut
                                    ' OutPointCount is taken from the thinned profile, which has
                                    ' exactly one point per surviving vertex.
                                    pVPoints.OutPointCount = pPolyCollNew.PointCount

                                    'write the thinned line
                                    pFeatureNewA = pFCOutXLine3D.CreateFeature()
                                    Try
                                        If pVPoints.Area > 0 Then
                                            pFeatureNewA.Value(nAreaPctFld) = pVPoints.AreaModified / pVPoints.Area * 100
                                        Else
                                            pFeatureNewA.Value(nAreaPctFld) = 100
                                        End If
                                        If pPolylineZP.Length > 0 Then
                                            pFeatureNewA.Value(nLenPctFld) = pPolylineNew.Length / pPolylineZP.Length * 100
                                        End If
                                        pFeatureNewA.Value(nFeatureID) = nHydroID
                                        pFeatureNewA.Value(nPntCoutFld1) = pPolyCollNew.PointCount
                                        pFeatureNewA.Value(nPntCoutFld0) = pPointColl.PointCount
                                    Catch ex4 As Exception
                                    End Try
                                    pFeatureNewA.Shape = pVPoints.OutPolyline
                                    pFeatureNewA.Store()

                                    'write the point records
                                    dtStep = System.DateTime.Now.Ticks
                                    ' Each original vertex gets one table row, and deleted
                                    ' vertices get the included flag 0 and an AccArea1 of 0. Area
                                    ' percent is AccArea1/AccArea0*100 when AccArea0 is positive,
                                    ' or 0 when AccArea1 is not positive. The first vertex gets
                                    ' 100 when its AccArea0 is not positive, and other vertices in
                                    ' that case are not assigned here.
                                    For nIdx = 0 To nLastIdx
                                        pXLineZ = pVPoints.lPoints(nIdx)
                                        If pXLineZ.AccArea0 > 0 Then
                                            If pXLineZ.AccArea1 > 0 Then
                                                pRowBuffer.Value(ngpct) = pXLineZ.AccArea1 / pXLineZ.AccArea0 * 100
                                            Else
                                                pRowBuffer.Value(ngpct) = 0
                                            End If
                                        ElseIf nIdx = 0 Then
                                            pRowBuffer.Value(ngpct) = 100
                                        End If
                                        pRowBuffer.Value(npi) = pXLineZ.index
                                        pRowBuffer.Value(nl) = pVPoints.HID
                                        pRowBuffer.Value(iIncludedField) = IIf(pXLineZ.IsDeleted, 0, 1)
                                        pRowBuffer.Value(nAcreageA) = pXLineZ.AccArea0
                                        If Not pXLineZ.IsDeleted Then
                                            pRowBuffer.Value(nAcreageB) = pXLineZ.AccArea1
                                        Else
                                            pRowBuffer.Value(nAcreageB) = 0
                                        End If
                                        itInsert.InsertRow(pRowBuffer)
                                    Next
                                    ' Flushing after each line pushes the buffered inserts, so
                                    ' each line's rows are written before the next line starts.
                                    itInsert.Flush()
                                    If (DebugLevel And 2) = 2 Then
                                        sMsg = (nLastIdx + 1) & " recs added to XLineTBL dt=" & ApConfigBasic.GetDSMsg(dtStep, -1, 10000000, "0.00", "s")
                                        messages?.AddMessage(sMsg)
                                    End If
                                Else
                                    bSkipLine = True
                                End If
                                ' These are running totals for the final summary. pPolyCollNew is
                                ' the thinned profile here, so its point count equals the thinned
                                ' line's vertex count.
                                If Not bSkipLine Then
                                    nCountXPntsIn += nPntCount
                                    If Not pPolyCollNew Is Nothing Then
                                        nCountXPntsOut += pPolyCollNew.PointCount
                                        ' ApConfigWork.s is a shared field, overwritten here with
                                        ' the output count text that the status message below
                                        ' reads.
                                        ApConfigWork.s = CStr(pPolyCollNew.PointCount)
                                    Else
                                        nCountXPntsOut += nPntCount
                                        ApConfigWork.s = CStr(nPntCount)
                                    End If
                                    sMsg = nCountXLinesProcessed & " of " & nFeatCount & " lines Processed, " & nCountSkip & " lines skipped. PntsIn=" & nPntCount & " PntsOut=" & ApConfigWork.s & ". dt=" & ApConfigBasic.GetDSMsg(dtLast, -1, 10000000, "0.00", "s")
                                End If
                            Else
                                bSkipLine = True
                            End If
                            ' In the skip branch the input shape is stored unchanged with 100
                            ' percent area and length and equal point counts. Each vertex gets a
                            ' table row marked included, with area percent 100 and AccArea0 0;
                            ' AccArea1 is not assigned in this branch.
                            If bSkipLine Then
                                'keep the line as it is
                                nCountSkip += 1
                                pFeatureNewA = pFCOutXLine3D.CreateFeature()
                                Try
                                    pFeatureNewA.Value(nAreaPctFld) = 100.0
                                    pFeatureNewA.Value(nLenPctFld) = 100.0
                                    pFeatureNewA.Value(nFeatureID) = nHydroID
                                    pFeatureNewA.Value(nPntCoutFld1) = nPntCount
                                    pFeatureNewA.Value(nPntCoutFld0) = nPntCount
                                Catch ex5 As Exception
                                End Try
                                pFeatureNewA.Shape = p3DLine
                                pFeatureNewA.Store()
                                For nIdx = 0 To nPntCount - 1
                                    pRowBuffer.Value(ngpct) = 100
                                    pRowBuffer.Value(npi) = nIdx
                                    pRowBuffer.Value(nl) = nHydroID
                                    pRowBuffer.Value(iIncludedField) = 1
                                    pRowBuffer.Value(nAcreageA) = 0
                                    itInsert.InsertRow(pRowBuffer)
                                Next
                                itInsert.Flush()
                                nCountXPntsIn += nPntCount
                                nCountXPntsOut += nPntCount
                                sMsg = nCountXLinesProcessed & " of " & nFeatCount & " lines processed, " & nCountSkip & " lines skipped.  PntsIn=" & nPntCount & " < 10, skipped. "
                            End If
                            If (DebugLevel And 2) = 2 AndAlso Not messages Is Nothing Then
                                messages.AddMessage(sMsg)
                            End If
                        Catch ex2 As Exception
                            ' An exception while processing one line is reported and the loop
                            ' continues with the next line, so one bad line does not stop the
                            ' others.
                            messages.AddError(-1125, ex2.ToString)
                        End Try
                    Finally
                        ' The per-line Finally drops the line's references and forces a collection
                        ' with pending finalizers, so the wrappers for that line's COM geometries
                        ' are finalized before the next line begins.
                        If Not pVPoints Is Nothing Then
                            pVPoints = Nothing
                            pXLineZ = Nothing
                        End If
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End Try

                    ' Cancellation and progress text are checked every nStepValue lines, and sMsg
                    ' carries the status of the line just processed. A cancel here returns 0 with
                    ' exMessage set.
                    If nCountXLinesProcessed Mod nStepValue = 0 AndAlso Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            Return 0
                        End If
                        If Not pStepProg Is Nothing Then
                            pStepProg.Message = sMsg
                        End If
                    End If
                    dtLast = System.DateTime.Now.Ticks
                    pLineFeat = pFCurLines.NextFeature()
                Loop

                If Not messages Is Nothing Then
                    ' The summary reports lines processed and skipped, total vertices in and out,
                    ' and the elapsed time since dtStart.
                    sMsg = "Processed " & nCountXLinesProcessed & " of " & nFeatCount & " lines. " & nCountSkip & " lines skipped. TotalPntsIn=" & nCountXPntsIn & " TotalPntsOut=" & nCountXPntsOut & ". dt=" & ApConfigBasic.GetDSMsg(dtStart, -1, 10000000, "0.00", "s")
                    messages.AddMessage(sMsg)
                End If
            Catch ex0 As Exception
                ' This Catch reports errors from the thinning phase with the full exception text.
                ' Its Finally releases the line cursor and the hull cursor whether or not the loop
                ' finished.
                messages?.AddError(-508, ex0.ToString)
            Finally
                If Not pFCurLines Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pFCurLines)
                    pFCurLines = Nothing
                End If
                If Not pFCur Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                    pFCur = Nothing
                End If
            End Try
        Catch ex As Exception
            messages?.AddError(-370, ex.ToString)
        Finally
            ' The outer Finally hides the progressor, releases any remaining hull cursor, and
            ' flushes and releases the insert cursor. It then restores the geoprocessor options
            ' and environment values saved at the start.
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
            If Not pFCur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
            If Not itInsert Is Nothing Then
                itInsert.Flush()
                Runtime.InteropServices.Marshal.ReleaseComObject(itInsert)
                itInsert = Nothing
            End If
            If Not pGeoProc Is Nothing Then

                pGeoProc.AddOutputsToMap = bAddToMap
                pGeoProc.OverwriteOutput = bOverwriteOut
                pGeoProc.SetEnvironmentValue("SnapRaster", strSnapRasterOld)
                pGeoProc.SetEnvironmentValue("Extent", strExtentOld)

                ' In VB a Nothing string compares equal to "", so an exit before OutputZFlag was
                ' read skips this restore.
                If strZFlagOld <> "" Then

                    pGeoProc.SetEnvironmentValue("OutputZFlag", strZFlagOld)
                End If

            End If

            If Not pGPUtilities Is Nothing Then
                ' This closes the edit session that SetupEditSession opened on both outputs.
                pGPUtilities.CleanupEditSession(False)
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' When debugging, the log file location is reported so the sorted vertex listing can
            ' be found.
            If DebugLevel > 0 AndAlso Not messages Is Nothing Then
                messages.AddMessage("See log file at " & ApConfigBasic.LogFileName)
            End If
        End Try


    End Function
End Class
