' Assigns each area polygon an outlet junction by spatial intersection and writes that junction's
' HydroID into the area's JUNCTIONID field, then logs the areas it could not resolve.
' StoreAreaOutletsByJunctionIntersect first collects the ObjectIDs of candidate areas, then edits
' each one inside a single edit session, calling GDBHelper.OutletByIntersect per area. That
' collection of IDs is shared state: areas that succeed are removed from it, so what remains at
' the end is the failure list. DelineateGlobalWatershed and doGlobalDelineation are thin entry
' points that pack their inputs into a Hashtable and hand off to doGlobalDelineationWork.
#Region "Imports"


Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.VisualBasic
Imports System.Math
Imports ESRI.PRIREFEN.ApHydro.GDBHelper
Imports ESRI.PRIREFEN.ApHydro.ApHydroFunctions
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO
Imports ESRI.ArcGIS.NetworkAnalysis
#End Region

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns "20000" on cancel and exMessage on early failures; otherwise the return value is
    ''' never assigned, so it is Nothing, and exMessage carries any report of unresolved areas.
    ''' </summary>
    Public Shared Function StoreAreaOutletsByJunctionIntersect(ByVal apLayers As ApLayers, ByVal bOutletInArea As Boolean, ByVal bOutletNearBoundary As Boolean, ByVal searchTolerance As Double, ByVal toleranceUnit As String, ByVal bReqUp As Boolean, ByVal bReqLengths As Boolean, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim objectIDs As ESRI.ArcGIS.esriSystem.IUID = New ESRI.ArcGIS.esriSystem.UIDClass
        Dim fcUID As ESRI.ArcGIS.esriSystem.IUID = New ESRI.ArcGIS.esriSystem.UIDClass
        Dim gpUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim stepProgressor As IStepProgressor
        Dim wshdFl As FileStream
        Dim logstrm As StreamWriter
        Dim lCount As Long
        Try

            gpUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilities

            'Get the area feature class
            Dim pAreaLayer As ApLayer = apLayers.GetApLayerByTagName("Area")
            Dim pAreaFL As ESRI.ArcGIS.Carto.IFeatureLayer = pAreaLayer.pLayer
            Dim pAreaFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pAreaFL.FeatureClass
            ' Field indexes are refreshed against the actual feature class before any
            ' ApField.index is read, so later Value(index) calls hit the right column.
            pAreaLayer.Fields.UpdateFieldsIndex(pAreaFC)
            Dim pOutletField As ApField = pAreaLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            Dim iOutletIndex As Long = pOutletField.index



            'Get the junction feature class by tag name

            Dim pOutletLayer As ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            Dim pOutletFL As ESRI.ArcGIS.Carto.IFeatureLayer = pOutletLayer.pLayer

            Dim pOutletFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pOutletFL.FeatureClass
            pOutletLayer.Fields.UpdateFieldsIndex(pOutletFC)

            ' The junction class must belong to a geometric network, because the network is read
            ' through INetworkClass further down; otherwise the method returns before any edit
            ' session is opened.
            If TypeOf pOutletFC Is INetworkClass = False Then
                exMessage = "Could not get the selection set for " & pAreaLayer.Name & "."
                Return exMessage
            End If

            Dim iOutletIDIndex As Long = pOutletLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim iUnitsPerMeter As Double
            Dim dMultiplier As Double = 1.0

            ' A result of -1 is treated as unknown units and falls back to 1.0, which leaves the
            ' tolerance in the area class's own linear units.
            iUnitsPerMeter = GDBHelper.ReturnMetersPerLinearUnit(pAreaFC, exMessage)
            If iUnitsPerMeter = -1 Then
                iUnitsPerMeter = 1.0
            End If


            Dim dTolerance As Double
            ' Converts the tolerance into map units by dividing by the meters per unit. Example:
            ' with 1 meter per unit, 10 FEET gives 10 / 3.280839895 ≈ 3.048 units; with 0.3048
            ' meters per unit, 10 METERS gives about 32.8 units. Any other unit string leaves the
            ' value unchanged.
            Select Case Trim(UCase(toleranceUnit))
                Case "METERS"
                    dMultiplier = 1.0 / iUnitsPerMeter
                Case "FEET"
                    dMultiplier = 1.0 / (iUnitsPerMeter * 3.280839895)
                Case Else
                    dMultiplier = 1.0
            End Select

            dTolerance = searchTolerance * dMultiplier


            Dim pQueryFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

            ' Only areas with no outlet yet qualify, either Null or the -1 this method writes on
            ' failure, so a rerun retries the earlier failures.
            pQueryFilter.WhereClause = pOutletField.Name & " is Null or " & pOutletField.Name & " = -1"


            Dim pSelect As ISelectionSet

            Dim iFeatCnt As Long
            Dim lAreaCount As Long
            Dim lNextDownCount As Long

            Dim pEnumfIDs As IEnumIDs
            Dim lfID As Long
            Dim exErrMessage As String

            Dim bNoSelection As Boolean

            Dim AreaSelectionSet As ISelectionSet

            ' GetLayerSelection reports through bNoSelection whether the user had anything
            ' selected; the cursor it may open is not needed and is released right away.
            exErrMessage = GDBHelper.GetLayerSelection(pAreaFL, pFCursor, iFeatCnt, exMessage, AreaSelectionSet, bNoSelection)

            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If exErrMessage <> "" Then
                exMessage = "Could not get the selection set for " & pAreaLayer.Name & "."
                Return exMessage
            End If


            Dim mworkspace As IWorkspace
            mworkspace = CType(pAreaFC, IDataset).Workspace
            Dim loopCount As Long
            ' With no selection the filter runs against the whole class; with a selection it is
            ' applied only within the selected features. Either way an empty result ends the
            ' method before any edit.
            If bNoSelection = True Then
                pSelect = CType(pAreaFC.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, mworkspace), ISelectionSet)
                loopCount = pSelect.Count
                If loopCount = 0 Then
                    exMessage = "There are no features in the input " & pAreaLayer.Name & " layer with " & pOutletField.Name & " null or equal to -1."
                    Return exMessage
                End If
            Else
                pSelect = CType(AreaSelectionSet.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, mworkspace), ISelectionSet)
                loopCount = pSelect.Count
                If loopCount = 0 Then
                    exMessage = "There are no selected features in the input " & pAreaLayer.Name & " layer with " & pOutletField.Name & " null or equal to -1."
                    Return exMessage
                End If
            End If

            ' TrackCancel is cast to IStepProgressor; if the cast fails the progressor stays
            ' Nothing and every progress update below is skipped.
            Try
                If Not trackcancel Is Nothing Then stepProgressor = trackcancel
            Catch ex As Exception

            End Try

            If Not stepProgressor Is Nothing Then
                stepProgressor.Show()
                lCount = loopCount
                If lCount > 0 Then
                    stepProgressor.MaxRange = lCount
                    stepProgressor.MinRange = 0
                    stepProgressor.Message = "Building Collection of Area OIDs"
                    stepProgressor.StepValue = 1
                    stepProgressor.Position = 0
                End If
            End If

            Dim iErrCount As Long = 0

            Dim nullAreas As New Collection

            Dim iArea As Integer = 0

            ' The ID enumerator signals its end with -1. The IDs are copied into a Collection
            ' keyed by their string form so that single entries can later be removed by index.
            pEnumfIDs = pSelect.IDs
            pEnumfIDs.Reset()
            lfID = pEnumfIDs.Next
            Do While lfID <> -1
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        ' The string "20000" is the cancel result; nothing has been edited yet at
                        ' this point, so no session needs cleanup.
                        Return CStr(20000)
                    End If
                End If

                nullAreas.Add(lfID, CStr(lfID))
                lfID = pEnumfIDs.Next

                iErrCount = iErrCount + 1

                If Not stepProgressor Is Nothing Then
                    stepProgressor.Step()
                    stepProgressor.Message = "Building Collection of Area OIDs " & iErrCount & ".. Hit Esc to Cancel"
                End If
            Loop


            Dim fVal As Object
            Dim pFeat As IFeature
            Dim pNetwork As IGeometricNetwork = CType(pOutletFL.FeatureClass, INetworkClass).GeometricNetwork

            Dim areaErrMsg As String = ""


            Dim missNextDownIDs As Collection, missNextDownAreaIDs As Collection, missDrainAreaIDs As Collection, missNextDownPtIDs As Collection


            Dim wshdPath As String
            ' The error log is placed beside the current map document and opened in append mode,
            ' so successive runs accumulate in one file, each headed by a timestamp line.
            wshdPath = ApConfigWork.pApProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp) & "\StoreAreaOutletErrors.log"
            wshdFl = New FileStream(wshdPath, FileMode.Append, FileAccess.Write)
            logstrm = New StreamWriter(wshdFl)
            logstrm.WriteLine(Now.ToString() + " - Store Area Outlets - Junction Intersect Method")

            ' All Store calls in the loop happen inside this one edit session; the three exits end
            ' it differently (False on success, True on cancel or exception).
            gpUtil.SetupEditSession(pAreaFC)

            Dim vNoOutlet As New Collection

            'search and destroy
            If Not stepProgressor Is Nothing Then
                If lCount > 0 Then
                    stepProgressor.MaxRange = lCount
                    stepProgressor.MinRange = 0
                    stepProgressor.Message = "Finding Outlet by Junction Intersect"
                    stepProgressor.StepValue = 1
                    stepProgressor.Position = 0
                End If
                ' The counter is reused as the per-area step count for the second progress phase.
                iErrCount = 0
            End If

            For Each fVal In nullAreas
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        gpUtil.CleanupEditSession(True)
                        StoreAreaOutletsByJunctionIntersect = CStr(20000)
                        GoTo CleanUpAndExit
                    End If
                End If

                pFeat = pAreaFC.GetFeature(CLng(fVal))

                'Call the OutletByIntersect shared function
                Dim lAreaOutlet As Long
                Dim failedOutlletFID As Long = 0
                ' Return codes: -2 means the intersecting junction has a Null HydroID and its
                ' ObjectID comes back in failedOutlletFID; 1 means lAreaOutlet holds the outlet
                ' found; anything else is a failure.
                Dim lDTestErr As Long = GDBHelper.OutletByIntersect(lAreaOutlet, pFeat, pOutletFL, iOutletIDIndex, dTolerance, bReqUp, bReqLengths, bOutletNearBoundary, bOutletInArea, failedOutlletFID, areaErrMsg)
                If lDTestErr = -2 Then
                    ' Collection.Add throws on a duplicate key, so a junction shared by several
                    ' areas is recorded only once.
                    If Not GDBHelper.KeyInCollection(vNoOutlet, failedOutlletFID) Then
                        vNoOutlet.Add(failedOutlletFID, failedOutlletFID)
                    End If
                    lAreaOutlet = -1
                ElseIf lDTestErr = 1 Then

                    Dim iRemoveArea As Long = pFeat.OID

                    'Delete the area found from the original collection of areas still needing outlets
                    iArea = 0

                    ' Walks the collection with a 1-based index kept in step with the enumeration,
                    ' stepping it back after a removal. Removing resolved areas here is what makes
                    ' nullAreas end up holding only the unresolved ones.
                    For Each vName2 In nullAreas
                        iArea += 1
                        If nullAreas.Item(iArea) = iRemoveArea Then
                            nullAreas.Remove(iArea)
                            iArea -= 1
                        End If
                    Next vName2
                Else
                    lAreaOutlet = -1
                End If


                If areaErrMsg <> "" Then
                    logstrm.WriteLine(s)
                End If


                ' Failures are stored as -1 rather than left Null; both still satisfy the
                ' selection filter above.
                pFeat.Value(iOutletIndex) = lAreaOutlet
                pFeat.Store()


                iErrCount = iErrCount + 1


                If Not stepProgressor Is Nothing Then
                    stepProgressor.Step()
                    stepProgressor.Message = "Finding Outlet by Junction Intersect " & iErrCount & ".. Hit Esc to Cancel"
                End If
            Next
            ' Successful completion ends the edit session with False, in contrast to the True
            ' passed on cancel and on exception.
            gpUtil.CleanupEditSession(False)
            ' Puts the layer's selection back to the set captured before processing.
            CType(pAreaFL, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet = AreaSelectionSet

            Dim exVMessage As String
            Dim exVmessage1 As String
            Dim exVmessage2 As String
            Dim exVmessage3 As String
            Dim exVmessage4 As String
            Dim exWMessage As String
            ' Builds a report section listing junction ObjectIDs found with a Null HydroID during
            ' the loop.
            If Not vNoOutlet Is Nothing Then
                If vNoOutlet.Count > 0 Then
                    exVMessage = vbCrLf & vbCrLf & "The following ObjectIDs represent junctions whose HydroIDs were <Null>." & vbCrLf
                    For i = 1 To vNoOutlet.Count
                        exVMessage = exVMessage & vNoOutlet.Item(i) & " "
                    Next
                End If
            End If

            ' These collections and the counts they are compared against are declared but never
            ' filled in this method, so these blocks do not run.
            If Not missDrainAreaIDs Is Nothing Then
                If missDrainAreaIDs.Count > 0 Then
                    exVmessage1 = vbCrLf & vbCrLf & "The following ObjectIDs represent areas whose DrainIDs were <Null>." & vbCrLf
                    For i = 1 To missDrainAreaIDs.Count
                        exVmessage1 = exVmessage1 & missDrainAreaIDs.Item(i) & " "
                    Next
                End If
                If missDrainAreaIDs.Count = lAreaCount Then
                    exWMessage = exWMessage & "Warning: DrainID not populated correctly on area class" & vbCrLf
                End If
            End If

            If Not missNextDownPtIDs Is Nothing Then
                If missNextDownPtIDs.Count > 0 Then
                    exVmessage2 = vbCrLf & vbCrLf & "The following ObjectIDs represent areas for which drainage points were not found." & vbCrLf
                    For i = 1 To missNextDownPtIDs.Count
                        exVmessage2 = exVmessage2 & missNextDownPtIDs.Item(i) & " "
                    Next
                End If
                If missNextDownPtIDs.Count = lAreaCount Then
                    exWMessage = exWMessage & "Warning: No HydroIDs found that correspond to DrainID on area class.  HydroIDs may not be populated correctly on area class." & vbCrLf
                End If
            End If


            If Not missNextDownIDs Is Nothing Then
                If missNextDownIDs.Count > 0 Then
                    exVmessage1 = vbCrLf & vbCrLf & "The following ObjectIDs represent areas whose NextDownIDs were <Null>." & vbCrLf
                    For i = 1 To missNextDownIDs.Count
                        exVmessage3 = exVmessage3 & missNextDownIDs.Item(i) & " "
                    Next
                End If
                If missNextDownIDs.Count = lNextDownCount Then
                    exWMessage = exWMessage & "Warning: NextDownID not populated correctly on area class." & vbCrLf
                End If
            End If

            If Not missNextDownAreaIDs Is Nothing Then
                If missNextDownAreaIDs.Count > 0 Then
                    exVmessage4 = vbCrLf & vbCrLf & "The following ObjectIDs represent areas for which downstream areas were not found." & vbCrLf
                    For i = 1 To missNextDownAreaIDs.Count
                        exVmessage4 = exVmessage4 & missNextDownAreaIDs.Item(i) & " "
                    Next
                End If
                If missNextDownAreaIDs.Count = lNextDownCount Then
                    exWMessage = exWMessage & "Warning: No DrainIDs found on drainage point that correspond to DrainID on area class.  DrainID may not be populated correctly on area class or drainage point class." & vbCrLf
                End If
            End If

            Dim exSMessage As String = ""
            ' Whatever is still in nullAreas after the loop is the list of areas that received -1.
            If nullAreas.Count > 0 Then
                exSMessage = exSMessage & "Outlets were not assigned to the following areas (ObjectID given)" & vbCrLf
                For Each vId In nullAreas
                    exSMessage = exSMessage + CStr(vId) & " "
                Next vId
            End If

            ' The log body and the user message are written only when at least one area failed; a
            ' fully successful run leaves just the header line in the log.
            If nullAreas.Count > 0 Then
                Dim exMes As String = "Outlets could not be determined for some areas.  ObjectIDs for these areas have been written to " & wshdPath & vbCrLf & "This list will also include any errors (such as unassigned HydroIDs) that the tool encountered."
                logstrm.WriteLine(exWMessage & vbCrLf & exSMessage & exVMessage & exVmessage1 & exVmessage2 & exVmessage3 & exVmessage4 & vbCrLf & vbCrLf & areaErrMsg)
                exMessage = exMes
            End If

            ' Leaving the Try by GoTo still runs the Finally block, so the progressor is hidden
            ' before cleanup.
            GoTo CleanUpAndExit

        Catch ex As Exception
            ' Any exception ends the edit session the same way as a cancel and returns its text in
            ' exMessage.
            gpUtil.CleanupEditSession(True)
            exMessage = ex.Message
        Finally
            If Not stepProgressor Is Nothing Then stepProgressor.Hide()
        End Try

' Reached from the normal path, from cancel inside the loop and after a caught exception; each
' resource is closed only if it was created.
CleanUpAndExit:

        If Not logstrm Is Nothing Then
            logstrm.Close()
            logstrm.Dispose()
            logstrm = Nothing
        End If
        If Not wshdFl Is Nothing Then
            wshdFl.Close()
            wshdFl.Dispose()
            wshdFl = Nothing
        End If

        If Not pFCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If
    End Function


    ''' <summary>
    ''' Splits the layers into the two global-watershed output layers and all others, then runs the
    ''' delineation from ppoint using the active map. Any exception is swallowed, leaving the result
    ''' Nothing.
    ''' </summary>
    Public Shared Function DelineateGlobalWatershed(ByVal ppoint As IPoint, ByVal apLayers As ApLayers, ByVal wshdName As String, ByVal wshdDesc As String, ByVal snapCells As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As Collections.Hashtable

        Try
            Dim hTable As Hashtable = New Hashtable
            Dim targetLayers As ApLayers = New ApLayers
            Dim globalLayers As ApLayers = New ApLayers
            Dim pL As ApLayer
            For Each pL In apLayers.Values
                ' Layers are keyed by TagName, so two layers sharing a tag would collide when
                ' added.
                If pL.TagName = "GlobalWatershed" Or pL.TagName = "GlobalWatershedPoint" Then
                    globalLayers.Add(pL, pL.TagName)
                Else
                    targetLayers.Add(pL, pL.TagName)

                End If
            Next

            ' doGlobalDelineationWork reads the two output layers from TARGETLAYERS and every
            ' other layer from GLOBALLAYERS.
            ApConfigBasic.HashtableAddValue(hTable, "GLOBALLAYERS", targetLayers, False)
            ApConfigBasic.HashtableAddValue(hTable, "TARGETLAYERS", globalLayers, False)

            DelineateGlobalWatershed = doGlobalDelineationWork(ppoint, ApConfigWork.pApProgMgr.pMap, hTable, snapCells, "", "", Nothing)

            ' The worker's status text is returned to the caller through exMessage; a missing
            ' RETURNMSG entry gives an empty string.
            exMessage = ApConfigBasic.HashtableGetString(DelineateGlobalWatershed, "RETURNMSG", "")

        Catch ex As Exception

        End Try


    End Function


    ''' <summary>
    ''' Builds a start point from raw x and y and delegates to the worker with the caller's
    ''' parameter table.
    ''' </summary>
    Public Shared Function doGlobalDelineation(ByVal x As Double, ByVal y As Double, ByVal pMap As IMap, ByVal htParams As Hashtable) As Hashtable


        Dim hTable As Hashtable = Nothing
        Try



            ' The point is created without a spatial reference, so x and y are passed through
            ' exactly as given.
            Dim startPoint As IPoint = New PointClass
            startPoint.X = x
            startPoint.Y = y

            hTable = doGlobalDelineationWork(startPoint, pMap, htParams, "", "", "", Nothing)
        Catch ex As Exception
            ' An exception is recorded in the returned table under this method's name, creating
            ' the table if the worker never produced one, so on the exception path the caller
            ' always gets a non-null table.
            If hTable Is Nothing Then hTable = New Hashtable
            ApConfigBasic.HashtableAddValue(hTable, "ApHydrofunctions.doGlobalDelineation", ex.ToString, False)
        End Try

        Return hTable
    End Function


End Class
