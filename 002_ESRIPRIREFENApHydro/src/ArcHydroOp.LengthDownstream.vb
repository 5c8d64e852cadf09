' Writes a downstream length into a LengthDown field on the rows of geometric-network layers, with
' one routine for edge layers and one for simple junction layers. Both follow the same order. They
' make sure the field exists on each qualifying layer, resolve the geometric network from the
' layer's feature dataset, and map each edge class's ObjectClassID to the index of its length
' field. They then walk each layer's rows inside an edit session and store a value obtained from
' NetworkHelper.CalcDSLength. An edge gets the ApMin summary of the values at its end junctions,
' cached per junction within a layer, while a junction gets the value computed at its own element.
' Each routine returns a status string and puts the matching text in exMessage.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns the success text, "20000" after a user cancel, "20003" when CalcDSLength sets
    ''' bCalcError, or the exception text when anything throws; exMessage carries the message for
    ''' each of these outcomes.
    ''' </summary>
    Public Shared Function CalculateLengthDownstreamForEdges(ByVal apLayers As ApFramework.ApLayers, ByVal lengthField As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pUID As New UID
        CalculateLengthDownstreamForEdges = ""
        'open an editing session
        Dim pEditor As IWorkspaceEdit
        Dim pNetwork As INetwork
        Dim pUtilityNetwork As IUtilityNetwork
        Dim pGeoNetwork As IGeometricNetwork = Nothing
        Const comID As Integer = 8
        Dim pEdgeCursor As ICursor = Nothing
        Dim pOIDIndex As Long
        Dim pNetworkEIDIndex As Long
        Dim pFeature As IFeature
        Dim pEID As Long
        Dim pEdgeFC As IFeatureClass
        Dim pJEID As Long
        Dim pGPUtilities2 As IGPUtilities2
        Dim pSField As String
        Dim pContainerFC As IFeatureClassContainer
        Dim lastFieldIdx As Long
        Dim layercount As Long = 0
        Dim lengthDownField As String

        Dim bNoSelection As Boolean = False
        Dim bCalcError As Boolean = False
        Dim pStep As IStepProgressor
        Dim pAOIFLs As New ApFramework.dCollection
        Dim pFeadcollection As New ApFramework.dCollection
        Dim pLengthdown As Double
        Dim pFromLength As Double
        Dim pToLength As Double
        Dim iCount As Long

        Try
            Dim aGPUtils As IGPUtilities2
            aGPUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            'select all the edges in the selected ap modelnexus layers


            '
            'FIND THE GEOMETRIC NETWORK (or the network) that corresponds to the 
            'selected edge features 
            '


            Dim pEnumLayer As IEnumLayer
            Dim m_sMinRiverLengthField As String
            Dim m_sMinDrainAreaField As String


            Dim pApLayer As ApFramework.ApLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pNwkColl As ApFramework.dCollection
            Dim currentLayerName As String
            Dim pDataset As IDataset
            Dim pApUtils As New ApFramework.ApUtilsGen
            Dim pGeoDataset2 As IGeoDataset
            Dim pGeometricNetwork As IGeometricNetwork = Nothing
            Dim pNetworkCollection As INetworkCollection
            Dim pContainer As ESRI.ArcGIS.Geodatabase.IFeatureClassContainer
            Dim fc As IFeatureClass

            ' lengthDownField is never assigned before this test, and VB treats a Nothing string
            ' as equal to "", so the field looked up is always "LengthDown".
            If lengthDownField = "" Then
                lengthDownField = "LengthDown"
            End If

            ' An empty lengthField falls back to shape_length; this is the field located in every
            ' edge class of the network when the class map is built below.
            If lengthField = "" Then
                lengthField = "shape_length"
            End If


            iCount = 0
            For Each pApLayer In apLayers.Values
                pFeatureLayer = pApLayer.pLayer
                pFeatureClass = pFeatureLayer.FeatureClass

                ' Only simple and complex edge layers are prepared and queued; any other layer is
                ' skipped entirely, including for network resolution.
                If (pFeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge) Or _
                   (pFeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge) Then
                    pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
                    ' The index is read both before and after AddFieldGP, so a layer whose field
                    ' already exists keeps a valid index even if the add reports failure; only
                    ' layers ending with an index above -1 are queued, keyed by layer name.
                    lastFieldIdx = pFeatureClass.Fields.FindField(lengthDownField)
                    '  AddField for "LENGTHDOWN" 
                    If GDBHelper.AddFieldGP(pApLayer, "LENGTHDOWN", exMessage) = False Then
                        System.Diagnostics.Debug.Print("LengthDown field could not be created in " & pApLayer.Name & "." & vbCrLf & "Ignoring this layer!")
                    Else
                        lastFieldIdx = pFeatureClass.Fields.FindField(lengthDownField)
                    End If
                    If lastFieldIdx > -1 Then pAOIFLs.Add(pFeatureLayer, pFeatureLayer.Name)

                    '
                    ' Add LengthDown Field; continue
                    '

                    pNetworkCollection = pFeatureClass.FeatureDataset
                    ' Cast the feature dataset to the INetworkCollection interface.

                    Try
                        ' With one network it is taken directly. With several, the first one whose
                        ' container holds a class by this layer's class name wins, and a
                        ' ClassByName error only moves on to the next network. With none,
                        ' pGeoNetwork keeps whatever an earlier layer set. The network resolved
                        ' for the last edge layer is then used for every layer.
                        If pNetworkCollection.GeometricNetworkCount = 1 Then
                            pGeoNetwork = pNetworkCollection.GeometricNetwork(0)
                        ElseIf pNetworkCollection.GeometricNetworkCount > 1 Then
                            For iCount = 0 To pNetworkCollection.GeometricNetworkCount - 1
                                pContainer = pNetworkCollection.GeometricNetwork(iCount)
                                Try
                                    If pContainer.ClassByName(CType(pFeatureClass, IDataset).Name) Is Nothing Then
                                    Else
                                        pGeoNetwork = pNetworkCollection.GeometricNetwork(iCount)
                                        Exit For
                                    End If

                                Catch ex As Exception

                                End Try

                            Next
                        Else
                            exMessage = "No network found for feature class " & pFeatureLayer.Name & "."
                        End If
                        ' pNetwork is the network GetFeatureEIDs2 later uses to turn features into
                        ' edge elements; any exception here, including one from a Nothing
                        ' pGeoNetwork, is dropped by the empty Catch.
                        pNetwork = pGeoNetwork.Network
                        pUtilityNetwork = pNetwork
                    Catch
                    End Try
                End If
            Next pApLayer
            Dim pOIDFieldIdx As Long
            iCount = 0
            ' pContainer now views the resolved network; if no edge layer resolved one, reading
            ' ClassCount throws and the run ends in the outer Catch, returning the exception text.
            pContainer = pGeoNetwork
            For iCount = 0 To pContainer.ClassCount - 1
                fc = pContainer.Class(iCount)
                If (fc.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge) Or _
                  (fc.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge) Then
                    ' Maps each edge class, keyed by its ObjectClassID as a string, to the
                    ' position of lengthField in that class, or -1 where the class lacks it; for
                    ' example a class with ID 5 whose shape_length is at index 7 is stored as 7
                    ' under "5". This map is passed unchanged to every CalcDSLength call.
                    pOIDFieldIdx = fc.Fields.FindField(lengthField)
                    pFeadcollection.Add(pOIDFieldIdx, CStr(fc.ObjectClassID))
                End If
            Next


            Dim pFeatureCursor As IFeatureCursor
            Dim pFeatureLayerTable As ITable
            Dim pJuncFilter As ISpatialFilter
            Dim pJuncFeature As IFeature
            Dim pJunctionFCursor As IFeatureCursor
            Dim pEIDs As IEnumNetEID
            Dim pEdgeFeature As IFeature
            Dim pJunctionEIDs As IEnumNetEID
            Dim pJunctionEID As Long
            Dim pFromEID As Long
            Dim pToEID As Long
            Dim pEdgeEID As Long
            Dim junctionLengths() As Double
            Dim pFromLengthDown As Double
            Dim pToLengthDown As Double
            Dim globalIterator As Long
            Dim localIterator As Integer
            Dim minLengthDown As Double
            Dim pEdgeEnumNetEID As IEnumNetEID
            Dim pEdgeEIDCounter As Long
            Dim pJunctionEIDCounter As Long
            Dim pLengthDownColl As Collection

            Dim pOIDField As Long

            ' Each queued layer gets its own cursor, junction cache and edit session; the cursor
            ' is released at the end of each pass so the next layer starts with none held.
            For Each iPFeatureLayer As IFeatureLayer In pAOIFLs
                pFeatureLayerTable = iPFeatureLayer
                lastFieldIdx = pFeatureLayerTable.Fields.FindField(lengthDownField)
                ' Set up our cursor
                GDBHelper.GetCursorSelNoSel(pFeatureLayerTable, pEdgeCursor, layercount, bNoSelection)

                If layercount > 0 Then
                    ' Set up dependent level
                    Dim dependentLevel As Integer = 2
                    ' pLengthDownColl caches one computed downstream length per junction EID for
                    ' this layer only, so a junction shared by several edges is passed to
                    ' CalcDSLength once per layer.
                    pLengthDownColl = New Collection

                    ' Set the progress bar properties
                    If Not pStep Is Nothing Then
                        If layercount > 0 Then
                            ' MaxRange equals the row count, so one Step per stored row brings the
                            ' bar to its end.
                            pStep.MaxRange = layercount
                            pStep.MinRange = 0
                            pStep.Message = "Calculating Length Downstream"
                            pStep.StepValue = 1
                            pStep.Position = 0
                        End If
                        pStep.Show() ' show the dialog
                    End If

                    ' Set up an IWorkspaceEdit Interface
                    Dim pDSet As IDataset = pFeatureClass
                    pEditor = pDSet.Workspace
                    ' Registration as versioned is attempted before editing starts;
                    ' StartEditing(False) opens the session without undo/redo, and a single edit
                    ' operation wraps every row of the layer.
                    pApUtils.Try2RegisterAsVersioned(pDSet, True)
                    pEditor.StartEditing(False)
                    pEditor.StartEditOperation()

                    Dim pEdgeCount As Long = 0
                    pFeature = pEdgeCursor.NextRow
                    While Not pFeature Is Nothing
                        pEdgeCount = pEdgeCount + 1
                        If Not trackcancel Is Nothing Then
                            If trackcancel.Continue = False Then
                                exMessage = "Operation cancelled by the user!"
                                ' Cancelling saves the rows stored so far and ends the edit
                                ' session, as the end of the layer does; the Finally block still
                                ' releases the cursor, network and editor.
                                pEditor.StopEditOperation()
                                pEditor.StopEditing(True)
                                Return CStr(20000)
                            End If
                        End If
                        ' Per-edge state is reset here, and the counter starts at -1 so the first
                        ' collected junction value lands in slot 0 of junctionLengths.
                        pJunctionEIDCounter = -1
                        minLengthDown = 0
                        ReDim junctionLengths(0)
                        ' A complex edge can map to several edge elements, and both ends of each
                        ' element are gathered, so N elements contribute up to 2N values to
                        ' junctionLengths.
                        pEdgeEnumNetEID = NetworkHelper.GetFeatureEIDs2(pFeature, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, pNetwork)
                        For pEdgeEIDCounter = 1 To pEdgeEnumNetEID.Count
                            pEdgeEID = pEdgeEnumNetEID.Next
                            ' The False and True calls give the two ends of the element, kept as
                            ' pFromEID and pToEID; each end is read from the cache first and
                            ' passed to CalcDSLength only on a miss.
                            pFromEID = NetworkHelper.GetEndJunctionEID(pEdgeEID, pGeoNetwork, False)
                            ' Testing the key before adding also keeps Collection.Add from
                            ' raising, since a VB Collection rejects a key it already holds.
                            If GDBHelper.KeyInCollection(pLengthDownColl, CStr(pFromEID)) = True Then
                                minLengthDown = pLengthDownColl.Item(CStr(pFromEID))
                                pJunctionEIDCounter = pJunctionEIDCounter + 1
                                ReDim Preserve junctionLengths(pJunctionEIDCounter)
                                junctionLengths(pJunctionEIDCounter) = minLengthDown
                            ElseIf pFromEID <> 0 Then
                                minLengthDown = NetworkHelper.CalcDSLength(pFromEID, pGeoNetwork, dependentLevel, True, pFeadcollection, 0, bCalcError)
                                If bCalcError = True Then
                                    exMessage = "An error occurred while processing JunctionEID " & CStr(pFromEID)
                                    pEditor.StopEditOperation()
                                    pEditor.StopEditing(False)
                                    Return CStr(20003)
                                Else
                                    pJunctionEIDCounter = pJunctionEIDCounter + 1
                                    ReDim Preserve junctionLengths(pJunctionEIDCounter)
                                    junctionLengths(pJunctionEIDCounter) = minLengthDown
                                    ' The cache is filled only after a successful calculation. Any
                                    ' failure aborts the whole run with "20003" instead of writing
                                    ' a partial value, discarding the layer's edits as the Catch does.
                                    pLengthDownColl.Add(minLengthDown, CStr(pFromEID))
                                End If
                            End If
                            ' The second end follows the same cache-then-compute steps; on an
                            ' element whose two ends are the same junction, this lookup hits the
                            ' entry the first end just added.
                            pToEID = NetworkHelper.GetEndJunctionEID(pEdgeEID, pGeoNetwork, True)
                            If GDBHelper.KeyInCollection(pLengthDownColl, CStr(pToEID)) = True Then
                                minLengthDown = pLengthDownColl.Item(CStr(pToEID))
                                pJunctionEIDCounter = pJunctionEIDCounter + 1
                                ReDim Preserve junctionLengths(pJunctionEIDCounter)
                                junctionLengths(pJunctionEIDCounter) = minLengthDown
                            ElseIf pToEID <> 0 Then
                                minLengthDown = NetworkHelper.CalcDSLength(pToEID, pGeoNetwork, dependentLevel, True, pFeadcollection, 0, bCalcError)
                                If bCalcError = True Then
                                    exMessage = "An error occurred while processing JunctionEID " & CStr(pToEID)
                                    pEditor.StopEditOperation()
                                    pEditor.StopEditing(False)
                                    Return CStr(20003)
                                Else
                                    pJunctionEIDCounter = pJunctionEIDCounter + 1
                                    ReDim Preserve junctionLengths(pJunctionEIDCounter)
                                    junctionLengths(pJunctionEIDCounter) = minLengthDown
                                    pLengthDownColl.Add(minLengthDown, CStr(pToEID))
                                End If
                            End If
                        Next pEdgeEIDCounter


                        ' The ApMin summary of the counter+1 collected values is stored only when
                        ' at least two were gathered. For example, ends at 120.5 and 80.0 leave
                        ' the counter at 1, so both values are summarized. An edge with exactly
                        ' one nonzero end leaves the counter at 0 and stores 0, as does an edge
                        ' with none.
                        If pJunctionEIDCounter > 0 Then minLengthDown = GDBHelper.GetStatistics(junctionLengths, pJunctionEIDCounter + 1, ApHydroConfig.ApSummarizeOperation.ApMin) Else minLengthDown = 0

                        ' lastFieldIdx was looked up on this layer's own table at the start of the
                        ' pass, so the value goes into this layer's LengthDown column.
                        pFeature.Value(lastFieldIdx) = minLengthDown
                        pFeature.Store()
                        ' The next row is fetched before the progress step, so the While test ends
                        ' the loop as soon as the cursor returns Nothing.
                        pFeature = pEdgeCursor.NextRow

                        If Not pStep Is Nothing Then
                            pStep.Step()
                            pStep.Message = "Calculating Length Downstream " & pEdgeCount & ".. Hit Esc to Cancel"
                        End If
                    End While
                    ' Reaching the end of the rows closes the operation and saves the layer's
                    ' edits.
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(True)
                End If

                ' go to the next source layer
                If Not pEdgeCursor Is Nothing Then
                    Call Marshal.ReleaseComObject(pEdgeCursor)
                    pEdgeCursor = Nothing
                End If
                ' Dropping the cache here means a junction shared by edges in different layers is
                ' computed again for each layer.
                pLengthDownColl = Nothing
                pEdgeEnumNetEID = Nothing
                minLengthDown = 0
            Next iPFeatureLayer

            CalculateLengthDownstreamForEdges = "Calculate Length Downstream for Edges completed successfully!"
        Catch ex As Exception
            ' On any exception an open edit session is ended without saving, and the full
            ' exception text becomes both exMessage and the return value.
            If pEditor Is Nothing = False Then
                If pEditor.IsBeingEdited = True Then
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(False)
                End If
            End If
            exMessage = ex.ToString
            CalculateLengthDownstreamForEdges = ex.ToString
        Finally
            ' The Finally block runs on every exit, including the 20000 and 20003 returns, so the
            ' cursor left open by an early return is released here.
            If Not pEdgeCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pEdgeCursor)
                pEdgeCursor = Nothing
            End If
            If pGeoNetwork Is Nothing = False Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If
            If pStep Is Nothing = False Then pStep.Hide()
            If pEditor Is Nothing = False Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pEditor)
                pEditor = Nothing
            End If
            ' Pumping messages, then forcing a collection and waiting for finalizers, lets the
            ' released COM wrappers finish before the call returns.
            Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

    ''' <summary>
    ''' Writes to each row of every simple-junction layer the downstream length CalcDSLength gives
    ''' for its junction element, with the same return codes as the edge routine. No cache is kept,
    ''' since each row maps to a single junction element.
    ''' </summary>
    Public Shared Function CalculateLengthDownstreamForJunctions(ByVal apLayers As ApFramework.ApLayers, ByVal lengthField As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pUID As New UID
        CalculateLengthDownstreamForJunctions = ""
        'open an editing session
        Dim pEditor As IWorkspaceEdit
        Dim pJunctionCursor As ICursor
        Dim pUtilityNetwork As IUtilityNetwork
        Dim pGeoNetwork As IGeometricNetwork = Nothing
        Const comID As Integer = 8
        Dim pFeadcollection As New ApFramework.dCollection
        Dim pEdgeCursor As ICursor = Nothing
        Dim pOIDIndex As Long
        Dim pNetworkEIDIndex As Long
        Dim pFeature As IFeature
        Dim pEID As Long
        Dim pEdgeFC As IFeatureClass
        Dim pJEID As Long
        Dim pGPUtilities2 As IGPUtilities2
        Dim pSField As String
        Dim pContainerFC As IFeatureClassContainer
        Dim lastFieldIdx As Long
        Dim layercount As Long = 0
        Dim lengthDownField As String
        Dim bNoSelection As Boolean = False
        Dim bCalcError As Boolean = False
        Dim pStep As IStepProgressor
        Dim pAOIFLs As New Collection

        Try
            Dim aGPUtils As IGPUtilities2
            aGPUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            'select all the edges in the selected ap modelnexus layers

            '
            'FIND THE GEOMETRIC NETWORK (or the network) that corresponds to the 
            'selected edge features 
            '


            Dim pEnumLayer As IEnumLayer
            Dim m_sMinRiverLengthField As String
            Dim m_sMinDrainAreaField As String


            Dim pApLayer As ApFramework.ApLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pNwkColl As ApFramework.dCollection
            Dim currentLayerName As String
            Dim pDataset As IDataset
            Dim pApUtils As New ApFramework.ApUtilsGen
            Dim pGeoDataset2 As IGeoDataset
            Dim pGeometricNetwork As IGeometricNetwork = Nothing
            Dim pNetworkCollection As INetworkCollection
            Dim pContainer As ESRI.ArcGIS.Geodatabase.IFeatureClassContainer
            Dim fc As IFeatureClass
            Dim iCount As Integer
            Dim pOIDFieldIdx As Long

            ' As in the edge routine, lengthDownField is unassigned here, so it always becomes
            ' "LengthDown".
            If lengthDownField = "" Then
                lengthDownField = "LengthDown"
            End If

            If lengthField = "" Then
                lengthField = "shape_length"
            End If


            iCount = 0
            For Each pApLayer In apLayers.Values
                pFeatureLayer = pApLayer.pLayer
                pFeatureClass = pFeatureLayer.FeatureClass

                ' Only simple junction layers are queued, and pAOIFLs here is a plain Collection
                ' filled without keys, so two layers with the same name are both kept.
                If pFeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleJunction Then
                    pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)
                    lastFieldIdx = pFeatureClass.Fields.FindField(lengthDownField)
                    '  AddField for "LENGTHDOWN" 
                    If GDBHelper.AddFieldGP(pApLayer, "LENGTHDOWN", exMessage) = False Then
                        System.Diagnostics.Debug.Print("LengthDown field could not be created in " & pApLayer.Name & "." & vbCrLf & "Ignoring this layer!")
                    Else
                        lastFieldIdx = pFeatureClass.Fields.FindField(lengthDownField)
                    End If
                    If lastFieldIdx > -1 Then pAOIFLs.Add(pFeatureLayer)

                    '
                    ' Add LengthDown Field; continue
                    '

                    pNetworkCollection = pFeatureClass.FeatureDataset
                    ' Cast the feature dataset to the INetworkCollection interface.

                    Try
                        ' pGeoNetwork is resolved by the same rules as in the edge routine, so the
                        ' network found for the last junction layer is the one every junction
                        ' layer is measured on.
                        If pNetworkCollection.GeometricNetworkCount = 1 Then
                            pGeoNetwork = pNetworkCollection.GeometricNetwork(0)
                        ElseIf pNetworkCollection.GeometricNetworkCount > 1 Then
                            For iCount = 0 To pNetworkCollection.GeometricNetworkCount - 1
                                pContainer = pNetworkCollection.GeometricNetwork(iCount)
                                Try
                                    If pContainer.ClassByName(CType(pFeatureClass, IDataset).Name) Is Nothing Then
                                    Else
                                        pGeoNetwork = pNetworkCollection.GeometricNetwork(iCount)
                                        Exit For
                                    End If

                                Catch ex As Exception

                                End Try

                            Next
                        Else
                            exMessage = "No network found for feature class " & pFeatureLayer.Name & "."
                        End If
                        pUtilityNetwork = pGeoNetwork.Network
                    Catch
                    End Try
                End If
            Next pApLayer
            Dim pFeadsiterator As Long
            iCount = 0
            ' The edge-class length-field map is built exactly as in the edge routine, because the
            ' same map is handed to CalcDSLength for each junction.
            pContainer = pGeoNetwork
            For iCount = 0 To pContainer.ClassCount - 1
                fc = pContainer.Class(iCount)
                If (fc.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge) Or _
                  (fc.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge) Then
                    pOIDFieldIdx = fc.Fields.FindField(lengthField)
                    pFeadcollection.Add(pOIDFieldIdx, CStr(fc.ObjectClassID))
                End If
            Next

            Dim pFeatureCursor As IFeatureCursor
            Dim pFeatureLayerTable As ITable
            Dim pJuncFilter As ISpatialFilter
            Dim pJuncFeature As IFeature
            Dim pJunctionFCursor As IFeatureCursor
            Dim pEIDs As IEnumNetEID
            Dim pEdgeFeature As IFeature
            Dim pJunctionEIDs As IEnumNetEID
            Dim pJunctionEID As Long
            Dim pFromEID As Long
            Dim pToEID As Long
            Dim pEdgeEID As Long
            Dim junctionLengths() As Single
            Dim pFromLengthDown As Double
            Dim pToLengthDown As Double
            Dim globalIterator As Long
            Dim localIterator As Integer
            Dim minLengthDown As Double
            Dim pEdgeEnumNetEID As IEnumNetEID
            Dim pEdgeEIDCounter As Long

            Dim pLengthdown As Long
            Dim pDsLength As Double
            Dim pOIDField As Long

            For Each pFeatureLayer In pAOIFLs
                pFeatureLayerTable = pFeatureLayer
                lastFieldIdx = pFeatureLayerTable.Fields.FindField(lengthDownField)
                ' Set up our cursor
                GDBHelper.GetCursorSelNoSel(pFeatureLayerTable, pJunctionCursor, layercount, bNoSelection)

                If layercount > 0 Then
                    ' Set up dependent level
                    Dim dependentLevel As Integer = 2
                    Dim pFeadcollection2 As New Collection

                    ' Set the progress bar properties
                    If Not pStep Is Nothing Then
                        If layercount > 0 Then
                            pStep.MaxRange = layercount
                            pStep.MinRange = 0
                            ' Unlike the edge pass, the message names the layer by its feature
                            ' class alias.
                            pStep.Message = "Calculating Length Downstream for junction layer " & pFeatureLayer.FeatureClass.AliasName & "..."
                            pStep.StepValue = 1
                            pStep.Position = 0
                        End If
                        pStep.Show() ' show the dialog
                    End If

                    ' Set up an IWorkspaceEdit Interface
                    Dim pDatset As IDataset
                    Dim pDSet As IDataset = pFeatureClass
                    pEditor = pDSet.Workspace
                    ' As in the edge pass, registration is attempted before StartEditing(False),
                    ' and one edit operation covers all rows of the layer.
                    pApUtils.Try2RegisterAsVersioned(pDSet, True)
                    pEditor.StartEditing(False)
                    pEditor.StartEditOperation()

                    Dim pJunctionCount As Long = 0
                    Dim pJuncFeat As IFeature
                    Dim pJunctionEIDIndex As Long
                    pJuncFeat = pJunctionCursor.NextRow
                    While Not pJuncFeat Is Nothing
                        pJunctionCount = pJunctionCount + 1
                        If Not trackcancel Is Nothing Then
                            If trackcancel.Continue = False Then
                                exMessage = "Operation cancelled by the user!"
                                pEditor.StopEditOperation()
                                pEditor.StopEditing(True)
                                Return CStr(20000)
                            End If
                        End If
                        ' pDsLength starts at 0 for every row, so a row whose EID is 0, or whose
                        ' replacement EID is 0, is stored as 0.
                        pDsLength = 0
                        ' The EID is read from the feature alone; when JEIDisOnNetwork reports it
                        ' absent from pGeoNetwork, FindJEIDOnNetwork supplies the EID to use
                        ' instead.
                        pJunctionEID = NetworkHelper.GetFeatureEID(pJuncFeat, ESRI.ArcGIS.Geodatabase.esriElementType.esriETJunction)
                        If pJunctionEID <> 0 Then
                            If NetworkHelper.JEIDisOnNetwork(pJunctionEID, pGeoNetwork) = False Then
                                pJunctionEID = NetworkHelper.FindJEIDOnNetwork(pJunctionEID, pGeoNetwork)
                                If pJunctionEID <> 0 Then
                                    pDsLength = NetworkHelper.CalcDSLength(pJunctionEID, pGeoNetwork, dependentLevel, True, pFeadcollection, 0, bCalcError)
                                End If
                            Else
                                pDsLength = NetworkHelper.CalcDSLength(pJunctionEID, pGeoNetwork, dependentLevel, True, pFeadcollection, 0, bCalcError)
                            End If


                            ' The error flag is checked only for rows with a nonzero EID. Any
                            ' failure stops the run with "20003" before the row is stored, and
                            ' the layer's edits are discarded as the Catch does.
                            If bCalcError = True Then
                                exMessage = "An error occurred while processing JunctionEID " & CStr(pJunctionEID)
                                pEditor.StopEditOperation()
                                pEditor.StopEditing(False)
                                Return CStr(20003)
                            End If
                        End If
                        ' Every row is stored, whether or not a length was computed for it.
                        pJuncFeat.Value(lastFieldIdx) = pDsLength
                        pJuncFeat.Store()
                        pJuncFeat = pJunctionCursor.NextRow
                        If Not pStep Is Nothing Then
                            pStep.Step()
                            pStep.Message = "Calculating Length Downstream " & pJunctionCount & ".. Hit Esc to Cancel"
                        End If
                    End While
                    ' Reaching the end of the rows saves the layer's edits; a cancel also saves,
                    ' while a calculation error or an exception discards them.
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(True)
                End If

                ' go to the next source layer
                If Not pJunctionCursor Is Nothing Then
                    Call Marshal.ReleaseComObject(pJunctionCursor)
                    pJunctionCursor = Nothing
                End If
                pDsLength = 0
            Next pFeatureLayer

            CalculateLengthDownstreamForJunctions = "Calculate Length Downstream for Junctions completed successfully!"
        Catch ex As Exception
            ' An open session is ended without saving before the exception text is returned and
            ' copied into exMessage.
            If pEditor Is Nothing = False Then
                If pEditor.IsBeingEdited = True Then
                    pEditor.StopEditOperation()
                    pEditor.StopEditing(False)
                End If
            End If
            exMessage = ex.ToString
            CalculateLengthDownstreamForJunctions = ex.ToString
        Finally
            ' The cursor is still set here only when a return or an exception left the loop
            ' partway through a layer, since each finished layer releases and clears it.
            If Not pJunctionCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If

            If pGeoNetwork Is Nothing = False Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If
            If pStep Is Nothing = False Then pStep.Hide()
            If pEditor Is Nothing = False Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pEditor)
                pEditor = Nothing
            End If
            ' As in the edge routine, forcing a collection after the releases lets the COM
            ' wrappers finish before the call returns.
            Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
