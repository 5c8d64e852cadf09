' Computes length, slope and elevation attributes for selected 3D flow-path lines, and assigns
' outlet junctions to area features by following their next-downstream links. The first routine
' reads Z values at each line's ends and at two interior fractions, then writes them back to the
' line. It also replaces that line's pair of marker points in the Slp1085Point class and runs the
' AssignHydroID_archydro geoprocessing tool on that class. The second routine filters areas whose
' JUNCTIONID is null or -1, gets each one's junction from GDBHelper.OutletByNextDownID, stores it,
' and appends a log of unresolved areas. Both open an edit session before writing and clean it up
' on cancel, on error or at the end, and both return "20000" when the user cancels.
Imports System.IO
Imports System.Math

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Catalog

Partial Public Class ArcHydroOp
    '**************************************************************************************
    Public Shared Function ComputeFlowPathParametersfrom3DLine(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                            ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' Layers and fields are found by tag name through ApLayers, and UpdateFieldsIndex is
        ' called on each class's table before the tags' index values are used. On success no
        ' Return is reached, so the String result is Nothing; setup problems return "20003", a
        ' user cancel returns "20000", and messages go through exMessage.
        Dim utility As IGPUtilities2

        Dim pEditLayer As IEditLayers

        Dim LineFeatureClass As IFeatureClass
        Dim LineFeatureLayer As IFeatureLayer
        Dim LineFeature As IFeature
        Dim LineFeatureCursor As IFeatureCursor
        Dim pSelectionSet As ISelectionSet

        Dim tag As String = ""

        Dim pQueryFilter As IQueryFilter
        Dim pFL As IFeatureLayer
        Dim pFC As IFeatureClass

        Dim LongestFlowPathLayer As ApLayer

        Dim tagCol As Collection
        Dim tagString As String = ""

        Dim tag85FieldSeq As Integer
        Dim tagHydroID As Integer
        Dim FlowPath85FeatureClass As IFeatureClass
        Dim FlowPath85Feature As IFeature

        Dim tagElevUpFieldSeq As Integer
        Dim tagElevDsFieldSeq As Integer

        Dim pTrackCancel As ITrackCancel
        Dim pStepProg As IStepProgressor
        Dim lCount As Long

        Try

            Dim pFieldType As IField
            Dim pNewField As IField

            ' Create the utility variable.
            utility = New GPUtilities

            ' Supporting edit
            LongestFlowPathLayer = apLayers.GetApLayerByTagName("LongestFlowPath3D")
            LineFeatureLayer = CType(LongestFlowPathLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            LineFeatureClass = LineFeatureLayer.FeatureClass
            LongestFlowPathLayer.Fields.UpdateFieldsIndex(CType(LineFeatureClass, ITable))

            Dim tagDrainID As ApField
            Dim tagLengthMi As ApField
            Dim tagSlp1085FM As ApField
            Dim tagSlpFM As ApField
            Dim tagSlp1085 As ApField
            Dim tagSlp As ApField
            Dim tagElevUp As ApField
            Dim tagElevDs As ApField
            Dim tagElev10 As ApField
            Dim tagElev85 As ApField


            tagDrainID = LongestFlowPathLayer.Fields.GetApFieldByTagName("DRAINID")
            tagLengthMi = LongestFlowPathLayer.Fields.GetApFieldByTagName("LENGTHMI")
            tagSlp1085FM = LongestFlowPathLayer.Fields.GetApFieldByTagName("SLP1085FM")
            tagSlpFM = LongestFlowPathLayer.Fields.GetApFieldByTagName("SLPFM")
            tagSlp1085 = LongestFlowPathLayer.Fields.GetApFieldByTagName("SLP1085")
            tagSlp = LongestFlowPathLayer.Fields.GetApFieldByTagName("SLP")
            tagElevUp = LongestFlowPathLayer.Fields.GetApFieldByTagName("ELEVUP")
            tagElevDs = LongestFlowPathLayer.Fields.GetApFieldByTagName("ELEVDS")
            tagElev10 = LongestFlowPathLayer.Fields.GetApFieldByTagName("ELEV10")
            tagElev85 = LongestFlowPathLayer.Fields.GetApFieldByTagName("ELEV85")

            'Compute flow path parameters

            Dim Slp1085PointLayer As ApLayer
            Dim Slp1085FC As IFeatureClass
            Dim tagName As ApField
            Dim tagDrainID2 As ApField
            Dim tagElev As ApField
            Dim FlowPath85FC As IFeatureClass
            Dim FlowPath85F As IFeature

            Slp1085PointLayer = apLayers.GetApLayerByTagName("Slp1085Point")
            ' The point layer must resolve to a real layer; otherwise the routine stops before any
            ' line is touched.
            If Slp1085PointLayer.pLayer Is Nothing Then
                exMessage = "Could not create the Slp1085Point feature class in the target dataset."
                Return CStr(20003)
            End If
            Slp1085FC = CType(Slp1085PointLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            Slp1085PointLayer.Fields.UpdateFieldsIndex(CType(Slp1085FC, ITable))
            tagName = Slp1085PointLayer.Fields.GetApFieldByTagName("NAME")
            tagDrainID2 = Slp1085PointLayer.Fields.GetApFieldByTagName("DRAINID")
            tagElev = Slp1085PointLayer.Fields.GetApFieldByTagName("ELEV")

            ' GetLayerSelection signals success with an empty string and hands back a cursor over
            ' the features to process, with their count in lCount.
            If (Not GDBHelper.GetLayerSelection(LineFeatureLayer, LineFeatureCursor, lCount, exMessage, pSelectionSet, False) = "") Then
                exMessage = "Could not get the selection set for " & LongestFlowPathLayer.Name & ",Operation cancelled!"
                Return CStr(20003)
            End If
            Dim pSR As ISpatialReference = CType(LineFeatureClass, IGeoDataset).SpatialReference
            If pSR Is Nothing Then
                exMessage = "Please specify the spatial reference for " & LongestFlowPathLayer.Name & " and try again!"
                Return CStr(20003)
            End If
            Dim pLinearUnit As ILinearUnit
            Dim dMeterPerUnit As Double
            ' Only projected coordinate systems are accepted, because the length conversion below
            ' needs the unit's MetersPerUnit. A geographic reference, or a projected one without a
            ' linear unit, ends the routine with "20003".
            If TypeOf pSR Is IProjectedCoordinateSystem Then
                pLinearUnit = CType(pSR, IProjectedCoordinateSystem).CoordinateUnit
                If pLinearUnit Is Nothing Then
                    exMessage = "Spatial reference does not have linear unit."
                    Return CStr(20003)
                End If
                dMeterPerUnit = pLinearUnit.MetersPerUnit
            Else
                exMessage = "Please specify the spatial reference for the dataset and try again!"
                Return CStr(20003)
            End If

            ' Set the progressor
            Try
                ' The cast from ITrackCancel to IStepProgressor has its own Try. A tracker without
                ' progress support then leaves pStepProg Nothing, and the routine runs without a
                ' progress bar.
                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch ex As Exception
            End Try
            If Not pStepProg Is Nothing Then
                pStepProg.Show()
                ' With a single feature the range is left unset, and the loop below does not step
                ' either.
                If lCount > 1 Then
                    pStepProg.MaxRange = lCount * 2
                    pStepProg.MinRange = 0
                    pStepProg.Message = "Computing flow path parameters."
                    pStepProg.StepValue = 1
                    pStepProg.Position = 0
                End If
            End If

            ' Every Store on the lines and the new points happens inside this session. The cancel
            ' and error paths close it with True, and the normal path closes it with False after
            ' the loop.
            utility.SetupEditSession(CType(LineFeatureClass, IClass))
            LineFeature = LineFeatureCursor.NextFeature
            Dim cnt As Long
            cnt = 0
            Do While (Not LineFeature Is Nothing)
                cnt = cnt + 1
                If Not trackcancel Is Nothing Then
                    ' Cancel is checked before each feature, so the session is closed with True
                    ' before the routine returns.
                    If trackcancel.Continue() = False Then
                        utility.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        Return CStr(20000)
                    End If
                End If
                Dim homePt As IPoint 'home point close to 10% up flowline
                Dim Pt10 As IPoint
                Dim segColl As ICurve 'Flow line curve used to get the 10% and 85% points
                Dim dElevUp As Double 'Elevation at up stream
                Dim dElevDown As Double  'Elevation at downstream
                Dim dElev10 As Double
                Dim dElev85 As Double
                Dim dLen As Double 'Length of flow line
                Dim dLenMi As Double
                Dim dSlp As Double 'Slope
                Dim dSlp1085 As Double
                Dim dNewLen As Double 'Length of 85% up flowline
                Dim dSlpFM As Double
                Dim dSlp1085FM As Double
                homePt = New PointClass
                Pt10 = New PointClass
                ' ShapeCopy gives a geometry separate from the feature, cast to ICurve. A feature
                ' without a curve shape is skipped, but the cursor still advances.
                segColl = CType(LineFeature.ShapeCopy, ICurve)
                If Not segColl Is Nothing Then

                    Dim from10Pt As IPoint 'up stream point of the flow line
                    Dim to10Pt As IPoint 'downstream point of the flow line

                    ' With asRatio True the distance is a fraction of the curve length measured
                    ' from FromPoint, so homePt lies 90% and Pt10 lies 15% of the way along.
                    ' dElev10 is read from homePt and dElev85 from Pt10, so the shape must carry Z
                    ' values.
                    segColl.QueryPoint(esriSegmentExtension.esriNoExtension, 0.9, True, homePt)
                    segColl.QueryPoint(esriSegmentExtension.esriNoExtension, 0.15, True, Pt10)

                    from10Pt = segColl.FromPoint
                    to10Pt = segColl.ToPoint
                    dElev10 = homePt.Z
                    dElev85 = Pt10.Z
                    dElevUp = from10Pt.Z 'Z value of up stream point
                    dElevDown = to10Pt.Z 'Z value of down stream point
                    dLen = segColl.Length
                    ' The length is converted from coordinate units to meters with MetersPerUnit
                    ' and then divided by the constant to give LENGTHMI. For example, 2000 units
                    ' of a 1-meter unit gives about 1.243.
                    dLenMi = dLen * dMeterPerUnit / 1609.265467845169
                    ' The overall slope is the Z drop from FromPoint to ToPoint over the length in
                    ' coordinate units. Because this is Double division, a zero-length line gives
                    ' infinity or NaN rather than an exception.
                    dSlp = (dElevUp - dElevDown) / dLen
                    ' The interior slope divides the Z difference between the 15% and 90% points
                    ' by 75% of the length, which is the distance between them. For dLen 1000,
                    ' Pt10 Z 150 and homePt Z 120, the result is 30 / 750 = 0.04.
                    dSlp1085 = (dElev85 - dElev10) / (dLen * 0.75)

                    ' Both slopes are also stored multiplied by 5280, so 0.04 becomes 211.2.
                    dSlp1085FM = dSlp1085 * 5280
                    dSlpFM = dSlp * 5280
                    'Assign values to the layer
                    LineFeature.Value(tagLengthMi.index) = dLenMi
                    LineFeature.Value(tagSlp1085FM.index) = dSlp1085FM
                    LineFeature.Value(tagSlpFM.index) = dSlpFM
                    LineFeature.Value(tagSlp1085.index) = dSlp1085
                    LineFeature.Value(tagSlp.index) = dSlp
                    LineFeature.Value(tagElevUp.index) = dElevUp
                    LineFeature.Value(tagElevDs.index) = dElevDown
                    LineFeature.Value(tagElev10.index) = dElev10
                    LineFeature.Value(tagElev85.index) = dElev85

                    ' The line is stored before its points are created, so its attributes are
                    ' saved even if point creation then fails.
                    LineFeature.Store()
                    Dim nDrainField As Long
                    ' The line class is checked for a field named exactly DRAINID. Without it, old
                    ' points are not removed and the new points get no DRAINID.
                    nDrainField = LineFeatureClass.Fields.FindField("DRAINID")
                    'create 10% point 
                    If nDrainField <> -1 Then
                        ' Points already carrying the same DRAINID are deleted first, so a rerun
                        ' replaces each line's pair instead of adding another. The value is put
                        ' into the where clause without quotes, as a numeric comparison.
                        If Not IsDBNull(LineFeature.Value(tagDrainID.index)) Then
                            Dim pQF1 As IQueryFilter
                            pQF1 = New QueryFilter
                            pQF1.WhereClause = tagDrainID2.Name & " = " & LineFeature.Value(tagDrainID.index)
                            ApConfigWork.pApProgMgr.pUtils.Try2RemoveRecords(Slp1085FC, pQF1)
                        End If
                    End If
                    ' Each processed line gets two points: homePt tagged 10PNT with dElev10, and
                    ' Pt10 tagged 85PNT with dElev85.
                    Dim Slp1085Feature1 As IFeature = Slp1085FC.CreateFeature
                    Slp1085Feature1.Shape = homePt
                    If nDrainField <> -1 Then
                        Slp1085Feature1.Value(tagDrainID2.index) = LineFeature.Value(tagDrainID.index)
                    End If
                    Slp1085Feature1.Value(tagName.index) = "10PNT"
                    Slp1085Feature1.Value(tagElev.index) = dElev10
                    Slp1085Feature1.Store()
                    Dim Slp1085Feature2 As IFeature = Slp1085FC.CreateFeature
                    Slp1085Feature2.Shape = Pt10
                    If nDrainField <> -1 Then
                        Slp1085Feature2.Value(tagDrainID2.index) = LineFeature.Value(tagDrainID.index)
                    End If
                    Slp1085Feature2.Value(tagName.index) = "85PNT"
                    Slp1085Feature2.Value(tagElev.index) = dElev85
                    Slp1085Feature2.Store()
                End If
                'Get next feature
                LineFeature = LineFeatureCursor.NextFeature

                ' The progressor steps once per feature, and its message shows the running count.
                If Not pStepProg Is Nothing Then
                    If lCount > 1 Then
                        pStepProg.Step()
                        pStepProg.Message = "Computing flow path parameters " & cnt
                    End If
                End If
            Loop
            utility.CleanupEditSession(False)
            ' The HydroID tool runs only after the edit session has closed. It gets the point
            ' class path, OVERWRITE_NO as its second argument, and the same trackcancel so it can
            ' report progress or stop.
            Dim pGP As IGeoProcessor
            pGP = New GeoProcessor
            Dim parameters As IVariantArray = New VarArray
            parameters.Add(Slp1085PointLayer.FullDataPathFC)
            parameters.Add("OVERWRITE_NO")
            pGP.Execute("AssignHydroID_archydro", parameters, trackcancel)

        Catch ex As Exception
            ' An exception sets no return code. The session is cleaned up with True, and the
            ' message is left in exMessage for the caller.
            If Not utility Is Nothing Then
                utility.CleanupEditSession(True)
            End If
            exMessage = ex.Message
        Finally
            'be very careful turning off editing

            If Not LineFeatureCursor Is Nothing Then
                ' The cursor is a COM object, so it is released explicitly in Finally on every
                ' exit path, including the early returns.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(LineFeatureCursor)
                LineFeatureCursor = Nothing
            End If
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

        End Try

    End Function
    '**************************************************************************************
    Public Shared Function StoreAreaOutletsByNextDownstreamArea(ByVal apLayers As ApFramework.ApLayers, _
                                ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' Setup failures here return the message text itself, a cancel returns "20000", and a
        ' normal end leaves the result Nothing with any summary in exMessage.
        Dim AreaFeatureLayer As IFeatureLayer

        Dim AreaFeatureClass As IFeatureClass
        Dim AreaFeatureCursor As IFeatureCursor

        Dim AreaFeature As IFeature

        Dim AreaLayer As ApLayer
        Dim tagJunctionID As ApField
        Dim tagJunctionIDFieldSeq As Long
        Dim tagNextDownIDFieldSeq As Long

        Dim tagHydroID As ApField
        Dim tagHydroIDFieldSeq As String
        Dim tagWeightedIDFieldSeq As String

        Dim AreaIDColl As Collection
        Dim ErrorColl As Collection
        Dim iCurCode As Long

        Dim pQueryFilter As IQueryFilter
        Dim pSelectionSet As ISelectionSet
        Dim pSelSet As ISelectionSet
        Dim pCursor As ICursor
        Dim pFeatureCursor As IFeatureCursor
        Dim pWorkspace As IWorkspace

        Dim utility As IGPUtilities2
        Dim strMsg As String = ""
        Dim strTemp As String
        Dim bUseAllFeatures As Boolean

        Dim AreaMainIDStart As Long
        Dim AreaMainIDEnd As Long

        Dim tagString As String

        Dim pFL As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim HydroIDColl As Collection

        Dim tagWeightedID As ApField
        Dim WeightedIDColl As Collection

        Dim AreaWeightedID As Long
        Dim tagError As ApField

        Dim DrainIDNOColl As Collection
        Dim JunctionIDColl As Collection
        Dim AreaCol As Collection

        Dim tagReverse As ApField

        Dim iStart As Long
        Dim iEnd As Long
        Dim strStartErrorLocation As String = ""
        Dim strStartErrorNumber As String = ""

        Dim pTrackCancel As ITrackCancel
        Dim pStepProg As IStepProgressor
        Dim lCount As Long
        Dim lAreaCount As Long

        Dim tagDrainID As ApField
        Dim DrainIDColl As Collection
        Dim iFlowlineCount As Long
        Dim iOutletCount As Long

        Dim iHydroIDCount As Integer

        Dim iJunctionCount As Long
        Dim iAreaCount As Long

        Dim iOutflowAreaOID As Long
        Dim iJunctionID As Long
        Dim iAreaOID As Long
        Dim iCount As Integer
        Dim oAreaOID As Object
        Dim oOID As Object

        Dim strMessage As String
        Dim strWarningMsgs As String = ""
        Dim HydroIDNOMsg As String
        Dim DrainIDNOMsg As String
        Dim DrainPointNOMsg As String
        Dim OutletNOMsg As String
        Dim AreaNOMsg As String

        Dim strNetworkClassName As String = ""
        Dim strLogFilePath As String
        Dim strLogFileName As String = "\StoreAreaOutletErrors.log"
        Dim objFileStream As FileStream
        Dim objStreamWriter As StreamWriter

        Try

            'Create utility
            utility = New GPUtilities

            'Search on user specified AREAMAIN FeatureClass
            AreaLayer = apLayers.GetApLayerByTagName("Area")
            AreaFeatureLayer = CType(AreaLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            AreaFeatureClass = AreaFeatureLayer.FeatureClass
            AreaLayer.Fields.UpdateFieldsIndex(CType(AreaFeatureClass, ITable))
            tagJunctionID = AreaLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            tagJunctionIDFieldSeq = tagJunctionID.index

            ' Positions are kept as numbers because OutletByNextDownID takes the NEXTDOWNID and
            ' JUNCTIONID positions, while HYDROID is passed by name.
            tagNextDownIDFieldSeq = AreaLayer.Fields.GetApFieldByTagName("NEXTDOWNID").index

            tagHydroID = AreaLayer.Fields.GetApFieldByTagName("HYDROID")
            tagHydroIDFieldSeq = CType(tagHydroID.index, String)
            Dim pQF As IQueryFilter
            pQF = New QueryFilter
            ' Null and -1 both mean no junction yet. Since -1 is also what is written back when no
            ' outlet is found, failed areas are picked up again on a later run.
            pQF.WhereClause = tagJunctionID.Name & " is Null or " & tagJunctionID.Name & " = -1"
            ' After the call, bUseAllFeatures decides whether the filter runs against the whole
            ' class or against the returned selection set. The cursor is not needed and is
            ' released at once.
            strTemp = GDBHelper.GetLayerSelection(AreaFeatureLayer, pFeatureCursor, lAreaCount, exMessage, pSelectionSet, bUseAllFeatures)
            If pFeatureCursor Is Nothing = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (Not strTemp = "") Then
                exMessage = "Could not get the selection set for " & AreaLayer.Name & "."
                Return exMessage
            End If
            pWorkspace = CType(AreaFeatureClass, IDataset).Workspace
            'Get selection of features to be processed
            If bUseAllFeatures Then
                ' An ID-set selection keeps only ObjectIDs; each feature is fetched later with
                ' GetFeature.
                pSelSet = AreaFeatureClass.Select(pQF, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, pWorkspace)
                lCount = pSelSet.Count
                ' An empty filter result ends the routine with an explanatory message before any
                ' edit session is opened.
                If lCount = 0 Then
                    exMessage = "There are no features in the input " & AreaLayer.Name & " layer with " & tagJunctionID.Name & " null or equal to -1."

                    Return exMessage
                End If
            Else
                pSelSet = pSelectionSet.Select(pQF, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, pWorkspace)
                lCount = pSelSet.Count
                If lCount = 0 Then
                    exMessage = "There are no selected features in the input " & AreaLayer.Name & " layer with " & tagJunctionID.Name & " null or equal to -1."
                    Return exMessage
                End If
            End If

            Dim pEnumIDs As IEnumIDs
            Dim iFeatOID As Long

            ' Set the progressor
            Try
                If Not trackcancel Is Nothing Then
                    pStepProg = trackcancel
                End If
            Catch ex As Exception
            End Try
            If Not pStepProg Is Nothing Then
                pStepProg.Show()
                iEnd = lCount
                If iEnd > 0 Then
                    pStepProg.MaxRange = iEnd
                    pStepProg.MinRange = 0
                    pStepProg.Message = "Building Collection of Area OIDs"
                    pStepProg.StepValue = 1
                    pStepProg.Position = 0
                End If
            End If

            'Put ObjectIDs in a collection
            iStart = 0
            ' The Collection is keyed by the OID string, so each area appears once. Successful
            ' areas are removed later, leaving only the unresolved OIDs for the log.
            AreaIDColl = New Collection
            pEnumIDs = pSelSet.IDs
            pEnumIDs.Reset()
            iFeatOID = pEnumIDs.Next
            ' IEnumIDs.Next returns -1 when the IDs run out.
            Do While Not iFeatOID = -1
                If Not trackcancel.Continue() Then
                    exMessage = "Operation cancelled by the user!"
                    Return CStr(20000)
                End If
                AreaIDColl.Add(Key:=CStr(iFeatOID), Item:=iFeatOID)
                iFeatOID = pEnumIDs.Next()
                iStart = iStart + 1
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                    pStepProg.Message = "Building Collection of Area OIDs " & iStart & ".. Hit Esc to Cancel"
                End If
            Loop
            ' The session is opened only after the OID pass, so a cancel during that pass needs no
            ' edit cleanup.
            utility.SetupEditSession(CType(AreaFeatureClass, IClass))

            'Begin finding outlets for each area by NextDownID
            If AreaIDColl.Count > 0 Then
                tagString = ""
                iAreaCount = AreaIDColl.Count
                JunctionIDColl = New Collection
                AreaCol = New Collection

                iEnd = AreaIDColl.Count
                If Not pStepProg Is Nothing Then
                    If iEnd > 0 Then
                        pStepProg.MaxRange = AreaIDColl.Count
                        pStepProg.MinRange = 0
                        pStepProg.Message = "Finding Outlet by NextDownID"
                        pStepProg.StepValue = 1
                        pStepProg.Position = 0
                    End If
                End If

                iStart = 0
                For Each oAreaOID In AreaIDColl
                    'check for Cancel button
                    If Not trackcancel.Continue() Then
                        utility.CleanupEditSession(True)
                        ' On cancel the edits are abandoned with True, and the layer gets back the
                        ' selection captured at the start.
                        CType(AreaFeatureLayer, IFeatureSelection).SelectionSet = pSelectionSet
                        exMessage = "Operation cancelled by the user!"
                        Return CStr(20000)
                    End If

                    AreaFeature = AreaFeatureClass.GetFeature(CLng(oAreaOID))

                    ' iOutflowAreaOID is reset for each area so a value from the previous area
                    ' cannot leak into the error collections. iJunctionID is read after the call
                    ' as the outlet found.
                    iOutflowAreaOID = 0
                    iCurCode = GDBHelper.OutletByNextDownID(iJunctionID, AreaFeature, AreaFeatureLayer, tagNextDownIDFieldSeq, tagHydroID.Name, tagJunctionIDFieldSeq, iOutflowAreaOID, "")

                    ' For -2 the returned OID is recorded as an area whose NextDownID was null,
                    ' and for -3 as one whose downstream area was not found. For 1 the junction
                    ' from the call is kept, and any other code falls back to -1.
                    If iCurCode = -2 Then
                        iJunctionID = -1
                        If Not GDBHelper.KeyInCollection(JunctionIDColl, CStr(iOutflowAreaOID)) Then
                            JunctionIDColl.Add(Key:=CStr(iOutflowAreaOID), Item:=iOutflowAreaOID)
                        End If
                    ElseIf iCurCode = -3 Then
                        iJunctionID = -1
                        If Not GDBHelper.KeyInCollection(AreaCol, CStr(iOutflowAreaOID)) Then
                            AreaCol.Add(Key:=CStr(iOutflowAreaOID), Item:=iOutflowAreaOID)
                        End If
                    ElseIf iCurCode = 1 Then
                        ' On success the area's OID is searched by position and removed from
                        ' AreaIDColl. iCount is decremented after Remove because the following
                        ' items shift down one place.
                        iAreaOID = AreaFeature.OID
                        iCount = 0
                        For Each oOID In AreaIDColl
                            iCount = iCount + 1
                            If AreaIDColl(iCount) = iAreaOID Then
                                AreaIDColl.Remove(iCount)
                                iCount = iCount - 1
                            End If
                        Next
                    Else
                        iJunctionID = -1
                    End If

                    ' Every processed area gets a JUNCTIONID, either the junction found or -1, and
                    ' is stored immediately.
                    AreaFeature.Value(tagJunctionIDFieldSeq) = iJunctionID
                    AreaFeature.Store()
                    iStart = iStart + 1
                    If Not pStepProg Is Nothing Then
                        pStepProg.Step()
                        pStepProg.Message = "Finding Outlet By NextDownID " & iStart & ".. Hit Esc to Cancel"
                    End If
                Next

            End If

            ' After the session closes, the layer's original selection is put back so the user's
            ' selection is unchanged.
            utility.CleanupEditSession(False)
            'Restore the original selection set
            CType(AreaFeatureLayer, IFeatureSelection).SelectionSet = pSelectionSet

            If Not ErrorColl Is Nothing Then
                If ErrorColl.Count > 0 Then
                    HydroIDNOMsg = vbCrLf & vbCrLf & "The following ObjectIDs represent " & _
                    "junctions whose HydroIDs were <Null>." & vbCrLf
                    For iCount = 1 To ErrorColl.Count
                        HydroIDNOMsg = HydroIDNOMsg & ErrorColl.Item(iCount)
                        HydroIDNOMsg = HydroIDNOMsg & " "
                    Next
                End If
            End If

            If Not DrainIDNOColl Is Nothing Then
                If DrainIDNOColl.Count > 0 Then
                    DrainIDNOMsg = vbCrLf & vbCrLf & "The following " & _
                        "ObjectIDs represent areas whose DrainIDs were <Null>." & vbCrLf
                    For iCount = 1 To DrainIDNOColl.Count
                        DrainIDNOMsg = DrainIDNOMsg & DrainIDNOColl.Item(iCount)
                        DrainIDNOMsg = DrainIDNOMsg & " "
                    Next
                End If

                If DrainIDNOColl.Count = iOutletCount Then
                    strWarningMsgs = strWarningMsgs & _
                        "Warning: DrainID not populated correctly on area class" & vbCrLf
                End If
            End If

            If Not DrainIDColl Is Nothing Then
                If DrainIDColl.Count > 0 Then
                    DrainPointNOMsg = vbCrLf & vbCrLf & "The following " & _
                        "ObjectIDs represent areas for which drainage points were not " & _
                        "found." & vbCrLf
                    For iCount = 1 To DrainIDColl.Count
                        DrainPointNOMsg = DrainPointNOMsg & DrainIDColl.Item(iCount)
                        DrainPointNOMsg = DrainPointNOMsg & " "
                    Next

                End If

                If DrainIDColl.Count = iOutletCount Then
                    strWarningMsgs = strWarningMsgs & _
                        "Warning: No HydroIDs found that correspond to DrainID on area " & _
                        "class.  HydroIDs may not be populated correctly on area class." & vbCrLf
                End If
            End If

            ' Each report block lists the collected ObjectIDs after a header, separated by spaces.
            ' When that count equals the number of areas processed, a warning says the attribute
            ' may not be populated on the class.
            If Not JunctionIDColl Is Nothing Then
                If JunctionIDColl.Count > 0 Then
                    OutletNOMsg = vbCrLf & vbCrLf & "The following " & _
                        "ObjectIDs represent areas whose NextDownIDs were <Null>." & vbCrLf
                    For iCount = 1 To JunctionIDColl.Count
                        OutletNOMsg = OutletNOMsg & JunctionIDColl.Item(iCount)
                        OutletNOMsg = OutletNOMsg & " "
                    Next
                End If

                If JunctionIDColl.Count = iAreaCount Then
                    strWarningMsgs = strWarningMsgs & _
                        "Warning: NextDownID not populated correctly on area class." & vbCrLf
                End If
            End If

            If Not AreaCol Is Nothing Then
                If AreaCol.Count > 0 Then
                    AreaNOMsg = vbCrLf & vbCrLf & "The following " & _
                        "ObjectIDs represent areas for which downstream areas were not found." & vbCrLf
                    For iCount = 1 To AreaCol.Count
                        AreaNOMsg = AreaNOMsg & AreaCol.Item(iCount)
                        AreaNOMsg = AreaNOMsg & " "
                    Next
                End If

                If AreaCol.Count = iAreaCount Then
                    strWarningMsgs = strWarningMsgs & "Warning: No DrainIDs found on" & _
                        " drainage point that correspond to DrainID on area class.  " & _
                        "DrainID may not be populated correctly on area class or drainage point class." & vbCrLf
                End If
            End If

            strMessage = ""
            ' By this point AreaIDColl holds only the areas whose outlet call did not return 1.
            If (AreaIDColl.Count > 0) Then
                strMessage = strMessage & "Outlets were not assigned to the following areas" & " (ObjectID given)" & vbCrLf
                For Each oOID In AreaIDColl
                    strMessage = strMessage & CStr(oOID) & " "
                Next
            End If

            If AreaIDColl.Count > 0 Then
                'push errors into a file
                strLogFilePath = ApConfigWork.pApProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp) & strLogFileName
                strMsg = "Outlets could not be determined for some areas.  ObjectIDs for " & _
                "these areas have been written to " & strLogFilePath & vbCrLf & _
                "This list will also include any errors (such as unassigned HydroIDs) that " & _
                "the tool encountered."
                objFileStream = New FileStream(strLogFilePath, FileMode.Append, FileAccess.Write)
                objStreamWriter = New StreamWriter(objFileStream)
                objStreamWriter.WriteLine(Now.ToString)
                objStreamWriter.WriteLine(strWarningMsgs & vbCrLf & strMessage & HydroIDNOMsg & DrainIDNOMsg & DrainPointNOMsg & OutletNOMsg & AreaNOMsg & vbCrLf & vbCrLf & strStartErrorLocation)
                ' exMessage points the user to the log instead of listing every ObjectID.
                exMessage = strMsg
            End If

        Catch ex As Exception
            ' Any exception abandons the edit session with True and leaves the message in
            ' exMessage.
            utility.CleanupEditSession(True)
            exMessage = ex.Message
            'be very careful turning off editing
        Finally
            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
        End Try
        ' The writer and stream are closed after the Try block, so they are released on a normal
        ' exit and after a caught exception. Closing the writer first flushes its buffered text to
        ' the file.
        If Not objStreamWriter Is Nothing Then
            objStreamWriter.Close()
            objStreamWriter.Dispose()
            objStreamWriter = Nothing
        End If
        If Not objFileStream Is Nothing Then
            objFileStream.Close()
            objFileStream.Dispose()
            objFileStream = Nothing
        End If
        ' Any cursor references still held are released as COM objects.
        If Not pCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        If Not pFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        If Not AreaFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(AreaFeatureCursor)
            AreaFeatureCursor = Nothing
        End If
    End Function

End Class
