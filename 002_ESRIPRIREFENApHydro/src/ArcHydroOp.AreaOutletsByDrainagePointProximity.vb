' Fills the outlet junction field of polygon area features that lack one (null or -1) by calling
' GDBHelper.OutletByDrainID, which matches each area to drainage points and hydro junctions within
' a search tolerance. The function resolves field indexes on the area, junction and drainage point
' layers and converts the tolerance into map units. It collects the qualifying area ObjectIDs into
' a keyed Collection, then writes a junction value to each area inside a geoprocessing edit
' session. Areas that get an outlet are removed from that collection, so the ObjectIDs left over
' drive the error log, which is appended next to the map document. A step progressor and the
' cancel tracker are checked on every pass of both loops.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.esriSystem
Imports System.Collections.Generic
Imports System.IO
Imports SDF2XML
Imports System.Data.OleDb
Imports System.Linq


Partial Public Class ArcHydroOp


    ''' <summary>
    ''' This function stores the outlet junction ID in the area feature class.  The match is made from the DrainagePoint(s).
    ''' </summary>
    Public Shared Function StoreAreaOutletsByDrainagePointProximity(ByVal apLayers As ApFramework.ApLayers, ByVal searchTolerance As Double, ByVal toleranceUnit As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        'This function uses the input of the area feature and loops through the drainage points using a spatial search, assigning the areas
        'the HydroIDs of the junctions associated with the appropriate drainage points
        'exMessage gives the string to display to the user; the return value is less important


        Dim pStepProgressor As IStepProgressor = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim layerJunction As IFeatureLayer = Nothing
        Dim lyrLocalArea As IFeatureLayer
        Dim pCogoFeat As IFeature
        Dim hasSelection As Boolean
        Dim selCount As Long = 0
        Dim totalCount As Long = 0
        Dim layerFeatureCount As Long = 0
        Dim selectionSetLocal As ISelectionSet = Nothing
        Dim selectionSet As ISelectionSet = Nothing
        Dim pFeatClass As IFeatureClass = Nothing
        Dim bField As ApField
        Dim areaJunctionIndex As Long
        Dim junctionHydroIDindex As Long
        Dim pApLayer As ApLayer
        Dim i As Integer
        Dim junctionHydroID As Long
        Dim resultString As String
        Dim workspace As IWorkspace
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim gpObjects As IGPUtilities2
        Dim nullJunctionID As Collection = Nothing
        Dim nullDrainageID As Collection = Nothing
        Dim nullDrainagePoint As Collection = Nothing
        Dim nullNextDownID As Collection = Nothing
        Dim nullDownAreaID As Collection = Nothing
        Dim getJunctionHydroIDFromArea As Long


        Dim errorString As String = ""

        Dim shortPath As String
        Dim tempString As String
        Dim fs As FileStream
        Dim sw As StreamWriter

        Dim totalDownAreaCount As Long
        Dim lyrDrainagePoint As IFeatureLayer
        Dim pApLayerDrainagePoint As ApLayer
        Dim drainPointDrainIDIndex As Long
        Dim junctionHydroIDFieldNum As Long
        Dim pApLayerHydroJunction As ApLayer

        Try
            gpObjects = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            'get the <AreaFeature> layer from the ApLayers
            pApLayer = apLayers.GetApLayerByTagName("Area")
            lyrLocalArea = pApLayer.pLayer
            pFeatClass = lyrLocalArea.FeatureClass
            ' Field indexes must be refreshed against the live table before any index is read
            ' below, since the tag-to-field mapping alone does not know column positions.
            pApLayer.Fields.UpdateFieldsIndex(CType(pFeatClass, ITable))
            ' Get the indices for the HydroID and JunctionID fields
            junctionHydroIDindex = pApLayer.Fields.GetApFieldByTagName("HYDROID").index
            ' The JUNCTIONID field is kept whole because its name is used later to build the where
            ' clause, and its index is where the outlet value is stored.
            bField = pApLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            areaJunctionIndex = bField.index

            ' The junction and drainage point layers are only read here, for their HydroID and
            ' DrainID indexes, and are passed through to OutletByDrainID.
            pApLayerHydroJunction = apLayers.GetApLayerByTagName("HydroJunction")
            layerJunction = pApLayerHydroJunction.pLayer
            pApLayerHydroJunction.Fields.UpdateFieldsIndex(CType(layerJunction.FeatureClass, ITable))
            junctionHydroIDFieldNum = pApLayerHydroJunction.Fields.GetApFieldByTagName("HYDROID").index

            pApLayerDrainagePoint = apLayers.GetApLayerByTagName("DrainagePoint")
            lyrDrainagePoint = pApLayerDrainagePoint.pLayer
            pApLayerDrainagePoint.Fields.UpdateFieldsIndex(CType(lyrDrainagePoint.FeatureClass, ITable))
            drainPointDrainIDIndex = pApLayerDrainagePoint.Fields.GetApFieldByTagName("DRAINID").index

            Dim dblConv As Double = 1
            Dim metersPerUnit As Double

            ' A return of -1 from the helper is treated as one meter per unit, so the tolerance is
            ' handled as if the map units were meters.
            metersPerUnit = GDBHelper.ReturnMetersPerLinearUnit(CType(pFeatClass, IGeoDataset), exMessage)
            If metersPerUnit = -1 Then metersPerUnit = 1

            ' Converts the user tolerance into the area layer's linear units. For example, with
            ' feet-based data metersPerUnit is 0.3048, so 100 METERS gives dblConv = 1/0.3048 ≈
            ' 3.2808 and tol ≈ 328.08, while 100 FEET gives 1/(0.3048 × 3.280839895) ≈ 1 and tol ≈
            ' 100. Any other unit string is taken as map units.
            Select Case Trim(UCase(toleranceUnit))
                Case "METERS"
                    dblConv = 1 / metersPerUnit
                Case "FEET"
                    dblConv = 1 / (metersPerUnit * 3.280839895)
                Case Else
                    dblConv = 1
            End Select
            Dim tol As Double = searchTolerance * dblConv

            Dim qfNullOrMinusOne As IQueryFilter
            qfNullOrMinusOne = New QueryFilter
            ' With a field named JunctionID this yields "JunctionID is Null or JunctionID = -1",
            ' so only areas that still lack an outlet are processed and already assigned areas are
            ' left untouched.
            qfNullOrMinusOne.WhereClause = bField.Name & " is Null or " & bField.Name & " = -1"

            ' A non-empty return string signals failure. The cursor the helper opens is not used,
            ' so it is released at once to free the COM object.
            tempString = GDBHelper.GetLayerSelection(lyrLocalArea, pFeatCursor, layerFeatureCount, exMessage, selectionSet, hasSelection)
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If tempString <> "" Then
                exMessage = "Could not get the selection set for " & pApLayer.Name & "."
                Return exMessage
            Else
                workspace = CType(pFeatClass, IDataset).Workspace
                ' Depending on hasSelection, the null-or-minus-one filter is run either against
                ' the whole feature class or against the set returned by GetLayerSelection. In
                ' both cases an empty result stops the function with a message naming the field.
                If hasSelection Then
                    selectionSetLocal = pFeatClass.Select(qfNullOrMinusOne, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, workspace)
                    selCount = selectionSetLocal.Count
                    If selCount = 0 Then
                        exMessage = "There are no features in the input " & pApLayer.Name & " layer with " & bField.Name & " null or equal to -1."
                        Return exMessage
                    End If
                Else
                    selectionSetLocal = selectionSet.Select(qfNullOrMinusOne, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, workspace)
                    selCount = selectionSetLocal.Count
                    If selCount = 0 Then
                        exMessage = "There are no selected features in the input " & pApLayer.Name & " layer with " & bField.Name & " null or equal to -1."
                        Return exMessage
                    End If
                End If
            End If


            ' The cancel tracker may not implement IStepProgressor. A failed cast is swallowed and
            ' leaves pStepProgressor as Nothing, so every later progress call is guarded.
            Try
                If Not trackcancel Is Nothing Then
                    pStepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As System.Exception
            End Try
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Show()
                totalCount = selCount
                If totalCount > 0 Then
                    ' MaxRange takes an Integer, so the Long count is narrowed with CInt.
                    pStepProgressor.MaxRange = CInt(totalCount)
                    pStepProgressor.MinRange = 0
                    pStepProgressor.Message = "Building Collection of Area OIDs"
                    'if you want step of 2, set pStepProgressor.MaxRange = totalCount / 2
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Position = 0
                End If
            End If
            Dim counter As Long = 0
            ' Each ObjectID is keyed by its own text. Keys in a VB Collection must be unique,
            ' which holds because a selection set holds each ID once.
            Dim pOIDs As Collection = New Collection
            Dim eIDs As IEnumIDs = selectionSetLocal.IDs
            eIDs.Reset()
            Dim fID As Long = eIDs.Next
            ' IEnumIDs.Next returns -1 once the set is exhausted, which ends the loop.
            Do Until fID = -1
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        ' On cancel the return value is the code 20000 and exMessage carries the
                        ' user text. Nothing has been edited yet, so no edit session needs closing
                        ' here.
                        Return CStr(20000)
                    End If
                End If


                pOIDs.Add(fID, CStr(fID), Nothing, Nothing)
                fID = eIDs.Next
                counter = counter + 1
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Building Collection of Area OIDs " & counter & ".. Hit Esc to Cancel"
                End If
            Loop

            ' Resets the progressor for the next phase. Only the counter reset matters for the
            ' display text.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Show()
                If totalCount > 0 Then
                    pStepProgressor.MaxRange = CInt(totalCount)
                    pStepProgressor.MinRange = 0
                    pStepProgressor.Message = "Building Collection of Area OIDs"
                    'if you want step of 2, set pStepProgressor.MaxRange = totalCount / 2
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Position = 0
                End If
                counter = 0
            End If

            'setting up edit session
            gpObjects.SetupEditSession(CType(pFeatClass, ESRI.ArcGIS.Geodatabase.IClass))
            Dim totalRowsAreas As Long

            If pOIDs.Count > 0 Then
                ' The starting count is kept because pOIDs shrinks as outlets are found. The
                ' warnings below compare their tallies against this original total.
                totalRowsAreas = pOIDs.Count

                If nullJunctionID Is Nothing Then nullJunctionID = New Collection
                nullDrainageID = New Collection
                nullDrainagePoint = New Collection

                totalCount = pOIDs.Count
                If totalCount > 0 Then
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.MaxRange = pOIDs.Count
                        pStepProgressor.MinRange = 0
                        pStepProgressor.Message = "Finding Outlet by DrainID"
                        pStepProgressor.StepValue = 1
                        'set progressor position to zero
                        pStepProgressor.Position = 0
                    End If
                End If

                counter = 0
                Dim tmpInteger As Integer
                Dim OIDFlag As Long
                Dim lastEditOID As Long
                For Each drainpointOID1 As Object In pOIDs
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            gpObjects.CleanupEditSession(True)
                            Return CStr(20000) 'Operation Cancelled by user
                        End If
                    End If
                    ' OIDs were stored as Long values. CInt narrows them for GetFeature and would
                    ' throw into the Catch for an ID beyond the Integer range.
                    pCogoFeat = pFeatClass.GetFeature(CInt(CLng(drainpointOID1)))

                    ' lastEditOID is reset before each call, so whatever it holds afterwards
                    ' belongs to this area.
                    lastEditOID = 0
                    OIDFlag = GDBHelper.OutletByDrainID(junctionHydroID, pCogoFeat, junctionHydroIDindex, lyrDrainagePoint, drainPointDrainIDIndex, tol, layerJunction, junctionHydroIDFieldNum, lastEditOID)
                    ' Negative flags mark failures. With -2 the OID goes into nullDrainageID by
                    ' plain Add with no key check, unlike -3 and -4, which skip OIDs already
                    ' listed. Every failure, and any flag other than 1, stores -1 in the area.
                    If OIDFlag = -2 Then
                        junctionHydroID = -1
                        nullDrainageID.Add(lastEditOID, CStr(lastEditOID), Nothing, Nothing)
                    ElseIf OIDFlag = -3 Then
                        junctionHydroID = -1
                        If Not GDBHelper.KeyInCollection(nullJunctionID, CStr(lastEditOID)) Then nullJunctionID.Add(lastEditOID, CStr(lastEditOID), Nothing, Nothing)
                    ElseIf OIDFlag = -4 Then
                        junctionHydroID = -1
                        If Not GDBHelper.KeyInCollection(nullDrainagePoint, CStr(lastEditOID)) Then nullDrainagePoint.Add(lastEditOID, CStr(lastEditOID), Nothing, Nothing)
                    Else
                        ' On success the area's OID is removed from pOIDs by scanning its 1-based
                        ' positions. The index steps back after each removal so the next element
                        ' is not skipped. Whatever remains in pOIDs afterwards is the list of
                        ' areas without an outlet.
                        If OIDFlag = 1 Then
                            getJunctionHydroIDFromArea = pCogoFeat.OID
                            tmpInteger = 0
                            For Each OIDValue As Object In pOIDs
                                tmpInteger = tmpInteger + 1
                                If pOIDs(tmpInteger) = getJunctionHydroIDFromArea Then
                                    pOIDs.Remove(tmpInteger)
                                    tmpInteger = tmpInteger - 1
                                End If
                            Next OIDValue
                        Else
                            junctionHydroID = -1
                        End If
                    End If

                    ' Each visited area is written, either with the junction value left after the
                    ' call or with -1. Store commits it within the edit session.
                    pCogoFeat.Value(areaJunctionIndex) = junctionHydroID
                    pCogoFeat.Store()

                    ' Update the ProgresssBar
                    counter = counter + 1
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Step()
                        pStepProgressor.Message = "Finding Outlet by DrainID " & counter & ".. Hit Esc to Cancel"
                    End If
                Next drainpointOID1
            End If
            gpObjects.CleanupEditSession(False)

            'restore previous selection
            CType(lyrLocalArea, IFeatureSelection).SelectionSet = selectionSet

            ' Each null list becomes a text block headed by two blank lines, with the IDs
            ' separated by spaces. For example, junction OIDs 12 and 40 give "… were <Null>."
            ' followed by "12 40 ".
            Dim nullJunctionIDError As String = ""
            If Not nullJunctionID Is Nothing Then
                If nullJunctionID.Count > 0 Then
                    nullJunctionIDError = (ControlChars.CrLf & ControlChars.CrLf & "The following ObjectIDs represent junctions whose HydroIDs were <Null>." & ControlChars.CrLf)
                    For i = 1 To nullJunctionID.Count
                        nullJunctionIDError = nullJunctionIDError & nullJunctionID.Item(i) & " "
                    Next
                End If
            End If

            Dim nullDrainageIDError As String = ""
            If Not nullDrainageID Is Nothing Then
                If nullDrainageID.Count > 0 Then
                    nullDrainageIDError = (ControlChars.CrLf & ControlChars.CrLf & "The following ObjectIDs represent areas whose DrainIDs were <Null>." & ControlChars.CrLf)
                    For i = 1 To nullDrainageID.Count
                        nullDrainageIDError = nullDrainageIDError & nullDrainageID.Item(i) & " "
                    Next
                End If
                ' A warning is added only when every processed area failed the same way. For
                ' example, if 50 areas were processed and all 50 hit flag -2, the count equals
                ' totalRowsAreas.
                If nullDrainageID.Count = totalRowsAreas Then
                    resultString = resultString & "Warning: DrainID not populated correctly on area class" & ControlChars.CrLf
                End If
            End If

            Dim nullDrainagePointError As String = ""
            If Not nullDrainagePoint Is Nothing Then
                If nullDrainagePoint.Count > 0 Then
                    nullDrainagePointError = (ControlChars.CrLf & ControlChars.CrLf & "The following ObjectIDs represent areas for which drainage points were not found." & ControlChars.CrLf)
                    For i = 1 To nullDrainagePoint.Count
                        nullDrainagePointError = nullDrainagePointError & nullDrainagePoint.Item(i) & " "
                    Next
                End If
                If nullDrainagePoint.Count = totalRowsAreas Then
                    resultString = resultString & "Warning: No HydroIDs found that correspond to DrainID on area class.  HydroIDs may not be populated correctly on area class." & ControlChars.CrLf
                End If
            End If

            Dim nullNextDownIDError As String = ""
            If Not nullNextDownID Is Nothing Then
                If nullNextDownID.Count > 0 Then
                    nullDrainageIDError = (ControlChars.CrLf & ControlChars.CrLf & "The following ObjectIDs represent areas whose NextDownIDs were <Null>." & ControlChars.CrLf)
                    For i = 1 To nullNextDownID.Count
                        nullNextDownIDError = nullNextDownIDError & nullNextDownID.Item(i) & " "
                    Next
                End If
                If nullNextDownID.Count = totalDownAreaCount Then
                    resultString = resultString & "Warning: NextDownID not populated correctly on area class." & ControlChars.CrLf
                End If
            End If

            Dim nullDownAreaIDError As String = ""
            If Not nullDownAreaID Is Nothing Then
                If nullDownAreaID.Count > 0 Then
                    nullDownAreaIDError = (ControlChars.CrLf & ControlChars.CrLf & "The following ObjectIDs represent areas for which downstream areas were not found." & ControlChars.CrLf)
                    For i = 1 To nullDownAreaID.Count
                        nullDownAreaIDError = nullDownAreaIDError & nullDownAreaID.Item(i) & " "
                    Next
                End If
                If nullDownAreaID.Count = totalDownAreaCount Then
                    resultString = resultString & "Warning: No DrainIDs found on drainage point that correspond to DrainID on area class.  DrainID may not be populated correctly on area class or drainage point class." & ControlChars.CrLf
                End If
            End If

            ' Lists the areas still in pOIDs, meaning those that never received flag 1, as
            ' space-separated ObjectIDs.
            Dim errorListString As String
            errorListString = ""
            If pOIDs.Count > 0 Then
                errorListString = errorListString & "Outlets were not assigned to the following areas (ObjectID given)" & ControlChars.CrLf
                For Each OIDValue As Object In pOIDs
                    errorListString = errorListString & CStr(OIDValue) & " "
                Next
            End If

            Dim errorMessageError As String
            If pOIDs.Count > 0 Then
                ' The log sits beside the map document and is opened in Append mode, so each run
                ' adds a timestamped entry instead of overwriting earlier ones.
                shortPath = ApConfigWork.pApProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp) & "\StoreAreaOutletErrors.log"

                errorMessageError = "Outlets could not be determined for some areas.  ObjectIDs for these areas have been written to " & shortPath & ControlChars.CrLf & "This list will also include any errors (such as unassigned HydroIDs) that the tool encountered."

                fs = New FileStream(shortPath, FileMode.Append, FileAccess.Write)
                sw = New StreamWriter(fs)

                sw.WriteLine(Now.ToString)
                ' resultString may never have been assigned. VB string concatenation treats
                ' Nothing as an empty string, so the join still succeeds.
                sw.WriteLine(resultString & ControlChars.CrLf & errorListString & nullJunctionIDError & nullDrainageIDError & nullDrainagePointError & nullNextDownIDError & nullDownAreaIDError & ControlChars.CrLf & ControlChars.CrLf & errorString)

                exMessage = errorMessageError
            End If

        Catch ex As Exception
            ' Any exception closes the edit session with True and passes the exception text back
            ' through exMessage.
            gpObjects.CleanupEditSession(True)
            exMessage = ex.Message
        Finally
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
        End Try

        ' The writer and stream are closed after the Try block, so a partially written log is
        ' still flushed when an exception occurred. The writer is closed first because it buffers
        ' on top of the file stream.
        If Not sw Is Nothing Then
            sw.Close()
            sw.Dispose()
            sw = Nothing
        End If
        If Not fs Is Nothing Then
            fs.Close()
            fs.Dispose()
            fs = Nothing
        End If
        If Not pCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        If Not pFeatCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing
        End If

    End Function

End Class
