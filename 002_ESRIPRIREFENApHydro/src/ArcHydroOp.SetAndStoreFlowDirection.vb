' Assigns flow direction to the edges of geometric networks and records it back into an attribute.
' SetFlowDirection turns the requested mode into either one fixed direction or a per-feature
' attribute. Then, for each edge layer, it finds the layer's geometric network, opens an edit
' session on its workspace, walks the selected features (or all of them when nothing is selected)
' and sets the direction of every network edge element that belongs to each feature.
' StoreFlowDirection follows the same path but reads each feature's edge direction from the
' network and writes it into a field, adding the field first when needed. Both commit edits in
' fixed-size batches, report progress when the cancel tracker also supports stepping, and return
' an error text, or Nothing on success.
Imports System
Imports System.Diagnostics
Imports System.Math
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Analyst3DTools
Imports ESRI.ArcGIS._3DAnalyst
Imports SDF2XML

Partial Public Class ArcHydroOp

    '''<summary>Sets the flow direction of a feature that represents a network edge.</summary>
    '''
    '''<param name="apLayers">The ApLayers to be evaluated.</param>
    '''<param name="flowDirType">The type of flow direction to be assigned. Can be one of:
    ''' UNINITIALIZED, WITH_DIGITIZED, AGAINST_DIGITIZED, INDETERMINATE, FLOWDIR_ATTRIBUTE.</param>
    '''<param name="flowDirField">The field containing the flow direction information to be
    ''' imported when flowDirType is set to FLOWDIR_ATTRIBUTE.</param>
    '''<param name="debug">The debug level at which the function will be run. At a debug level 
    ''' greater than or equal to 1, the function writes messages to the history dialog in
    ''' Arc GIS.</param>
    '''<param name="trackcancel">The ITrackCancel object in which operation cancel messages
    ''' will be returned to the main application. If set to Nothing (default), canceling the
    ''' current operating is not possible.</param>
    Public Shared Function SetFlowDirection( _
        ByVal apLayers As ApLayers, _
        ByVal flowDirType As String, _
        ByVal flowDirField As String, _
        ByVal debug As Integer, _
        ByRef trackcancel As ITrackCancel, _
        ByRef messages As IGPMessages, _
        ByRef exMessage As String) _
        As String

        Dim pUID As UID = New UIDClass()
        Dim pUtilNetwork As IUtilityNetwork
        Dim pNetElements As INetElements
        Dim pEnumNetEID As IEnumNetEID
        Dim pFeature As IFeature
        Dim pStepProgressor As IStepProgressor
        ' Holds the one direction applied to every edge in a fixed mode. In attribute mode it is
        ' never assigned and keeps the Integer default of 0, which becomes the fallback for
        ' out-of-range attribute values.
        Dim pFlowDirection As Integer
        Dim pGeoNetwork As IGeometricNetwork
        Dim pEdit As IWorkspaceEdit
        Dim pEnumNetEIDIn As IEnumNetEID
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pCount As Long
        Dim pLayer As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass

        ' nOut is the expected row count used to size the progress range. nIn is the running count
        ' of rows read, which drives batch commits and the progress text. ni and j walk the edge
        ' elements of one feature.
        Dim i, j, ni, nOut, nIn As Long
        Dim pEID As Long
        ' True when each feature's direction comes from its own attribute value rather than one
        ' fixed value.
        Dim bUseField As Boolean
        Dim attrName As String
        ' Index of the flow direction field in the feature class, resolved once per layer before
        ' the row loop starts.
        Dim iAttr As Long
        Dim pNetworkColl As INetworkCollection
        Dim pSelSet As ISelectionSet2

        ' Errors set exMessage and return its text. A run that completes falls off the end with no
        ' Return, so the result is Nothing.
        Try
            ' The shared utilities object is taken from the program manager. Below, it is used
            ' only to attempt versioned registration before editing.
            Dim pUtils As ApUtilsGen = ApConfigWork.pApProgMgr.pUtils

            bUseField = False
            ' Attribute mode is matched exactly as written, while the fixed modes are trimmed and
            ' upper-cased first. So " with_digitized" is accepted, but "flowdir_attribute" falls
            ' through to the Case Else error.
            If (flowDirType = "FLOWDIR_ATTRIBUTE") Then
                bUseField = True
                ' An empty field name falls back to FlowDir. That field must already exist,
                ' because a missing field aborts the call further down.
                If (flowDirField = "") Then
                    flowDirField = "FlowDir"
                End If
            Else
                Select Case Trim(UCase(flowDirType))
                    Case "UNINITIALIZED"
                        pFlowDirection = ESRI.ArcGIS.Geodatabase.esriFlowDirection.esriFDNotInitialized
                    Case "WITH_DIGITIZED"
                        pFlowDirection = ESRI.ArcGIS.Geodatabase.esriFlowDirection.esriFDWithDigitized
                    Case "AGAINST_DIGITIZED"
                        pFlowDirection = ESRI.ArcGIS.Geodatabase.esriFlowDirection.esriFDAgainstDigitized
                    Case "INDETERMINATE"
                        pFlowDirection = ESRI.ArcGIS.Geodatabase.esriFlowDirection.esriFDIndeterminate
                    Case Else
                        ' An unknown type returns before any layer is touched, so nothing is
                        ' edited.
                        exMessage = "The specified flow direction type (" & flowDirType & ") is not valid."
                        Return exMessage
                End Select
            End If

            'for each layer
            For Each pLayer In apLayers.Values
                pFeatLayer = pLayer.pLayer

                'checks if correct feature type
                pFeatClass = pFeatLayer.FeatureClass
                ' Only simple and complex edge classes take part. Other layers are skipped without
                ' a message, so a call with no edge layers returns Nothing having changed nothing.
                If (pFeatClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge Or _
                    pFeatClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge) Then

                    pLayer.Fields.UpdateFieldsIndex(pFeatClass)

                    '*** this is the network of the edge layer
                    'changed 3/10/2008 to allow for multiple networks
                    pNetworkColl = pFeatClass.FeatureDataset
                    ' Any exception raised during this lookup is swallowed. A network that was not
                    ' found is then reported by the null test that follows the block.
                    Try

                        ' With one geometric network in the dataset it is used directly. With
                        ' several, the first network whose classes include this class's name
                        ' is used.
                        pGeoNetwork = Nothing
                        If pNetworkColl.GeometricNetworkCount = 1 Then
                            pGeoNetwork = pNetworkColl.GeometricNetwork(0)
                        ElseIf pNetworkColl.GeometricNetworkCount > 1 Then
                            Dim pFeatClassCont As IFeatureClassContainer
                            For i = 0 To pNetworkColl.GeometricNetworkCount - 1
                                pFeatClassCont = pNetworkColl.GeometricNetwork(i)
                                Try
                                    ' An exception from this probe is ignored and the next network
                                    ' is tried. For example, a class that belongs to the second of
                                    ' three networks still resolves to that network.
                                    If Not pFeatClassCont.ClassByName(CType(pFeatClass, IDataset).Name) Is Nothing Then
                                        pGeoNetwork = pNetworkColl.GeometricNetwork(i)
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            exMessage = "No network found for feature class " & pFeatLayer.Name & "."
                        End If

                        ' The logical network supplies the flow direction setter and, through
                        ' INetElements, the mapping from a feature's object ID to its edge element
                        ' IDs.
                        pUtilNetwork = pGeoNetwork.Network
                        pNetElements = pUtilNetwork
                    Catch
                    End Try
                    ' Returning here leaves earlier edge layers in the loop already saved, since
                    ' each layer commits its own session.
                    If pGeoNetwork Is Nothing Then
                        exMessage = "No network found for feature class " & pFeatLayer.Name & "."
                        Return exMessage
                    End If

                    ' The feature layer is used as a table so that both its selection set and a
                    ' plain cursor can be reached.
                    pTable = pFeatLayer

                    If bUseField Then
                        ' The field is checked before editing starts, so a missing field leaves
                        ' this layer's workspace untouched.
                        iAttr = pFeatClass.Fields.FindField(flowDirField)
                        If iAttr < 0 Then
                            exMessage = "Flow direction field " & flowDirField & " not found in input edge " & pFeatLayer.Name & "."
                            Return exMessage
                        End If
                    End If

                    'Starts edit operation
                    Dim pDS As IDataset = pFeatClass
                    ' Editing starts without undo and redo. The same workspace edit object is
                    ' reused for the batch restarts and for the rollback in the outer Catch.
                    pEdit = pDS.Workspace
                    pUtils.Try2RegisterAsVersioned(pDS, True)
                    pEdit.StartEditing(False)
                    pEdit.StartEditOperation()

                    pSelSet = CType(pTable, ITableSelection).SelectionSet
                    ' When the layer has a selection, only the selected features are processed.
                    ' Otherwise every row is read and the total comes from the unfiltered feature
                    ' count.
                    If pSelSet.Count > 0 Then
                        pSelSet.Search(Nothing, False, pCursor)
                        nOut = pSelSet.Count
                    Else
                        pCursor = pTable.Search(Nothing, False)
                        nOut = pFeatClass.FeatureCount(Nothing)
                    End If
                    ' A non-empty selection never reaches here, so this fires only for an empty
                    ' class. The session is closed without saving and the call returns.
                    If nOut = 0 Then
                        exMessage = "No features found in " & pFeatLayer.Name
                        pEdit.StopEditOperation()
                        pEdit.StopEditing(False)
                        Return exMessage
                    End If

                    ' The tracker is asked for step-progress support. A tracker without it leaves
                    ' the progressor Nothing, and only cancellation is checked.
                    If Not trackcancel Is Nothing Then
                        Try
                            pStepProgressor = trackcancel
                        Catch ex As Exception
                        End Try
                    End If

                    If Not pStepProgressor Is Nothing Then
                        If nOut > 0 Then
                            pStepProgressor.MaxRange = nOut * 2
                            pStepProgressor.MinRange = 0
                            pStepProgressor.Message = "Assigning flow direction"
                            pStepProgressor.StepValue = 1
                            pStepProgressor.Position = 0
                        End If
                        pStepProgressor.Show()
                    End If

                    nIn = 0
                    pRow = pCursor.NextRow
                    ' Each pass handles one feature: check for cancel, update its edge elements,
                    ' commit at every 5000th row, release COM objects, then fetch the next row and
                    ' advance progress.
                    Do While Not pRow Is Nothing
                        nIn = nIn + 1
                        If Not trackcancel Is Nothing Then
                            ' Cancelling discards only the unsaved batch. Cancelling on row 7200
                            ' keeps rows 1 to 5000 saved and drops 5001 to 7199, and earlier
                            ' layers stay saved.
                            If trackcancel.Continue = False Then
                                exMessage = "Operation cancelled by the user!"
                                pEdit.StopEditOperation()
                                pEdit.StopEditing(False)
                                Return exMessage
                            End If
                        End If

                        ' A feature can map to several edge elements, as a complex edge does, so
                        ' every EID returned for this object ID is updated. A Nothing enumeration
                        ' skips both the update and the Store.
                        pEnumNetEIDIn = pNetElements.GetEIDs(pFeatClass.ObjectClassID, pRow.OID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge)
                        If Not pEnumNetEIDIn Is Nothing Then
                            pEnumNetEIDIn.Reset()
                            If bUseField Then
                                ni = pEnumNetEIDIn.Count
                                For j = 1 To ni
                                    pEID = pEnumNetEIDIn.Next
                                    ' A null attribute leaves that element's existing direction
                                    ' unchanged.
                                    If Not IsDBNull(pRow.Value(iAttr)) Then
                                        ' Values 0 through 3 are passed straight to the network,
                                        ' and any other number falls back to pFlowDirection. A
                                        ' value of 7 therefore sets the element to 0 here, because
                                        ' pFlowDirection is unassigned in this mode.
                                        If pRow.Value(iAttr) = 0 Or pRow.Value(iAttr) = 1 Or pRow.Value(iAttr) = 2 Or pRow.Value(iAttr) = 3 Then
                                            pUtilNetwork.SetFlowDirection(pEID, pRow.Value(iAttr))
                                        Else
                                            pUtilNetwork.SetFlowDirection(pEID, pFlowDirection)
                                        End If
                                    End If
                                Next j
                            Else
                                ni = pEnumNetEIDIn.Count
                                For j = 1 To ni
                                    pEID = pEnumNetEIDIn.Next
                                    'this should automatically set the flow direction for any previously existing
                                    'or new junctions
                                    pUtilNetwork.SetFlowDirection(pEID, pFlowDirection)
                                Next j
                            End If

                            ' Store runs only inside the enumeration check, so features without
                            ' network elements are read but never written.
                            pRow.Store()

                        End If

                        ' Every 5000 rows the session is saved and reopened, so edits commit in
                        ' batches. For 12000 rows, saves happen at 5000 and 10000, and the last
                        ' 2000 are saved at the end of the layer. DoEvents lets the progress
                        ' display and the cancel key respond, and the forced collection frees the
                        ' COM wrappers released so far.
                        If (nIn Mod 5000) = 0 Then
                            pEdit.StopEditOperation()
                            pEdit.StopEditing(True)

                            pEdit.StartEditing(False)
                            pEdit.StartEditOperation()

                            System.Windows.Forms.Application.DoEvents()
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If

                        ' The EID enumeration, any feature wrapper and the row are released on
                        ' every pass, so large tables do not pile up COM references.
                        If Not pEnumNetEIDIn Is Nothing Then
                            Marshal.ReleaseComObject(pEnumNetEIDIn)
                            pEnumNetEIDIn = Nothing
                        End If
                        If Not pFeature Is Nothing Then
                            Marshal.ReleaseComObject(pFeature)
                            pFeature = Nothing
                        End If
                        If Not pRow Is Nothing Then
                            Marshal.ReleaseComObject(pRow)
                            pRow = Nothing
                        End If

                        pRow = pCursor.NextRow()

                        If Not pStepProgressor Is Nothing Then
                            pStepProgressor.Step()
                            pStepProgressor.Message = "Assigning Flow Direction " & nIn & ".. Hit Esc to Cancel"
                        End If
                    Loop

                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Hide()
                    End If

                    ' The cursor is released before the final save so that no open cursor remains
                    ' on the class.
                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                    If Not pEnumNetEIDIn Is Nothing Then
                        Marshal.ReleaseComObject(pEnumNetEIDIn)
                        pEnumNetEIDIn = Nothing
                    End If

                    'Stop Edit operation
                    pEdit.StopEditOperation()
                    ' Saves the rows after the last batch boundary. The session then closes, and
                    ' the next layer opens its own.
                    pEdit.StopEditing(True)

                End If

            Next pLayer

        Catch ex As Exception
            ' On any exception, an open session is stopped without saving. This discards only the
            ' current batch; batches and layers already saved remain.
            If Not pEdit Is Nothing Then
                If pEdit.IsBeingEdited() Then
                    pEdit.StopEditOperation()
                    pEdit.StopEditing(False)
                End If
            End If
            ' The full exception text goes into exMessage and is also returned.
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' Finally also runs on the early Returns inside the loop, so the cursor and the
            ' network held at exit are released.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pGeoNetwork Is Nothing Then
                Marshal.ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If

            ' DoEvents plus a forced collection with finalizers lets the released COM wrappers go
            ' before control returns to the caller.
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function


    ''' <summary>Stores the flow direction of a feature that represents a dendritic network
    ''' in an attribute field.</summary>
    ''' 
    ''' <param name="apLayers">The ApLayers to be evaluated.</param>
    ''' <param name="flowDirField">The name of the field to store flow direction values.</param>
    ''' <param name="debug">The debug level at which the function will be run. At a debug
    ''' level greater than or equal to 1, the function writes messages to the history dialog
    ''' in Arc GIS.</param>
    ''' <param name="trackcancel">The ITrackCancel object in which operation cancel messages
    ''' will be returned to the main application. If set to Nothing (default), canceling the
    ''' current operating is not possible.</param>
    Public Shared Function StoreFlowDirection( _
        ByVal apLayers As ApLayers, _
        ByVal flowDirField As String, _
        ByVal debug As Integer, _
        ByRef trackcancel As ITrackCancel, _
        ByRef messages As IGPMessages, _
        ByRef exMessage As String) _
        As String

        Dim pUID As UID = New UIDClass()
        Dim pNetElements As INetElements
        Dim pUtilNetwork As IUtilityNetwork
        Dim pEnumNetEID As IEnumNetEID
        Dim pStepProgressor As IStepProgressor
        Dim pGeoNetwork As IGeometricNetwork
        Dim pEdit As IWorkspaceEdit
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pCount As Long
        Dim pLayer As ApLayer
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pSelSet As ISelectionSet2
        Dim i, j, ni, nOut, nIn As Long
        Dim pEID As Long
        Dim iAttr As Long
        Dim pNetworkColl As INetworkCollection

        Try
            ' Unlike SetFlowDirection, this creates a new utilities object rather than taking the
            ' shared one from the program manager.
            Dim pUtils As New ApUtilsGen

            ' An empty field name defaults to FlowDir. Here a missing field is added instead of
            ' causing an error.
            If flowDirField = "" Then
                flowDirField = "FlowDir"
            End If

            'For each layer
            For Each pLayer In apLayers.Values
                pFeatLayer = pLayer.pLayer

                'checks if correct feature type
                pFeatClass = pFeatLayer.FeatureClass
                ' Non-edge layers are skipped without a message, as in SetFlowDirection.
                If (pFeatClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge Or _
                    pFeatClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge) Then

                    pLayer.Fields.UpdateFieldsIndex(pFeatClass)

                    '*** this is the network of the edge layer
                    'changed 3/10/2008 to allow for multiple networks
                    pNetworkColl = pFeatClass.FeatureDataset
                    ' The lookup mirrors SetFlowDirection: a single network is taken directly,
                    ' several are probed by class name, and any failure surfaces as a null network
                    ' below.
                    Try

                        ' With one geometric network in the dataset it is used directly. With
                        ' several, the first network whose classes include this class's name
                        ' is used.
                        pGeoNetwork = Nothing
                        If pNetworkColl.GeometricNetworkCount = 1 Then
                            pGeoNetwork = pNetworkColl.GeometricNetwork(0)
                        ElseIf pNetworkColl.GeometricNetworkCount > 1 Then
                            Dim pFeatClassCont As IFeatureClassContainer
                            For i = 0 To pNetworkColl.GeometricNetworkCount - 1
                                pFeatClassCont = pNetworkColl.GeometricNetwork(i)
                                Try
                                    If Not pFeatClassCont.ClassByName(CType(pFeatClass, IDataset).Name) Is Nothing Then
                                        pGeoNetwork = pNetworkColl.GeometricNetwork(i)
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            exMessage = "No network found for feature class " & pFeatLayer.Name & "."
                        End If

                        ' The logical network provides both the direction reader and the
                        ' feature-to-element mapping used in the row loop.
                        pUtilNetwork = pGeoNetwork.Network
                        pNetElements = pUtilNetwork
                    Catch
                    End Try
                    If pGeoNetwork Is Nothing Then
                        exMessage = "No network found for feature class " & pFeatLayer.Name & "."
                        Return exMessage
                    End If

                    pTable = pFeatLayer

                    iAttr = pFeatClass.Fields.FindField(flowDirField)
                    If iAttr < 0 Then
                        ' GDBHelper.AddFieldGP is asked to add FLOWDIR to the layer. A False
                        ' result returns whatever message it left in exMessage.
                        If Not GDBHelper.AddFieldGP(pLayer, "FLOWDIR", exMessage) Then Return exMessage
                    End If

                    ' The lookup is repeated so the index reflects a newly added field. If the
                    ' field is still absent, the call stops before any editing starts.
                    iAttr = pFeatClass.Fields.FindField(flowDirField)
                    If iAttr < 0 Then
                        exMessage = "Flow direction field " & flowDirField & " not found in input edge " & pFeatLayer.Name & "."
                        Return exMessage
                    End If

                    'Starts edit operation
                    Dim pDS As IDataset = pFeatClass
                    pEdit = pDS.Workspace
                    ' Versioned registration is attempted on the dataset before the edit session
                    ' opens, matching the order in SetFlowDirection.
                    pUtils.Try2RegisterAsVersioned(pDS, True)
                    pEdit.StartEditing(False)
                    pEdit.StartEditOperation()

                    pSelSet = CType(pTable, ITableSelection).SelectionSet
                    ' As in SetFlowDirection, a selection limits the rows written; without one,
                    ' the whole class is read.
                    If pSelSet.Count > 0 Then
                        pSelSet.Search(Nothing, False, pCursor)
                        nOut = pSelSet.Count
                    Else
                        pCursor = pTable.Search(Nothing, False)
                        nOut = pFeatClass.FeatureCount(Nothing)
                    End If
                    ' Only an empty class reaches this branch. The session is closed unsaved and
                    ' the call returns.
                    If nOut = 0 Then
                        exMessage = "No features found in " & pFeatLayer.Name
                        pEdit.StopEditOperation()
                        pEdit.StopEditing(False)
                        Return exMessage
                    End If

                    ' A tracker that cannot step leaves the progressor Nothing, and only the
                    ' cancel check is used.
                    If Not trackcancel Is Nothing Then
                        Try
                            pStepProgressor = trackcancel
                        Catch ex As Exception
                        End Try
                    End If

                    If Not pStepProgressor Is Nothing Then
                        If nOut > 0 Then
                            pStepProgressor.MaxRange = nOut * 2
                            pStepProgressor.MinRange = 0
                            pStepProgressor.Message = "Assigning flow direction"
                            pStepProgressor.StepValue = 1
                            pStepProgressor.Position = 0
                        End If
                        pStepProgressor.Show()
                    End If

                    nIn = 0
                    pRow = pCursor.NextRow()
                    Do While Not pRow Is Nothing
                        nIn = nIn + 1
                        ' Cancelling keeps the rows saved at earlier 10000-row boundaries and
                        ' discards the rest of this layer's rows, along with nothing from earlier
                        ' layers.
                        If Not trackcancel Is Nothing Then
                            If trackcancel.Continue = False Then
                                exMessage = "Operation cancelled by the user!"
                                pEdit.StopEditOperation()
                                pEdit.StopEditing(False)
                                Return exMessage
                            End If
                        End If

                        ' -1 is written when the feature has no edge elements. With several
                        ' elements, the loop overwrites the value on each pass, so the last
                        ' element enumerated decides what is stored.
                        Dim pFlowDir As Integer = -1
                        pEnumNetEID = pNetElements.GetEIDs(pFeatClass.ObjectClassID, pRow.OID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge)
                        If Not pEnumNetEID Is Nothing Then
                            pEnumNetEID.Reset()
                            ni = pEnumNetEID.Count
                            For j = 1 To ni
                                pEID = pEnumNetEID.Next
                                pFlowDir = pUtilNetwork.GetFlowDirection(pEID)
                            Next j
                        End If
                        ' Every row is written, whether or not a direction was found, so existing
                        ' values in the field are replaced.
                        pRow.Value(iAttr) = pFlowDir
                        pRow.Store()

                        ' Batches here are 10000 rows, without the DoEvents and collection used in
                        ' SetFlowDirection. For 25000 rows, saves fall at 10000 and 20000, and the
                        ' last 5000 are saved at the end of the layer.
                        If (nIn Mod 10000) = 0 Then
                            pEdit.StopEditOperation()
                            pEdit.StopEditing(True)

                            pEdit.StartEditing(False)
                            pEdit.StartEditOperation()
                        End If

                        If Not pEnumNetEID Is Nothing Then
                            Marshal.ReleaseComObject(pEnumNetEID)
                            pEnumNetEID = Nothing
                        End If
                        ' The row is released without a null test because the loop condition
                        ' guarantees it is not Nothing.
                        Marshal.ReleaseComObject(pRow)
                        pRow = Nothing

                        pRow = pCursor.NextRow

                        If Not pStepProgressor Is Nothing Then
                            pStepProgressor.Step()
                            pStepProgressor.Message = "Storing Flow Direction " & nIn & ".. Hit Esc to Cancel"
                        End If
                    Loop

                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Hide()
                    End If

                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                    If Not pEnumNetEID Is Nothing Then
                        Marshal.ReleaseComObject(pEnumNetEID)
                        pEnumNetEID = Nothing
                    End If

                    'Stop Edit operation
                    pEdit.StopEditOperation()
                    ' Saves the rows written after the last batch boundary before moving to the
                    ' next layer.
                    pEdit.StopEditing(True)

                End If

            Next pLayer

        Catch ex As Exception
            ' On error, the current unsaved batch is discarded, while earlier batches and layers
            ' stay saved.
            If Not pEdit Is Nothing Then
                If pEdit.IsBeingEdited() Then
                    pEdit.StopEditOperation()
                    pEdit.StopEditing(False)
                End If
            End If
            exMessage = ex.ToString
            ' The full exception text is returned and also left in exMessage.
            Return exMessage

        Finally
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            'these might still be in the network locks
            If Not pGeoNetwork Is Nothing Then
                Marshal.ReleaseComObject(pGeoNetwork)
                pGeoNetwork = Nothing
            End If

            ' Unlike SetFlowDirection, the workspace edit reference is also released here, after
            ' any stop-editing call in the Catch has run.
            If Not pEdit Is Nothing Then
                Marshal.ReleaseComObject(pEdit)
                pEdit = Nothing
            End If

            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try

    End Function

End Class
