' Wraps ArcGIS geometric-network tracing for hydrologic networks. The point-based trace functions
' snap a point to a junction or edge and turn its element ID (EID) into a flag. They then run a
' TraceFlowSolver and copy the resulting EIDs into caller hashtables as feature object IDs. The
' EID-based helpers build flags with MakeJFlag and solvers with CoreTraceSetup, which mirrors the
' Utility Network Analysis extension's settings; CalcDSLength chains them with GetSinks,
' EIDsByPath and SumAttribsFromEIDs to measure downstream length. NextDSJunctionID and
' NextDSJunctionsIDs walk edge flow directions junction by junction, and every member is Shared
' and keeps no state between calls.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis

''' <summary>
''' Holds no fields, so every call gets its network, solver and flags from its arguments. Most
''' members report failure through a return value, a ByRef flag or the Err fields instead of raising
''' an exception.
''' </summary>
Public Class NetworkHelper

#Region "Check geometric network existing"
    ''' <summary>
    ''' Tests existence by asking the dataset for the network by name and discarding the result. Any
    ''' exception raised by the cast to INetworkCollection or by the lookup turns into False; a
    ''' lookup that returns without error counts as True.
    ''' </summary>
    Public Shared Function CheckNetworkExist(ByVal pFeatureDataset As IFeatureDataset, ByVal sNetworkName As String) As Boolean

        Try
            CType(pFeatureDataset, INetworkCollection).get_GeometricNetworkByName(sNetworkName)
            CheckNetworkExist = True
        Catch ex As Exception
            CheckNetworkExist = False
        End Try

        Return CheckNetworkExist

    End Function

#End Region
    ''' <summary>
    ''' Runs a flow trace from whatever network element lies at flagPoint. It adds the object ID of
    ''' every junction and edge the solver returns to junctionOIDhash and edgeOIDHash, keyed by the
    ''' Long ID with its text as the value. Both tables must already exist; entries already in them
    ''' are kept, so repeated calls build up a union. On any exception the function returns False
    ''' and the tables keep whatever was added before the failure.
    ''' </summary>
    Public Shared Function NetworkTrace(ByVal geometricNetwork As IGeometricNetwork, _
ByVal flagPoint As IPoint, _
ByVal esriFlowMethod As esriFlowMethod, _
ByVal esriFlowElements As esriNetworkElementType, _
ByRef junctionOIDhash As Hashtable, _
ByVal edgeOIDHash As Hashtable, _
ByRef exMessage As String) As Boolean

        '
        ' Create a flag for the junction or edge at the point
        ' Find the associated network feature using the point
        '
        Try
            Dim flowSolver As ITraceFlowSolver2
            Dim networkElements As INetElements
            Dim network As INetwork

            Dim pResultEdges As IEnumNetEID
            Dim pResultJunctions As IEnumNetEID

            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long
            Dim elementEID As Long
            Dim classUserClassID As Long
            Dim classUserID As Long
            Dim classUserSubID As Long

            'Make sure we have a network
            network = geometricNetwork.Network
            ' Create the ITraceFlowsolver2 object
            flowSolver = New TraceFlowSolver
            ' SourceNetwork lives on INetSolver rather than ITraceFlowSolver2, hence the cast; the
            ' solver only traces the network assigned here.
            CType(flowSolver, INetSolver).SourceNetwork = network

            '
            ' Create the arrays where we will hold the junction and edge flags
            ' once we find one.
            '
            Dim edgeFlags(1) As IEdgeFlag
            ' Each array has two slots (upper bound 1) but only slot 0 is filled. The Put…Origins
            ' calls below pass that first element by reference together with a count of 1.
            Dim junctionFlags(1) As IJunctionFlag
            '
            ' Get the INetElements interface from where we will be be able to
            ' Query IDs
            '
            networkElements = network
            '
            ' Attempt to locate a junction element based on the flag point.
            '
            Dim startJunctionEID As Integer = geometricNetwork.JunctionElement(flagPoint)
            Dim junctionFlagBase As INetFlag
            ' JunctionElement returns 0 when no junction sits at the point, so a junction always
            ' wins over an edge: a point on the end of an edge flags the junction. EdgeElement is
            ' only tried when no junction is found.
            If startJunctionEID > 0 Then
                ' Flags identify a feature rather than an element, so the EID is translated into
                ' the user class ID, object ID and sub ID that the flag needs.
                networkElements.QueryIDs(startJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                junctionFlagBase = New JunctionFlag
                junctionFlagBase.UserClassID = flagUserClassID
                junctionFlagBase.UserID = flagUserID
                junctionFlagBase.UserSubID = flagUserSubID
                junctionFlagBase.Label = "Junction"
                junctionFlags(0) = junctionFlagBase
                flowSolver.PutJunctionOrigins(1, junctionFlags(0))
            Else
                '
                ' Attempt to locate an edge element based on the flag point.
                '
                Dim startEdgeEID As Integer = geometricNetwork.EdgeElement(flagPoint)
                Dim edgeFlagBase As INetFlag
                ' When neither a junction nor an edge lies at the point, no origin is placed and
                ' the solver runs without one. Any exception that follows is turned into a False
                ' return by the Catch.
                If startEdgeEID > 0 Then
                    networkElements.QueryIDs(startEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    edgeFlagBase = New EdgeFlag
                    edgeFlagBase.UserClassID = flagUserClassID
                    edgeFlagBase.UserID = flagUserID
                    edgeFlagBase.UserSubID = flagUserSubID
                    edgeFlagBase.Label = "Edge"
                    edgeFlags(0) = edgeFlagBase
                    flowSolver.PutEdgeOrigins(1, edgeFlags(0))
                End If
            End If

            '
            ' Determine what network features are connected to the first network
            ' feature specified in the edge or junction flags.
            '
            flowSolver.FindFlowElements(esriFlowMethod, _
                                        esriFlowElements, _
                                        pResultJunctions, _
                                        pResultEdges)
            '     
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each junction element. 
            '         
            pResultJunctions.Reset()
            ' Both enumerators are rewound before being read. The junction loop drains
            ' pResultJunctions first, then the edge loop drains pResultEdges.
            pResultEdges.Reset()

            ' Valid EIDs are positive, so Next returning 0 marks the end of the enumeration and is
            ' the only exit from this otherwise endless loop.
            While True
                elementEID = pResultJunctions.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Enumerate the IDs into the junctionOIDHash object
                networkElements.QueryIDs(elementEID, _
                                         esriElementType.esriETJunction, _
                                         classUserClassID, _
                                         classUserID, _
                                         classUserSubID)
                ' Several EIDs can map to the same object ID, for example the pieces of a complex
                ' edge, and only the object ID is stored, so the ContainsKey test keeps
                ' Hashtable.Add from throwing on a repeat. Class ID and sub ID are dropped, so
                ' features of different classes with equal object IDs share one entry.
                If Not junctionOIDhash.ContainsKey(classUserID) Then
                    junctionOIDhash.Add(classUserID, CStr(classUserID))
                End If


            End While


            '
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each edge element. 
            '
            While True

                elementEID = pResultEdges.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Enumerate the IDs into the edgeOIDHash object
                networkElements.QueryIDs(elementEID, _
                                         esriElementType.esriETEdge, _
                                         classUserClassID, _
                                         classUserID, _
                                         classUserSubID)
                ' Same de-duplication by object ID as the junction loop above, applied to edges.
                If Not edgeOIDHash.ContainsKey(classUserID) Then
                    edgeOIDHash.Add(classUserID, CStr(classUserID))
                End If


            End While


            ' True only when FindFlowElements and both drains finished without an exception.
            NetworkTrace = True

        Catch ex As Exception
            NetworkTrace = False

        End Try

        Return NetworkTrace

    End Function


    ''' <summary>
    ''' Same trace as NetworkTrace, but with selection-set barriers built from barrierHashID. It
    ''' also records, in htSortedEdges, the order in which new edges came off the trace.
    ''' barrierHashID maps a user class ID to an inner Hashtable whose keys are handed to
    ''' SelectionSetBarriers.Add as feature IDs of that class.
    ''' </summary>
    Public Shared Function NetworkTracewithBarriers(ByVal geometricNetwork As IGeometricNetwork, _
ByVal flagPoint As IPoint, _
ByVal esriFlowMethod As esriFlowMethod, _
ByVal esriFlowElements As esriNetworkElementType, _
ByRef junctionOIDhash As Hashtable, _
ByRef edgeOIDHash As Hashtable, _
ByRef exMessage As String, _
ByVal barrierHashID As Hashtable, _
ByRef htSortedEdges As Hashtable) As Boolean

        '
        ' Create a flag for the junction or edge at the point
        ' Find the associated network feature using the point
        '
        Try
            Dim flowSolver As ITraceFlowSolver2
            Dim networkElements As INetElements
            Dim network As INetwork
            Dim netSolver As INetSolver
            '
            ' Create the arrays where we will hold the junction and edge flags
            ' once we find one.
            '
            Dim edgeFlags(1) As IEdgeFlag
            Dim junctionFlags(1) As IJunctionFlag

            Dim pResultEdges As IEnumNetEID
            Dim pResultJunctions As IEnumNetEID

            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long
            Dim elementEID As Long
            Dim classUserClassID As Long
            Dim classUserID As Long
            Dim classUserSubID As Long

            Dim selectionSetBarriers As ISelectionSetBarriers
            Dim lUcID As Integer
            Dim htEIDs As Hashtable
            Dim lEdgeEID As Integer

            'Make sure we have a network
            network = geometricNetwork.Network
            ' Create the ITraceFlowsolver2 object
            flowSolver = New TraceFlowSolver


            ' One solver object is used through two interfaces: INetSolver for the source network
            ' and barriers, and ITraceFlowSolver2 for origins and the trace.
            netSolver = flowSolver


            netSolver.SourceNetwork = network
            '
            ' Get the INetElements interface from where we will be be able to
            ' Query IDs
            '
            networkElements = network

            selectionSetBarriers = New ESRI.ArcGIS.NetworkAnalysis.SelectionSetBarriers
            ' Each outer key must convert to Integer and each value must be a Hashtable, since the
            ' inner loop enumerates its keys. An empty barrierHashID yields an empty barrier set
            ' and a trace without barriers.
            For Each lUcID In barrierHashID.Keys
                htEIDs = barrierHashID(lUcID)

                For Each lEdgeEID In htEIDs.Keys
                    selectionSetBarriers.Add(lUcID, lEdgeEID)
                Next
            Next
            ' Barriers are attached before FindFlowElements runs, so the trace does not pass the
            ' listed features.
            netSolver.SelectionSetBarriers = selectionSetBarriers

            '
            ' Attempt to locate a junction element based on the flag point.
            '
            Dim startJunctionEID As Integer = geometricNetwork.JunctionElement(flagPoint)
            Dim junctionFlagBase As INetFlag
            If startJunctionEID > 0 Then
                networkElements.QueryIDs(startJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                junctionFlagBase = New JunctionFlag
                junctionFlagBase.UserClassID = flagUserClassID
                junctionFlagBase.UserID = flagUserID
                junctionFlagBase.UserSubID = flagUserSubID
                junctionFlagBase.Label = "Junction"
                junctionFlags(0) = junctionFlagBase
                flowSolver.PutJunctionOrigins(1, junctionFlags(0))
            Else
                '
                ' Attempt to locate an edge element based on the flag point.
                '
                Dim startEdgeEID As Integer = geometricNetwork.EdgeElement(flagPoint)
                Dim edgeFlagBase As INetFlag


                If startEdgeEID > 0 Then
                    networkElements.QueryIDs(startEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    edgeFlagBase = New EdgeFlag
                    edgeFlagBase.UserClassID = flagUserClassID
                    edgeFlagBase.UserID = flagUserID
                    edgeFlagBase.UserSubID = flagUserSubID
                    edgeFlagBase.Label = "Edge"
                    edgeFlags(0) = edgeFlagBase
                    flowSolver.PutEdgeOrigins(1, edgeFlags(0))
                End If
            End If

            flowSolver.FindFlowElements(esriFlowMethod, _
                                        esriFlowElements, _
                                        pResultJunctions, _
                                        pResultEdges)
            '         
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each junction element. 
            '         
            pResultJunctions.Reset()
            pResultEdges.Reset()


            While True
                elementEID = pResultJunctions.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Enumerate the IDs into the junctionOIDHash object
                networkElements.QueryIDs(elementEID, esriElementType.esriETJunction, classUserClassID, classUserID, classUserSubID)
                If Not junctionOIDhash.ContainsKey(classUserID) Then
                    junctionOIDhash.Add(classUserID, CStr(classUserID))
                End If


            End While
            '
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each edge element. 
            '
            Dim nEdgeCounter As Integer = 0


            ' htSortedEdges is always replaced by a fresh table, so whatever the caller passed in
            ' is dropped and only this trace's edges are indexed.
            htSortedEdges = New Hashtable()

            While True
                elementEID = pResultEdges.Next()
                If elementEID = 0 Then
                    Exit While
                End If

                networkElements.QueryIDs(elementEID, esriElementType.esriETEdge, classUserClassID, classUserID, classUserSubID)

                ' Only edges new to edgeOIDHash get an index. For example, if edgeOIDHash already
                ' holds 7 and the trace yields edges 5, 7 and 9, htSortedEdges becomes {"0": 5,
                ' "1": 9}.
                If Not edgeOIDHash.ContainsKey(classUserID) Then
                    edgeOIDHash.Add(classUserID, CStr(classUserID))

                    ' Keys are the counter as text because a Hashtable keeps no order. The trace
                    ' order can be recovered by reading "0", "1", "2" and so on until a key is
                    ' missing.
                    htSortedEdges.Add(CStr(nEdgeCounter), classUserID)

                    nEdgeCounter = nEdgeCounter + 1
                End If
            End While


            NetworkTracewithBarriers = True

        Catch ex As Exception
            NetworkTracewithBarriers = False

        End Try

        Return NetworkTracewithBarriers

    End Function
    ''' <summary>
    ''' Same as NetworkTrace except that the caller supplies a ready-made ISelectionSetBarriers,
    ''' which is attached to the solver before tracing.
    ''' </summary>
    Public Shared Function NetworkTracewithBarriersSet(ByVal geometricNetwork As IGeometricNetwork, _
ByVal flagPoint As IPoint, _
ByVal esriFlowMethod As esriFlowMethod, _
ByVal esriFlowElements As esriNetworkElementType, _
ByRef junctionOIDhash As Hashtable, _
ByRef edgeOIDHash As Hashtable, _
ByRef exMessage As String, _
pSelectionSetBarriers As ISelectionSetBarriers) As Boolean

        '
        ' Create a flag for the junction or edge at the point
        ' Find the associated network feature using the point
        '
        Try
            Dim flowSolver As ITraceFlowSolver2
            Dim networkElements As INetElements
            Dim network As INetwork
            '
            ' Create the arrays where we will hold the junction and edge flags
            ' once we find one.
            '
            Dim edgeFlags(1) As IEdgeFlag
            Dim junctionFlags(1) As IJunctionFlag

            Dim pResultEdges As IEnumNetEID
            Dim pResultJunctions As IEnumNetEID

            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long
            Dim elementEID As Long
            Dim classUserClassID As Long
            Dim classUserID As Long
            Dim classUserSubID As Long

            'Make sure we have a network
            network = geometricNetwork.Network
            ' Create the ITraceFlowsolver2 object
            flowSolver = New TraceFlowSolver
            Dim netSolver As INetSolver = flowSolver
            '
            ' Get the INetElements interface from where we will be be able to
            ' Query IDs
            '
            netSolver.SourceNetwork = network
            networkElements = network
            ' The barrier set is attached as given, before any origin is placed, so it constrains
            ' the FindFlowElements call below.
            netSolver.SelectionSetBarriers = pSelectionSetBarriers
            '
            ' Attempt to locate a junction element based on the flag point.
            '

            Dim startJunctionEID As Integer = geometricNetwork.JunctionElement(flagPoint)
            Dim junctionFlagBase As INetFlag
            If startJunctionEID > 0 Then
                networkElements.QueryIDs(startJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                junctionFlagBase = New JunctionFlag
                junctionFlagBase.UserClassID = flagUserClassID
                junctionFlagBase.UserID = flagUserID
                junctionFlagBase.UserSubID = flagUserSubID
                junctionFlagBase.Label = "Junction"
                junctionFlags(0) = junctionFlagBase
                flowSolver.PutJunctionOrigins(1, junctionFlags(0))
            Else
                '
                ' Attempt to locate an edge element based on the flag point.
                '
                Dim startEdgeEID As Integer = geometricNetwork.EdgeElement(flagPoint)
                Dim edgeFlagBase As INetFlag
                If startEdgeEID > 0 Then
                    networkElements.QueryIDs(startEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    edgeFlagBase = New EdgeFlag
                    edgeFlagBase.UserClassID = flagUserClassID
                    edgeFlagBase.UserID = flagUserID
                    edgeFlagBase.UserSubID = flagUserSubID
                    edgeFlagBase.Label = "Edge"
                    edgeFlags(0) = edgeFlagBase
                    flowSolver.PutEdgeOrigins(1, edgeFlags(0))
                End If
            End If

            '
            ' Determine what network features are connected to the first network
            ' feature specified in the edge or junction flags.
            '
            flowSolver.FindFlowElements(esriFlowMethod, _
                                        esriFlowElements, _
                                        pResultJunctions, _
                                        pResultEdges)
            '         
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each junction element. 
            '         
            pResultJunctions.Reset()
            pResultEdges.Reset()


            While True
                elementEID = pResultJunctions.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Enumerate the IDs into the junctionOIDHash object
                networkElements.QueryIDs(elementEID, esriElementType.esriETJunction, classUserClassID, classUserID, classUserSubID)
                If Not junctionOIDhash.ContainsKey(classUserID) Then
                    junctionOIDhash.Add(classUserID, CStr(classUserID))
                End If


            End While

            While True

                elementEID = pResultEdges.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Enumerate the IDs into the edgeOIDHash object
                networkElements.QueryIDs(elementEID, esriElementType.esriETEdge, classUserClassID, classUserID, classUserSubID)
                If Not edgeOIDHash.ContainsKey(classUserID) Then
                    edgeOIDHash.Add(classUserID, CStr(classUserID))
                End If

            End While


            NetworkTracewithBarriersSet = True

        Catch ex As Exception
            NetworkTracewithBarriersSet = False

        End Try

        Return NetworkTracewithBarriersSet

    End Function
    'Finds the end elements of a trace from the flag point.
    Public Shared Function NetworkTracePathsDownstream(ByVal geometricNetwork As IGeometricNetwork, _
ByVal flagPoint As IPoint, _
ByVal esriFlowMethod As esriFlowMethod, _
ByVal esriFlowElements As esriNetworkElementType, _
ByRef junctionOIDhash As Hashtable, _
ByRef edgeOIDHash As Hashtable, _
ByRef exMessage As String, _
Optional ByVal edgeToEIDToRemoveHash As Hashtable = Nothing) As Boolean

        '
        ' Create a flag for the junction or edge at the point
        ' Find the associated network feature using the point
        '
        Try
            ' Unlike NetworkTrace this calls FindFlowEndElements, so only the elements where the
            ' trace stops are collected, not everything it passes. edgeToEIDToRemoveHash, when
            ' given, lists junction EIDs to leave out, and it is only checked for junctions. Its
            ' keys must be boxed Long values, because elementEID is a Long and Hashtable keys of
            ' another numeric type do not compare equal.
            Dim flowSolver As ITraceFlowSolver2
            Dim networkElements As INetElements
            Dim network As INetwork

            Dim pResultEdges As IEnumNetEID
            Dim pResultJunctions As IEnumNetEID

            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long
            Dim elementEID As Long
            Dim classUserClassID As Long
            Dim classUserID As Long
            Dim classUserSubID As Long

            'Make sure we have a network
            network = geometricNetwork.Network
            ' Create the ITraceFlowsolver2 object
            flowSolver = New TraceFlowSolver
            ' Same setup as NetworkTrace: the source network is set through INetSolver before any
            ' origin is placed.
            CType(flowSolver, INetSolver).SourceNetwork = network

            '
            ' Create the arrays where we will hold the junction and edge flags
            ' once we find one.
            '
            Dim edgeFlags(1) As IEdgeFlag
            Dim junctionFlags(1) As IJunctionFlag
            '
            ' Get the INetElements interface from where we will be be able to
            ' Query IDs
            '
            networkElements = network
            '
            ' Attempt to locate a junction element based on the flag point.
            '

            Dim startJunctionEID As Integer = geometricNetwork.JunctionElement(flagPoint)
            Dim junctionFlagBase As INetFlag
            If startJunctionEID > 0 Then
                networkElements.QueryIDs(startJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                junctionFlagBase = New JunctionFlag
                junctionFlagBase.UserClassID = flagUserClassID
                junctionFlagBase.UserID = flagUserID
                junctionFlagBase.UserSubID = flagUserSubID
                junctionFlagBase.Label = "Junction"
                junctionFlags(0) = junctionFlagBase
                flowSolver.PutJunctionOrigins(1, junctionFlags(0))
            Else
                '
                ' Attempt to locate an edge element based on the flag point.
                '
                Dim startEdgeEID As Integer = geometricNetwork.EdgeElement(flagPoint)
                Dim edgeFlagBase As INetFlag


                If startEdgeEID > 0 Then
                    networkElements.QueryIDs(startEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    edgeFlagBase = New EdgeFlag
                    edgeFlagBase.UserClassID = flagUserClassID
                    edgeFlagBase.UserID = flagUserID
                    edgeFlagBase.UserSubID = flagUserSubID
                    edgeFlagBase.Label = "Edge"
                    edgeFlags(0) = edgeFlagBase
                    flowSolver.PutEdgeOrigins(1, edgeFlags(0))
                End If
            End If

            '
            ' Determine the end elements of the trace from the first network
            ' feature specified in the edge or junction flags.
            '
            flowSolver.FindFlowEndElements(esriFlowMethod, _
                                        esriFlowElements, _
                                        pResultJunctions, _
                                        pResultEdges)
            '         
            ' Reset enumeration to obtain element identifiers from the enumeration 
            ' and obtain the details for each junction element. 
            '         
            pResultJunctions.Reset()
            pResultEdges.Reset()

            ' The skip test below short-circuits with OrElse, so a Nothing table means no junction
            ' is skipped.
            While True
                elementEID = pResultJunctions.Next()
                If elementEID = 0 Then
                    Exit While
                End If
                ' Skip the elements in edgeToEIDToRemoveHash
                If edgeToEIDToRemoveHash Is Nothing OrElse Not edgeToEIDToRemoveHash.ContainsKey(elementEID) Then
                    ' Enumerate the IDs into the junctionOIDHash object
                    networkElements.QueryIDs(elementEID, esriElementType.esriETJunction, classUserClassID, classUserID, classUserSubID)
                    If Not junctionOIDhash.ContainsKey(classUserID) Then
                        junctionOIDhash.Add(classUserID, CStr(classUserID))
                    End If
                End If


            End While

            While True

                elementEID = pResultEdges.Next()
                If elementEID = 0 Then
                    Exit While
                End If

                networkElements.QueryIDs(elementEID, esriElementType.esriETEdge, classUserClassID, classUserID, classUserSubID)

                ' End edges are not filtered by edgeToEIDToRemoveHash; every end edge's object ID
                ' is added unless already present.
                If Not edgeOIDHash.ContainsKey(classUserID) Then
                    edgeOIDHash.Add(classUserID, CStr(classUserID))
                End If


            End While


            NetworkTracePathsDownstream = True

        Catch ex As Exception
            NetworkTracePathsDownstream = False

        End Try

        Return NetworkTracePathsDownstream

    End Function


    ''' <summary>
    ''' Finds a path between the junction at flagPoint and a second junction and stores the junction
    ''' and edge object IDs along it. The end flag reuses the start junction's class ID and sub ID,
    ''' so EndJunctionOID is read as an object ID in the start junction's class. The path search is
    ''' always downstream with the min-max objective, whatever esriFlowMethod is passed.
    ''' </summary>
    Public Shared Function NetworkTraceFindPaths(ByVal geometricNetwork As IGeometricNetwork, _
ByVal flagPoint As IPoint, _
ByVal esriFlowMethod As esriFlowMethod, _
ByVal esriFlowElements As esriNetworkElementType, _
ByRef junctionOIDhash As Hashtable, _
ByRef edgeOIDHash As Hashtable, _
ByVal EndJunctionOID As Long, _
ByRef exMessage As String) As Boolean
        'Finds the flow path between two junctions.
        Try
            Dim junctionFlags(1) As IJunctionFlag


            Dim flowSolver As ITraceFlowSolver
            Dim networkElements As INetElements
            Dim network As INetwork


            Dim pResultJunctions As IEnumNetEID

            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long
            Dim elementEID As Long
            Dim classUserClassID As Long
            Dim classUserID As Long
            Dim classUserSubID As Long

            'Make sure we have a network
            network = geometricNetwork.Network
            ' Create the ITraceFlowsolver object
            flowSolver = New TraceFlowSolver
            ' ITraceFlowSolverGen is used because its PutJunctionOrigins takes the whole flag
            ' array, which is needed here for two origins.
            Dim flowSolverGEN As ITraceFlowSolverGen
            flowSolverGEN = flowSolver
            CType(flowSolver, INetSolver).SourceNetwork = network
            ' Get the INetElements interface from where we will be able to
            ' Query IDs
            networkElements = network
            ' Attempt to locate a junction element based on the flag point.
            Dim startJunctionEID As Integer = geometricNetwork.JunctionElement(flagPoint)
            Dim junctionFlagBase As INetFlag
            ' With no junction at the point the start flag is never built: slot 0 stays Nothing,
            ' and the class and sub IDs copied into the end flag are still 0.
            If startJunctionEID > 0 Then
                networkElements.QueryIDs(startJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                junctionFlagBase = New JunctionFlag
                junctionFlagBase.UserClassID = flagUserClassID
                junctionFlagBase.UserID = flagUserID
                junctionFlagBase.UserSubID = flagUserSubID
                junctionFlagBase.Label = "Source Junction"
                junctionFlags(0) = junctionFlagBase
            End If

            ' One cost slot, matching upCount = 1 below: two flags make one path segment, and
            ' FindPath reports one cost for it.
            Dim segmentCosts(0) As Object
            junctionFlagBase = New JunctionFlag
            junctionFlagBase.UserClassID = flagUserClassID
            junctionFlagBase.UserID = EndJunctionOID
            junctionFlagBase.UserSubID = flagUserSubID
            junctionFlagBase.Label = "End Junction"
            junctionFlags(1) = junctionFlagBase
            flowSolverGEN.PutJunctionOrigins(junctionFlags)
            '
            ' Find the path between the source and the end junction.
            '
            Dim upCount As Integer = 1
            Dim pResultEdges As IEnumNetEID = Nothing

            flowSolverGEN.FindPath(esriFlowMethod.esriFMDownstream, esriShortestPathObjFn.esriSPObjFnMinMax, pResultJunctions, pResultEdges, upCount, segmentCosts)
            Dim edgeCount As Integer = pResultEdges.Count


            'Reset enumerators
            pResultJunctions.Reset()
            pResultEdges.Reset()
            'Now populate the hashTables

            Dim junctionID As Integer = 0
            Dim edgeID As Integer = 0
            elementEID = pResultJunctions.Next()
            While elementEID <> 0
                networkElements.QueryIDs(elementEID, esriElementType.esriETJunction, classUserClassID, classUserID, classUserSubID)
                If Not junctionOIDhash.ContainsKey(classUserID) Then
                    ' New junctions go through ApConfigBasic.HashtableAddValue with the running
                    ' counter junctionID (0, 1, 2, …) and the object ID as text, so the counter
                    ' follows the order along the path. The ContainsKey test checks the object ID.
                    ApConfigBasic.HashtableAddValue(junctionOIDhash, junctionID, CStr(classUserID), False)
                    junctionID = junctionID + 1
                End If
                elementEID = pResultJunctions.Next()
            End While

            ' Edges are read the same way, with their own counter edgeID starting at 0.
            elementEID = pResultEdges.Next()
            While elementEID <> 0
                networkElements.QueryIDs(elementEID, esriElementType.esriETEdge, classUserClassID, classUserID, classUserSubID)

                If Not edgeOIDHash.ContainsKey(classUserID) Then
                    ApConfigBasic.HashtableAddValue(edgeOIDHash, edgeID, CStr(classUserID), False)
                    edgeID = edgeID + 1
                End If
                elementEID = pResultEdges.Next()
            End While

            NetworkTraceFindPaths = True


        Catch ex As Exception
            NetworkTraceFindPaths = False

        End Try

        Return NetworkTraceFindPaths

    End Function
    ''' <summary>
    ''' Follows line features by geometry alone, without network connectivity. From each feature it
    ''' queries the same feature class for lines that intersect its from point (upstream) or to
    ''' point (downstream), then keeps going from the ones found. Every reached object ID, the start
    ''' included, ends up in linkHash. linkHash must exist and must not already hold the start
    ''' feature's ID, or the first Add throws and the call returns False with exMessage set.
    ''' </summary>
    Public Shared Function TraceByEndPoints(ByVal lineFeature As IFeature, ByVal upstream As Boolean, ByRef linkHash As Hashtable, ByRef exMessage As String) As Boolean

        Dim aFeatureCursor As IFeatureCursor
        Dim intialfeatureHash As Hashtable
        Dim traceFeature As IFeature
        Try
            intialfeatureHash = New Hashtable
            ' add first feature to the feature hash
            intialfeatureHash.Add(CLng(lineFeature.OID), lineFeature)

            ' intialfeatureHash is the set queried in the current pass. traceHash starts as its
            ' copy and gathers the newly found features for the next pass.
            Dim traceHash As Hashtable = New Hashtable
            ' add first feature to the trace hash
            traceHash = intialfeatureHash.Clone
            'this hashtable prevents an infinite loop in case a link is already traced
            linkHash.Add(CLng(lineFeature.OID), CLng(lineFeature.OID))

            Dim traceCompleted As Boolean = False

            While Not traceCompleted


                For Each traceFeatureID As Long In intialfeatureHash.Keys
                    traceFeature = intialfeatureHash(traceFeatureID)
                    Dim aCurve As ICurve = traceFeature.ShapeCopy


                    Dim resultCount As Long

                    ' Upstream is taken as the digitized from end and downstream as the to end, so
                    ' the result follows the digitized direction of the lines.
                    If upstream Then
                        ' search next link according to from point of last link
                        aFeatureCursor = GDBHelper.SpatialQuery(lineFeature.Class, aCurve.FromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, resultCount, exMessage)
                    Else
                        ' search next link according to to points of last link
                        aFeatureCursor = GDBHelper.SpatialQuery(lineFeature.Class, aCurve.ToPoint, esriSpatialRelEnum.esriSpatialRelIntersects, resultCount, exMessage)
                    End If


                    Dim lineFeature1 As IFeature = aFeatureCursor.NextFeature()


                    While Not lineFeature1 Is Nothing

                        ' The feature being traced intersects its own end point and is skipped.
                        ' Any feature already in linkHash is skipped as well, which stops loops
                        ' and back-tracking.
                        If lineFeature1.OID <> traceFeature.OID Then
                            If Not linkHash.ContainsKey(CLng(lineFeature1.OID)) Then
                                linkHash.Add(CLng(lineFeature1.OID), CLng(lineFeature1.OID))
                                traceHash.Add(CLng(lineFeature1.OID), lineFeature1)
                            End If
                        End If

                        lineFeature1 = aFeatureCursor.NextFeature

                    End While

                    ' The cursor is released after each query and set to Nothing so the Finally
                    ' block does not release it a second time.
                    If Not aFeatureCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(aFeatureCursor)
                        aFeatureCursor = Nothing
                    End If
                Next


                ' Only the feature handled last in the pass (traceFeature) leaves traceHash; the
                ' others stay and are queried again next pass, but linkHash keeps them from adding
                ' anything twice. Each pass removes one entry, so the loop ends when traceHash is
                ' empty. Example: start A whose end touches B; pass 1 adds B and removes A,
                ' leaving {B}; pass 2 queries B, adds C and removes B.
                traceHash.Remove(CLng(traceFeature.OID))
                If traceHash.Count = 0 Then
                    traceCompleted = True
                End If
                intialfeatureHash = traceHash.Clone
            End While

            TraceByEndPoints = True


        Catch ex As Exception
            exMessage = ex.ToString()
            TraceByEndPoints = False

        Finally
            intialfeatureHash = Nothing

            If Not aFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aFeatureCursor)
                aFeatureCursor = Nothing
            End If

        End Try

        Return TraceByEndPoints

    End Function

    ''' <summary>
    ''' Sets the same flow direction on every edge element of the feature, since a complex edge
    ''' feature owns several EIDs. A feature whose class is not a network class is left unchanged
    ''' and the call still returns True. Only an exception gives False with exMessage set.
    ''' </summary>
    Public Shared Function AssignFlowDirection(ByVal feature As IFeature, _
                                                    ByVal flowdirection As esriFlowDirection, _
                                                    ByRef exMessage As String) As Boolean


        Try
            Dim uNetwork As IUtilityNetwork
            Dim featureClass As IFeatureClass = feature.Class
            If TypeOf featureClass Is INetworkClass Then
                uNetwork = CType(CType(featureClass, INetworkClass).GeometricNetwork.Network, IUtilityNetwork)

                Dim EID As Long
                Dim aEIDCursor As IEnumNetEID
                aEIDCursor = CType(uNetwork, INetElements).GetEIDs(featureClass.ObjectClassID, feature.OID, esriElementType.esriETEdge)

                ' The loop runs Count times and reads one EID per pass, so it relies on Count
                ' matching the number of EIDs in the fresh enumerator.
                For i As Integer = 1 To aEIDCursor.Count
                    EID = aEIDCursor.Next()
                    uNetwork.SetFlowDirection(EID, flowdirection)

                Next

            End If

            AssignFlowDirection = True


        Catch ex As Exception
            exMessage = ex.ToString
            AssignFlowDirection = False

        End Try

        Return AssignFlowDirection

    End Function

    ''' <summary>
    ''' Returns every element of the requested type that belongs to the feature, or Nothing with
    ''' exMessage filled when the lookup throws.
    ''' </summary>
    Public Shared Function GetFeatureEIDs(ByVal feature As IFeature, _
                                          ByVal eElType As esriElementType, _
                                          ByVal network As INetwork, _
                                          ByRef exMessage As String) As IEnumNetEID

        Dim enumNetEID As IEnumNetEID

        Try
            enumNetEID = CType(network, INetElements).GetEIDs(feature.Class.ObjectClassID, feature.OID, eElType)

        Catch ex As Exception
            exMessage = ex.ToString
            enumNetEID = Nothing

        End Try

        Return enumNetEID

    End Function
#Region "Calculate downstream length"
    'Traces downstream from the given junction EID.

    Public Shared Function DSEIDsByDSTrace(ByVal lJunctionEID As Long, ByVal pGeoNet As IGeometricNetwork, _
                                                    Optional ByRef pResultEdges As IEnumNetEID = Nothing, _
                                                     Optional ByRef pResultJunctions As IEnumNetEID = Nothing) As Boolean

        ' Traces everything downstream of one junction EID using a solver from CoreTraceSetup, so
        ' the extension's disabled layers, filters, weights and indeterminate-flow setting apply.
        ' Results come back through the ByRef enumerators, and the return is True only after the
        ' trace ran. Failure to build the flag or the solver sets Err.Number 103 or 104 and
        ' returns False; other exceptions are swallowed and also leave False.
        Dim pJunctionFlag As IJunctionFlag
        Dim pJunctionFlags(0) As IJunctionFlag
        Dim pFlowSolver As ITraceFlowSolver2

        Try

            ' Set first so that every early Exit Function and every swallowed exception returns
            ' False.
            DSEIDsByDSTrace = False
            pJunctionFlag = MakeJFlag(lJunctionEID, pGeoNet)

            If pJunctionFlag Is Nothing Then
                Err.Description = "Could not create Junction Flag"
                Err.Number = 103
                Exit Function
            End If

            pJunctionFlags(0) = pJunctionFlag
            ' A one-element flag array is passed with numFlags = 1. CoreTraceSetup returns Nothing
            ' when any of its steps fails, which is checked next.
            pFlowSolver = CType(CoreTraceSetup(pGeoNet, pJunctionFlags, 1, False), ITraceFlowSolver2)
            If pFlowSolver Is Nothing Then
                Err.Description = "Could not initialize trace flow solver"
                Err.Number = 104
                Exit Function
            End If

            pFlowSolver.FindFlowElements(esriFlowMethod.esriFMDownstream, esriFlowElements.esriFEJunctionsAndEdges, pResultJunctions, pResultEdges)
            DSEIDsByDSTrace = True

        Catch ex As Exception

        Finally
            pJunctionFlag = Nothing
            pFlowSolver = Nothing
        End Try

    End Function

    'Make a junction flag from the junction EID
    Public Shared Function MakeJFlag(ByVal lngJEID As Long, ByVal pGN As IGeometricNetwork) As IJunctionFlag

        ' Turns a junction EID into a junction flag by querying its class, object and sub IDs. An
        ' EID the network cannot resolve makes QueryIDs throw; the exception is swallowed and the
        ' function returns Nothing, which its callers test for.
        Try
            'define flag
            Dim pNetFlagJ As INetFlag
            Dim pJFlag As JunctionFlagClass = New JunctionFlagClass

            pNetFlagJ = pJFlag
            'add IDs
            Dim lCID As Long
            Dim lOID As Long
            Dim lSID As Long

            CType(pGN.Network, INetElements).QueryIDs(CType(lngJEID, Integer), esriElementType.esriETJunction, lCID, lOID, lSID)
            pNetFlagJ.UserClassID = CType(lCID, Integer)
            pNetFlagJ.UserID = lOID
            pNetFlagJ.UserSubID = CType(lSID, Integer)

            MakeJFlag = pJFlag

        Catch ex As Exception

        End Try

    End Function
    'Sets up a trace flow solver with the disabled layers, filters and weights of the UtilityNetworkAnalysisExt
    Public Shared Function CoreTraceSetup(ByVal pGeoNet As IGeometricNetwork, _
                                                  ByVal pJunctionFlags() As IJunctionFlag, ByVal numFlags As Long, _
                                                  Optional ByVal blnBarriers As Boolean = False, _
                                                  Optional ByVal pJuncElBars As INetElementBarriers = Nothing) As ITraceFlowSolver

        ' Builds a TraceFlowSolver whose settings copy the Utility Network Analysis extension's.
        ' The network is registered with and made current in the extension, and classes of layers
        ' the extension marks disabled are disabled in the solver. Junction and edge filter
        ' weights, filter types and ranges are copied, and named weights are looked up in the
        ' network schema. Then the numFlags junction flags are placed and the indeterminate-flow
        ' option is copied last. Any exception is swallowed and Nothing is returned.
        Try
            Dim iRange As Integer

            'check on UtilityNetworkAnalysisExt
            Dim pUNwExt As IUtilityNetworkAnalysisExt = CType(CreateObject("esriEditorExt.UtilityNetworkAnalysisExt"), IUtilityNetworkAnalysisExt)
            Dim pNWAE As INetworkAnalysisExt

            pNWAE = CType(pUNwExt, INetworkAnalysisExt)

            pNWAE.AddNetwork(pGeoNet)
            pNWAE.CurrentNetwork = pGeoNet
            Dim aUtilityNetwork As IUtilityNetwork


            aUtilityNetwork = CType(pGeoNet.Network, IUtilityNetwork)

            Dim pFlowSolver As INetSolver
            pFlowSolver = CType(New TraceFlowSolver, INetSolver)

            pFlowSolver.SourceNetwork = aUtilityNetwork

            Dim lngFC As Long

            Dim pFeatLayer As IFeatureLayer

            Dim pNWAEB As INetworkAnalysisExtBarriers
            pNWAEB = CType(pUNwExt, INetworkAnalysisExtBarriers)

            'continue with disabled layers setting for all tasks
            For lngFC = 0 To (pNWAE.FeatureLayerCount - 1)

                ' FeatureLayer is indexed from 0 to FeatureLayerCount - 1. Each disabled layer
                ' disables its whole feature class in the solver.
                pFeatLayer = pNWAE.FeatureLayer(CType(lngFC, Integer))

                If pNWAEB.GetDisabledLayer(pFeatLayer) Then
                    pFlowSolver.DisableElementClass(pFeatLayer.FeatureClass.FeatureClassID)
                End If
            Next

            'continue with weighting and barriers for the trace solver
            Dim pNWAEWEnv As INetworkAnalysisExtWeightFilter
            pNWAEWEnv = CType(pUNwExt, INetworkAnalysisExtWeightFilter)
            Dim pNWW As INetSolverWeights
            pNWW = CType(pFlowSolver, INetSolverWeights)
            'Junction filters
            Dim JunctionFilters As INetworkAnalysisExtWeightFilter
            JunctionFilters = pNWAEWEnv

            Dim pNWEJ As INetWeightEdit
            Dim lFWcount As Long
            lFWcount = pNWAEWEnv.FilterRangeCount(esriElementType.esriETJunction)

            ' Junction filtering is set up only when the extension holds at least one range. The
            ' range arrays are sized to the count and handed over by their first element with the
            ' count: two ranges fill indices 0 and 1, and SetFilterRanges receives alowRanges(0)
            ' and 2.
            If lFWcount > 0 Then

                pNWEJ = New NetWeight
                ' The filter weight is a new NetWeight carrying only the extension's weight name
                ' and filter type, not a weight object taken from the network schema.
                pNWEJ.WeightName = JunctionFilters.JunctionWeightFilterName
                Dim eESRIWeightT As esriWeightFilterType
                Dim bAND As Boolean
                JunctionFilters.GetFilterType(esriElementType.esriETJunction, eESRIWeightT, bAND)
                pNWEJ.WeightType = eESRIWeightT
                pNWW.JunctionFilterWeight = pNWEJ

                pNWW.SetFilterType(esriElementType.esriETJunction, eESRIWeightT, bAND)

                Dim alowRanges(lFWcount - 1) As Object
                Dim ahighRanges(lFWcount - 1) As Object
                'loop filters
                For iRange = 0 To (lFWcount - 1)
                    JunctionFilters.GetFilterRange(esriElementType.esriETJunction, iRange, alowRanges(iRange), ahighRanges(iRange))
                Next

                pNWW.SetFilterRanges(esriElementType.esriETJunction, lFWcount, alowRanges(0), ahighRanges(0))
            End If

            'Edge filters

            lFWcount = pNWAEWEnv.FilterRangeCount(esriElementType.esriETEdge)

            ' Edge filters use one filter type but two NetWeight objects, one for each digitized
            ' direction, named after the extension's from-to and to-from filter weights.
            If lFWcount > 0 Then

                Dim eESRIWeightT As esriWeightFilterType
                Dim bAND As Boolean
                JunctionFilters.GetFilterType(esriElementType.esriETEdge, eESRIWeightT, bAND)
                pNWEJ = New NetWeight
                pNWEJ.WeightName = JunctionFilters.FromToEdgeWeightFilterName
                pNWEJ.WeightType = eESRIWeightT
                pNWW.FromToEdgeFilterWeight = pNWEJ

                pNWEJ = New NetWeight
                pNWEJ.WeightName = JunctionFilters.ToFromEdgeWeightFilterName
                pNWEJ.WeightType = eESRIWeightT
                pNWW.ToFromEdgeFilterWeight = pNWEJ

                Dim alowRanges(lFWcount - 1) As Object
                Dim ahighRanges(lFWcount - 1) As Object

                For iRange = 0 To (lFWcount - 1)
                    JunctionFilters.GetFilterRange(esriElementType.esriETEdge, iRange, alowRanges(iRange), ahighRanges(iRange))
                Next
                pNWW.SetFilterType(esriElementType.esriETEdge, eESRIWeightT, bAND)
                pNWW.SetFilterRanges(esriElementType.esriETEdge, lFWcount, alowRanges(0), ahighRanges(0))
            End If
            'Edge weights
            Dim pNWS As INetSchema
            Dim sFromToEdgeWeightName As String
            Dim sToFromEdgeWeightName As String
            Dim sJunctionWeightName As String
            Dim pNetWeight As INetWeight

            JunctionFilters = Nothing


            Dim pWEnv As INetworkAnalysisExtWeights
            pWEnv = CType(pUNwExt, INetworkAnalysisExtWeights)
            pNWS = CType(pGeoNet.Network, INetSchema)
            sFromToEdgeWeightName = pWEnv.FromToEdgeWeightName
            sToFromEdgeWeightName = pWEnv.ToFromEdgeWeightName
            sJunctionWeightName = pWEnv.JunctionWeightName

            ' Each weight is assigned only when the extension names one; an empty name leaves that
            ' solver weight unset. WeightByName resolves a non-empty name in the network's schema.
            If sJunctionWeightName <> "" Then
                pNetWeight = pNWS.WeightByName(sJunctionWeightName)
                pNWW.JunctionWeight = pNetWeight
            End If

            If sFromToEdgeWeightName <> "" Then
                pNetWeight = pNWS.WeightByName(sFromToEdgeWeightName)
                pNWW.FromToEdgeWeight = pNetWeight
            End If

            If sToFromEdgeWeightName <> "" Then
                pNetWeight = pNWS.WeightByName(sToFromEdgeWeightName)
                pNWW.ToFromEdgeWeight = pNetWeight
            End If

            Dim pTraceFlowSolver As ITraceFlowSolver
            pTraceFlowSolver = pFlowSolver

            ' pJunctionFlags must hold at least numFlags contiguous flags starting at index 0;
            ' only the first element is passed by reference together with the count.
            pTraceFlowSolver.PutJunctionOrigins(numFlags, pJunctionFlags(0))
            'set indeterminates
            Dim pTask As ITraceTasks = CType(pUNwExt, ITraceTasks)
            ' Indeterminate flow follows the extension's trace-task setting.
            pTraceFlowSolver.TraceIndeterminateFlow = pTask.TraceIndeterminateFlow

            CoreTraceSetup = pTraceFlowSolver

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns a downstream length for junction lJEID by one of three methods, either summing a
    ''' length field through FieldIndices (UseLengthField) or using the solver's path cost. A
    ''' flagged failure sets bError and exits with the default return of 0, so 0 is a real length
    ''' only when bError is False. bError is never reset here, so callers pass it in as False.
    ''' Method 1 always sums fields, so it needs FieldIndices even when UseLengthField is False;
    ''' otherwise SumAttribsFromEIDs reports error 105.
    ''' </summary>
    Public Shared Function CalcDSLength(ByVal lJEID As Long, ByVal pGN As IGeometricNetwork, _
                                                    ByVal iMethod As Integer, Optional ByVal UseLengthField As Boolean = False, _
                                                    Optional ByVal FieldIndices As dCollection = Nothing, _
                                                    Optional ByRef dSegmentCost As Double = 0.0#, _
                                                    Optional ByRef bError As Boolean = False) As Double


        Dim pEnumNetEID As IEnumNetEID
        Dim pPathEdges As IEnumNetEID
        Dim dTempLen As Double
        ' Holds one path length per sink measured in method 3.
        Dim dReturnVal() As Double

        ' Filled by GetSinks with the EIDs of the sink junctions for method 3.
        Dim pEnumJunct As Collection
        Try

            ' Field sums need to know which field holds the length in each class, so a field
            ' request without FieldIndices is rejected at once with error 102.
            If UseLengthField And FieldIndices Is Nothing Then
                bError = True
                Err.Description = "FieldIndices not specified"
                Err.Number = 102
                Exit Function
            End If

            Select Case iMethod
                Case 1   'this should return only the downstream lengths in the same trib as lJEID
                    ' Only pResultEdges is passed, so the downstream junctions are discarded and
                    ' the edges of the full downstream trace are summed with edge-length
                    ' weighting.
                    If DSEIDsByDSTrace(lJEID, pGN, pEnumNetEID) Then

                        If pEnumNetEID.Count > 0 Then
                            dTempLen = SumAttribsFromEIDs(pEnumNetEID, esriElementType.esriETEdge, pGN, FieldIndices, ApHydroConfig.ApSummarizeOperation.ApSum, True, bError)
                        Else
                            dTempLen = 0.0# 'no lengths downstream
                        End If
                    Else
                        bError = True
                    End If
                ' Method 2 steps one segment downstream with DSEIDsByFindSource. Without a length
                ' field the result is the solver's cost for that step, which measures length only
                ' when the extension's edge weights do.
                Case 2 'this returns only the total downstream length of the line segment containing lJEID,
                    '   not a contribution from downstream tribs
                    If DSEIDsByFindSource(lJEID, pGN, pEnumNetEID, Nothing, dSegmentCost) Then
                        If UseLengthField Then
                            If pEnumNetEID.Count > 0 Then
                                dTempLen = SumAttribsFromEIDs(pEnumNetEID, esriElementType.esriETEdge, pGN, FieldIndices, ApHydroConfig.ApSummarizeOperation.ApSum, True, bError)
                            Else
                                dTempLen = 0.0# 'no lengths downstream
                            End If
                        Else
                            dTempLen = dSegmentCost 'the cost is the downstream length of the current line segment
                        End If
                    Else
                        bError = True
                    End If
                ' Method 3 measures the path to every downstream sink and returns the shortest.
                ' Example: sinks reached at costs 40 and 55 give dReturnVal = {40, 55}, and
                ' GetStatistics with ApMin is asked for 40.
                Case 3   'return the shortest length downstream of the outlet of a watershed, based on total cost to any sink
                    GetSinks(lJEID, pGN, False, pEnumJunct) 'pEnumJunct gets populated with sinks

                    ' GetSinks leaves Nothing after its own failure, and bError is set here. The
                    ' For Each below then throws on Nothing, which the Catch also turns into
                    ' bError.
                    If pEnumJunct Is Nothing Then
                        bError = True
                        Err.Description = "No Sinks Found"
                        Err.Number = 103
                    End If

                    dTempLen = 0.0#
                    Dim lTotCntr As Long = 0
                    For Each lSiD As Long In pEnumJunct
                        dTempLen = 0.0#
                        ' The start junction itself can come back as a sink and is skipped, since
                        ' a path to itself would have no edges.
                        If lSiD <> lJEID Then
                            If EIDsByPath(lJEID, lSiD, pGN, pPathEdges, Nothing, dSegmentCost) Then
                                If UseLengthField Then
                                    If pPathEdges.Count > 0 Then
                                        dTempLen = SumAttribsFromEIDs(pPathEdges, esriElementType.esriETEdge, pGN, FieldIndices, ApHydroConfig.ApSummarizeOperation.ApSum, True, bError)
                                    Else
                                        dTempLen = 0.0# 'no lengths downstream
                                    End If
                                    If bError Then
                                        Exit Function
                                    Else
                                        ' dReturnVal grows by one slot per measured sink, keeping
                                        ' earlier values; lTotCntr ends as the number of filled
                                        ' slots.
                                        ReDim Preserve dReturnVal(lTotCntr)
                                        dReturnVal(lTotCntr) = dTempLen
                                        lTotCntr = lTotCntr + 1
                                    End If
                                Else
                                    dTempLen = dSegmentCost 'the cost is the downstream length of the current line segment
                                    ReDim Preserve dReturnVal(lTotCntr)
                                    dReturnVal(lTotCntr) = dTempLen
                                    lTotCntr = lTotCntr + 1
                                End If
                            Else
                                bError = True
                                Exit Function
                            End If
                        Else
                            ' GetSinks returns the start junction only when nothing lies
                            ' downstream of it, so a single entry equal to lJEID means no sink
                            ' exists: error 104.
                            If lSiD = lJEID And pEnumJunct.Count = 1 Then bError = True : Err.Description = "Only Current Junction Returned" : Err.Number = 104 : Exit Function 'no downstream sink can be found
                        End If
                    Next

                    ' Stops before the minimum is taken if any path in the loop failed.
                    If bError Then Exit Function

                    'now return the shortest downstream length

                    If lTotCntr > 0 Then
                        dTempLen = GDBHelper.GetStatistics(dReturnVal, lTotCntr, ApHydroConfig.ApSummarizeOperation.ApMin) 'returns the minimum value of all elements in dReturnVal
                    End If
                ' Any other iMethod value is rejected with error 105 and returns 0.
                Case Else
                    bError = True
                    Err.Description = "Invalid iMethod"
                    Err.Number = 105
                    Exit Function
            End Select
            Return dTempLen
        Catch ex As Exception
            bError = True
        Finally
            pEnumNetEID = Nothing
            pEnumJunct = Nothing
        End Try
    End Function

    ' Function to sum the values from the given field index for network elements from the
    '  given enumeration.
    ' Optional weighting of each value by the length of the underlying portion of the edge that it represents.
    '-----------------------Possible Error Description Numbers--------------------------
    'Error Variable = Err.Number
    'Error Value = Err.Description
    'Error Description Number = 101 (pGN): GeometricNetwork not specified
    'Error Description Number = 102 (pNetEIDs): Element ID collection object not specified
    'Error Description Number = 103 (pNetEIDs.Count): Element count is  equal to zero
    'Error Description Number = 104 (pNetEIDs): Element Network and the given Geometric Network do not match
    'Error Description Number = 105 (FieldIndices): Field indices not defined.
    '----------------------------------------------------------------------------------
    Public Shared Function SumAttribsFromEIDs(ByVal pNetEIDs As IEnumNetEID, _
                                                        ByVal eElType As esriElementType, _
                                                        ByVal pGN As IGeometricNetwork, _
                                                        ByVal FieldIndices As dCollection, _
                                                        ByVal Operation As ApHydroConfig.ApSummarizeOperation, _
                                                        Optional ByVal WeighValsByEdgeLength As Boolean = False, _
                                                        Optional ByRef bError As Boolean = False) As Double

        'optionally weight edge/link values by the length fraction of edge portion in eElType = esriETEdge
        Dim pFeat As IFeature

        Dim lFieldIndex As Long
        Dim lEID As Long
        Dim lCID As Long
        Dim lOID As Long
        Dim lSID As Long
        Dim lC As Long
        Dim lO As Long
        Dim dSumVal As Double
        Dim pNetElems As INetElements
        ' Stays 1 unless edge-length weighting is on; then it takes the value
        ' GDBHelper.LengthFractionOfEdgeByEID gives for the current element.
        Dim dLengthScale As Double
        Dim pFClContain As IFeatureClassContainer
        Dim dReturnVal() As Double
        Dim lFeatCntr As Long

        ' Combines a numeric field over the features behind a set of EIDs. Each EID is resolved to
        ' a class and object ID, and the feature is fetched from the geometric network's class
        ' container. Its field index is looked up in FieldIndices under the class ID as text. The
        ' value, optionally scaled by dLengthScale, is collected for GDBHelper.GetStatistics with
        ' the requested Operation.
        Try

            ' The guards run in the order of the error table above; each sets bError and Err and
            ' returns 0.
            If pGN Is Nothing Then
                bError = True
                Err.Description = "pGN not specified"
                Err.Number = 101
                Exit Function
            End If
            If pNetEIDs Is Nothing Then
                bError = True
                Err.Description = "pNetEIDs not specified"
                Err.Number = 102
                Exit Function
            End If
            If pNetEIDs.Count = 0 Then
                bError = True
                Err.Description = "Element Count = 0"
                Err.Number = 103
                Exit Function
            End If
            ' Compares object references: the enumeration must come from the very network object
            ' of pGN, not merely an equivalent one.
            If pNetEIDs.Network Is pGN.Network = False Then
                bError = True
                Err.Description = "Element Network and Given Geometric Network Do Not Match"
                Err.Number = 104
                Exit Function
            End If
            If FieldIndices Is Nothing Then
                bError = True
                Err.Description = "FieldIndices not specified"
                Err.Number = 105
                Exit Function
            End If

            '******************************************
            'now collect the values from each EID and return the result
            lFeatCntr = 0
            dSumVal = CDbl(0)
            pFClContain = pGN
            pNetElems = pGN.Network
            ' Rewound so the Count-bounded loop reads every EID from the start.
            pNetEIDs.Reset()

            For lC = 1 To pNetEIDs.Count

                lEID = pNetEIDs.Next()
                pNetElems.QueryIDs(CType(lEID, Integer), eElType, lCID, lOID, lSID)


                'Optionally weight by the length fraction of the edge
                If WeighValsByEdgeLength Then
                    dLengthScale = GDBHelper.LengthFractionOfEdgeByEID(lEID, pGN)
                Else
                    dLengthScale = CDbl(1)
                End If
                '******
                pFeat = Nothing
                ' Scans the network's classes for the one whose ObjectClassID equals the element's
                ' user class ID and fetches the feature by object ID from it. When no class
                ' matches, pFeat stays Nothing and the element contributes nothing.
                For lO = 0 To pFClContain.ClassCount
                    If pFClContain.Class(CType(lO, Integer)).ObjectClassID = lCID Then
                        pFeat = pFClContain.Class(CType(lO, Integer)).GetFeature(CType(lOID, Integer))
                        Exit For
                    End If
                Next


                If pFeat IsNot Nothing Then
                    ' Classes without an entry in FieldIndices are skipped; an entry of 0 or less,
                    ' or a null field value, skips the feature too.
                    If FieldIndices.ReturnKeys().Contains(CStr(lCID)) Then

                        lFieldIndex = FieldIndices(CStr(lCID))
                        'skip invalid field indexes and null values
                        If lFieldIndex <= 0 Then GoTo Skip1
                        If IsDBNull(pFeat.Value(lFieldIndex)) Then GoTo Skip1
                        ' dSumVal holds only this feature's weighted value; combining happens in
                        ' GetStatistics. Example: lengths 100 and 50 with scales 1 and 0.5 put 100
                        ' and 25 into dReturnVal.
                        dSumVal = pFeat.Value(lFieldIndex) * dLengthScale
                        ReDim Preserve dReturnVal(lFeatCntr)
                        dReturnVal(lFeatCntr) = dSumVal
                        lFeatCntr = lFeatCntr + 1
                    End If
                End If
Skip1:
            Next

            ' lFeatCntr is the number of filled slots. An exception anywhere in the loop is
            ' swallowed and the function returns 0 without setting bError.
            Return GDBHelper.GetStatistics(dReturnVal, lFeatCntr, Operation)


        Catch ex As Exception
        Finally
            pFClContain = Nothing
            If Not pFeat Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
                pFeat = Nothing
            End If

            pNetElems = Nothing

        End Try


    End Function
#End Region


    ''' <summary>
    ''' Collects, in a new Collection keyed by the EID as text, the EIDs of the junctions where a
    ''' downstream trace from lJunctionEID ends. The start junction is left out unless it is the
    ''' only result, so a junction with nothing downstream returns itself. With
    ''' enforceAncillaryRole, only junctions whose feature has the sink ancillary role are kept.
    ''' This solver takes only the indeterminate-flow setting from the extension, not its disabled
    ''' layers, filters or weights. On any exception SinkCollection is set to Nothing.
    ''' </summary>
    Public Shared Sub GetSinks(ByVal lJunctionEID As Long, ByVal theGeometricNetwork As IGeometricNetwork, ByVal enforceAncillaryRole As Boolean, ByRef SinkCollection As Collection)
        Dim pFlag As IJunctionFlag
        Dim lSEID, lngUserClassID, lngUserId, lngUserSubId As Long
        Dim pNetwork As INetwork
        Dim pNetElements As INetElements
        Dim pResultJunctions As IEnumNetEID
        Dim pResultEdges As IEnumNetEID
        Dim pNetFlag As INetFlag
        Dim pJunctionFlags() As IJunctionFlag
        Dim pTraceFlowSolver As ITraceFlowSolver
        Dim pTraceTask As ITraceTasks
        Dim lC As Long

        Dim pJuncFeat As IJunctionFeature

        Try
            SinkCollection = New Collection
            pFlag = New JunctionFlag
            pNetFlag = pFlag

            pNetwork = theGeometricNetwork.Network
            pNetElements = pNetwork
            With pNetElements
                .QueryIDs(lJunctionEID, esriElementType.esriETJunction, lngUserClassID, lngUserId, lngUserSubId)
            End With

            pNetFlag.UserClassID = CType(lngUserClassID, Integer)
            pNetFlag.UserID = CType(lngUserId, Integer)
            pNetFlag.UserSubID = CType(lngUserSubId, Integer)

            pTraceFlowSolver = New TraceFlowSolver
            CType(pTraceFlowSolver, INetSolver).SourceNetwork = pNetwork
            ReDim pJunctionFlags(0)
            pJunctionFlags(0) = pFlag
            pTraceFlowSolver.PutJunctionOrigins(1, pJunctionFlags(0))

            pTraceTask = CType(CreateObject("esriEditorExt.UtilityNetworkAnalysisExt"), ITraceTasks)
            pTraceFlowSolver.TraceIndeterminateFlow = pTraceTask.TraceIndeterminateFlow
            pTraceFlowSolver.FindFlowEndElements(esriFlowMethod.esriFMDownstream, esriFlowElements.esriFEJunctions, pResultJunctions, pResultEdges)

            Dim junctionCount As Long
            junctionCount = pResultJunctions.Count
            pResultJunctions.Reset()

            For lC = 1 To junctionCount
                lSEID = pResultJunctions.Next
                ' Example: results {12, 30, 45} with start 12 store 30 and 45, while a lone result
                ' {12} is stored because the count is 1.
                If Not (lSEID = lJunctionEID And junctionCount > 1) Then
                    SinkCollection.Add(lSEID, CType(lSEID, String))
                End If
            Next
            If enforceAncillaryRole Then
                For Each netEID As Object In SinkCollection

                    pNetElements.QueryIDs(CType(CLng(netEID), Integer), esriElementType.esriETJunction, lngUserClassID, lngUserId, lngUserSubId)
                    Dim pElementDescription As INetElementDescription = New NetElementDescription
                    Dim pDescriptionEdit As INetElementDescriptionEdit = CType(pElementDescription, INetElementDescriptionEdit)
                    pDescriptionEdit.ElementType = esriElementType.esriETJunction
                    pDescriptionEdit.UserClassID = CType(lngUserClassID, Integer)
                    pDescriptionEdit.UserID = CType(lngUserId, Integer)
                    pDescriptionEdit.UserSubID = CType(lngUserSubId, Integer)
                    ' The EID is turned into an element description so that the geometric network
                    ' can return the junction feature and its ancillary role.
                    pJuncFeat = theGeometricNetwork.NetworkFeature(pElementDescription)
                    If pJuncFeat.NetworkAncillaryRole <> esriNetworkFeatureAncillaryRole.esriNFARSink Then
                        SinkCollection.Remove(CStr(netEID))
                    End If
                Next
            End If

        Catch ex As Exception
            SinkCollection = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Finds the path between two junction EIDs with a CoreTraceSetup solver holding both as flags,
    ''' so the extension's weights apply. The cost of the single segment is returned in
    ''' dSegmentCost. Only the path edges reach the caller: pResultJunctions is ByVal, so the
    ''' junctions the solver returns stay local. Flag or solver failure sets Err 103 or 104 and
    ''' returns False; other exceptions are swallowed with False.
    ''' </summary>
    Public Shared Function EIDsByPath(ByVal lJunctionEID1 As Long, ByVal lJunctionEID2 As Long, ByVal pGeoNet As IGeometricNetwork, _
                                                Optional ByRef pResultEdges As IEnumNetEID = Nothing, _
                                                           Optional ByVal pResultJunctions As IEnumNetEID = Nothing, _
                                                           Optional ByRef dSegmentCost As Double = 0.0#) As Boolean

        Dim pJunctionFlag1 As IJunctionFlag
        Dim pJunctionFlags(1) As IJunctionFlag
        Dim pFlowSolver As ITraceFlowSolver2
        Dim dEdgeFlowCosts(0) As Double

        Try

            EIDsByPath = False
            pJunctionFlag1 = MakeJFlag(lJunctionEID1, pGeoNet)

            If pJunctionFlag1 Is Nothing Then
                Err.Description = "Could not create Junction Flag"
                Err.Number = 103
                Exit Function
            End If

            pJunctionFlags(0) = pJunctionFlag1

            'Now make the second flag
            pJunctionFlag1 = MakeJFlag(lJunctionEID2, pGeoNet)
            If pJunctionFlag1 Is Nothing Then
                Err.Description = "Could not create Junction Flag"
                Err.Number = 103
                Exit Function
            End If

            pJunctionFlags(1) = pJunctionFlag1

            pFlowSolver = CType(CoreTraceSetup(pGeoNet, pJunctionFlags, 2, False), ITraceFlowSolver2)
            If pFlowSolver Is Nothing Then
                Err.Description = "Could not initialize trace flow solver"
                Err.Number = 104
                Exit Function
            End If

            ' The search uses the upstream flow method with the min-sum objective. Two flags make
            ' one segment, hence count 1 and a single cost slot.
            pFlowSolver.FindPath(esriFlowMethod.esriFMUpstream, esriShortestPathObjFn.esriSPObjFnMinSum, pResultJunctions, pResultEdges, 1, dEdgeFlowCosts(0))

            dSegmentCost = dEdgeFlowCosts(0)
            EIDsByPath = True

        Catch ex As Exception
        Finally
            pJunctionFlag1 = Nothing
            pFlowSolver = Nothing
        End Try


    End Function


    ''' <summary>
    ''' Compares only the dataset names of the extension's current network and pGeomNetwork, so two
    ''' networks with the same name compare equal. Returns False on a name mismatch and also when
    ''' anything throws, since the function's default is False.
    ''' </summary>
    Public Shared Function IsCurrentNetwork(ByRef pGeomNetwork As IGeometricNetwork) As Boolean

        Try

            Dim pSubNetwork As IGeometricNetwork = CType(CType(CreateObject("esriEditorExt.UtilityNetworkAnalysisExt"), IUtilityNetworkAnalysisExt), INetworkAnalysisExt).CurrentNetwork
            Dim pSubNetwrkDataset As IDataset = CType(pGeomNetwork, IDataset)
            If CType(pSubNetwork, IDataset).Name <> pSubNetwrkDataset.Name Then
                IsCurrentNetwork = False
                Exit Function
            End If


            IsCurrentNetwork = True

        Catch ex As Exception

        End Try
    End Function

    'This finds the next downstream end junction from the current junction.  It only traces 1 segment away from the current junction.
    Public Shared Function DSEIDsByFindSource(ByVal lJunctionEID As Long, ByVal pGeoNet As IGeometricNetwork, _
                                                    Optional ByRef pResultEdges As IEnumNetEID = Nothing, _
                                                     Optional ByRef pResultJunctions As IEnumNetEID = Nothing, _
                                                     Optional ByRef dSegmentCost As Double = 0.0#) As Boolean

        ' Calls FindSource from a single junction flag with the extension's settings via
        ' CoreTraceSetup, and dSegmentCost receives the one cost the solver reports. Flag or
        ' solver failure sets Err 103 or 104 and returns False.
        Dim pJunctionFlag As IJunctionFlag
        Dim pJunctionFlags(0) As IJunctionFlag
        Dim dEdgeFlowCosts(0) As Double
        Dim pFlowSolver As ITraceFlowSolver2

        Try

            DSEIDsByFindSource = False
            pJunctionFlag = MakeJFlag(lJunctionEID, pGeoNet)

            If pJunctionFlag Is Nothing Then
                Err.Description = "Could not create Junction Flag"
                Err.Number = 103
                Exit Function
            End If

            pJunctionFlags(0) = pJunctionFlag
            pFlowSolver = CType(CoreTraceSetup(pGeoNet, pJunctionFlags, 1, False), ITraceFlowSolver2)
            If pFlowSolver Is Nothing Then
                Err.Description = "Could not initialize trace flow solver"
                Err.Number = 104
                Exit Function
            End If

            pFlowSolver.FindSource(esriFlowMethod.esriFMDownstream, esriShortestPathObjFn.esriSPObjFnMinSum, pResultJunctions, pResultEdges, 1, dEdgeFlowCosts(0))
            dSegmentCost = dEdgeFlowCosts(0)
            DSEIDsByFindSource = True

        Catch ex As Exception

        Finally
            pJunctionFlag = Nothing
            pFlowSolver = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Traces from the element at pPoint and shows the result as a selection in the running
    ''' application's Utility Network Analysis extension. The extension's current network is
    ''' switched to pGeoNet for the call and restored in Finally, also on failure. Returns 0 on
    ''' success, 20003 when the extension is not loaded, and -1 with exMessage on an exception. The
    ''' integer flow arguments are cast to the solver's enums, so they must hold valid enum values.
    ''' </summary>
    Public Shared Function FindFlowElements(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
                                            ByVal pGeoNet As IGeometricNetwork, _
                                            ByVal pPoint As IPoint, _
                                            ByVal esriFlowMethod As Integer, _
                                            ByVal esriFlowElements As Integer, _
                                            ByRef exMessage As String, _
                                            Optional ByRef pJunctionEIDs As IEnumNetEID = Nothing, _
                                            Optional ByRef pEdgeEIDs As IEnumNetEID = Nothing) As Long

        Dim aUID As UID = New UIDClass
        Dim networkAnalysisHelper As INetworkAnalysisExt
        Dim pNetWork As IGeometricNetwork
        Dim pUtilNetwork As INetwork
        Dim pFlowSolver As ITraceFlowSolver
        Dim pEdgeFlags(1) As IEdgeFlag
        Dim pJunctionFlags(1) As IJunctionFlag
        Dim pCurrentEdgeFlag As INetFlag
        Dim pCurrentJunctionFlag As INetFlag
        Dim currentJunctionEID As Long
        Dim pNetElements As INetElements
        Dim currentEdgeEID As Long
        Dim flagUserClassID As Long
        Dim flagUserID As Long
        Dim flagUserSubID As Long

        Try

            'Get the Utility Network Analysis extension which is used
            'to show the trace results.
            aUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

            ' Looks up the extension already loaded in pApp, so the selection created below
            ' appears in that application.
            networkAnalysisHelper = CType(pApp.FindExtensionByCLSID(aUID), INetworkAnalysisExt)
            If networkAnalysisHelper Is Nothing Then
                exMessage = "Could not find UtilityNetworkAnalysisExt!"
                Return 20003
            End If

            Dim pFlowHelper As INetworkAnalysisExtResults = networkAnalysisHelper

            ' The previous current network is kept in pNetWork so that the Finally block can put
            ' it back.
            pNetWork = networkAnalysisHelper.CurrentNetwork
            networkAnalysisHelper.CurrentNetwork = pGeoNet

            'Make sure we have a network
            pUtilNetwork = pGeoNet.Network

            ' Create the ITraceFlowsolver object
            pFlowSolver = New TraceFlowSolver
            CType(pFlowSolver, INetSolver).SourceNetwork = pUtilNetwork

            pNetElements = pUtilNetwork

            'Attempt to locate a junction element based on the flag point.
            currentJunctionEID = pGeoNet.JunctionElement(pPoint)
            If currentJunctionEID > 0 Then
                pNetElements.QueryIDs(currentJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                pCurrentJunctionFlag = New JunctionFlag
                pCurrentJunctionFlag.UserClassID = CType(flagUserClassID, Integer)
                pCurrentJunctionFlag.UserID = flagUserID
                pCurrentJunctionFlag.UserSubID = CType(flagUserSubID, Integer)
                pCurrentJunctionFlag.Label = "Junction"
                pJunctionFlags(0) = pCurrentJunctionFlag
                pFlowSolver.PutJunctionOrigins(1, pJunctionFlags(0))

            Else
                'Attempt to locate an edge element based on the flag point.
                currentEdgeEID = pGeoNet.EdgeElement(pPoint)

                If currentEdgeEID > 0 Then
                    pNetElements.QueryIDs(currentEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    pCurrentEdgeFlag = New EdgeFlag
                    pCurrentEdgeFlag.UserClassID = CType(flagUserClassID, Integer)
                    pCurrentEdgeFlag.UserID = flagUserID
                    pCurrentEdgeFlag.UserSubID = CType(flagUserSubID, Integer)
                    pCurrentEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pCurrentEdgeFlag
                    pFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                End If
            End If

            pFlowSolver.FindFlowElements(CType(esriFlowMethod, esriFlowMethod), _
            CType(esriFlowElements, esriFlowElements), _
            pJunctionEIDs, pEdgeEIDs)


            ' CreateSelection turns the returned enumerations into the extension's result
            ' selection; the Return still passes through Finally.
            pFlowHelper.CreateSelection(pJunctionEIDs, pEdgeEIDs)
            Return 0 'Success

        Catch ex As Exception
            FindFlowElements = -1
            exMessage = ex.ToString
        Finally
            'restore the current network of the extension
            If Not networkAnalysisHelper Is Nothing Then
                networkAnalysisHelper.CurrentNetwork = pNetWork
            End If
        End Try

    End Function


    ''' <summary>
    ''' Same trace as FindFlowElements without touching the extension: nothing is selected, no
    ''' current network changes, and results come back only through pJunctionEIDs and pEdgeEIDs.
    ''' Returns 0 on success and -1 with exMessage on an exception.
    ''' </summary>
    Public Shared Function FindFlowElementsForServer(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
                                            ByVal pGeoNet As IGeometricNetwork, _
                                            ByVal pPoint As IPoint, _
                                            ByVal esriFlowMethod As Integer, _
                                            ByVal esriFlowElements As Integer, _
                                            ByRef exMessage As String, _
                                            Optional ByRef pJunctionEIDs As IEnumNetEID = Nothing, _
                                            Optional ByRef pEdgeEIDs As IEnumNetEID = Nothing) As Long
        Try
            Dim pUtilNetwork As INetwork
            Dim pFlowSolver As ITraceFlowSolver
            Dim pEdgeFlags(1) As IEdgeFlag
            Dim pJunctionFlags(1) As IJunctionFlag
            Dim pCurrentEdgeFlag As INetFlag
            Dim pCurrentJunctionFlag As INetFlag
            Dim currentJunctionEID As Long
            Dim pNetElements As INetElements
            Dim currentEdgeEID As Long
            Dim flagUserClassID As Long
            Dim flagUserID As Long
            Dim flagUserSubID As Long

            'Make sure we have a network
            pUtilNetwork = pGeoNet.Network

            ' Create the ITraceFlowsolver object
            pFlowSolver = New TraceFlowSolver
            CType(pFlowSolver, INetSolver).SourceNetwork = pUtilNetwork



            pNetElements = pUtilNetwork

            'Attempt to locate a junction element based on the flag point.
            currentJunctionEID = pGeoNet.JunctionElement(pPoint)
            If currentJunctionEID > 0 Then
                pNetElements.QueryIDs(currentJunctionEID, esriElementType.esriETJunction, flagUserClassID, flagUserID, flagUserSubID)
                pCurrentJunctionFlag = New JunctionFlag
                pCurrentJunctionFlag.UserClassID = CType(flagUserClassID, Integer)
                pCurrentJunctionFlag.UserID = flagUserID
                pCurrentJunctionFlag.UserSubID = CType(flagUserSubID, Integer)
                pCurrentJunctionFlag.Label = "Junction"
                pJunctionFlags(0) = pCurrentJunctionFlag
                pFlowSolver.PutJunctionOrigins(1, pJunctionFlags(0))

            Else
                'Attempt to locate an edge element based on the flag point.
                currentEdgeEID = pGeoNet.EdgeElement(pPoint)

                If currentEdgeEID > 0 Then
                    pNetElements.QueryIDs(currentEdgeEID, esriElementType.esriETEdge, flagUserClassID, flagUserID, flagUserSubID)
                    pCurrentEdgeFlag = New EdgeFlag
                    pCurrentEdgeFlag.UserClassID = CType(flagUserClassID, Integer)
                    pCurrentEdgeFlag.UserID = flagUserID
                    pCurrentEdgeFlag.UserSubID = CType(flagUserSubID, Integer)
                    pCurrentEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pCurrentEdgeFlag
                    pFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                End If
            End If

            pFlowSolver.FindFlowElements(CType(esriFlowMethod, esriFlowMethod), _
                                        CType(esriFlowElements, esriFlowElements), _
                                        pJunctionEIDs, pEdgeEIDs)

            FindFlowElementsForServer = 0
        Catch ex As Exception
            FindFlowElementsForServer = -1
            exMessage = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Returns the first EID of the requested type for a network feature; a complex edge has
    ''' several EIDs and only the first is returned. Non-network features and exceptions give 0.
    ''' </summary>
    Public Shared Function GetFeatureEID(ByVal pFeat As IFeature, ByVal eElType As esriElementType) As Long
        Try
            If TypeOf pFeat Is INetworkFeature Then
                Dim pNetFeat As INetworkFeature = CType(pFeat, INetworkFeature)
                GetFeatureEID = CType(pNetFeat.GeometricNetwork.Network, INetElements).GetEIDs(pFeat.Class.ObjectClassID, pFeat.OID, eElType).Next()
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' A junction counts as on the network when at least one edge is attached to it. A geometric
    ''' network without a logical network, or any exception, gives False.
    ''' </summary>
    Public Shared Function JEIDisOnNetwork(ByVal lJEID As Long, ByVal pGN As IGeometricNetwork) As Boolean
        'Check to see if the given incoming JEID is connected to any edge of the network.

        Dim pNetwork As INetwork

        Try

            pNetwork = pGN.Network
            If pNetwork Is Nothing Then
                JEIDisOnNetwork = False
                Exit Function
            End If

            If CType(pNetwork, INetTopology).GetAdjacentEdgeCount(CType(lJEID, Integer)) > 0 Then
                JEIDisOnNetwork = True
            Else
                JEIDisOnNetwork = False
            End If
        Catch ex As Exception

        Finally
            pNetwork = Nothing
        End Try


    End Function

    'Finds a junction EID that is connected to the network at the location of the given junction
    Public Shared Function FindJEIDOnNetwork(ByVal lJEID As Long, ByVal pGN As IGeometricNetwork) As Long

        ' Looks for a connected junction at the location of junction lJEID. It first searches
        ' simple-junction features that intersect its shape, then those within a buffer of 1 unit
        ' of the shape's spatial reference. The first hit with an attached edge wins, scanning the
        ' network's classes in container order. Returns 0 when nothing is found, when the junction
        ' feature is missing, or on an exception.
        Dim pEFCurs As IFeatureCursor
        Dim pClickFeat As IFeature
        Dim lEFEid As Long
        Dim pEUtilNet As IUtilityNetworkAnalysisExt
        Dim pEditNetAnalysis As INetworkAnalysisExt
        Dim pNetElements As INetElements
        Dim lCID As Long, lOID As Long, lSID As Long
        Dim pFeatColl As IFeatureClassContainer, pFeat As IFeature, pFCl As IFeatureClass, pSpFilt As ISpatialFilter
        Dim lC As Long, lFld As Long
        Dim pTopoOpOut As ITopologicalOperator, sGeometryField As String, pFld As IField

        Try
            ' Returns 0 at once when the extension object cannot be created.
            pEUtilNet = CreateObject("esriEditorExt.UtilityNetworkAnalysisExt")
            If pEUtilNet Is Nothing Then Exit Function
            pEditNetAnalysis = CType(pEUtilNet, INetworkAnalysisExt)

            pNetElements = CType(pGN.Network, INetElements)
            pNetElements.QueryIDs(CType(lJEID, Integer), esriElementType.esriETJunction, lCID, lOID, lSID)
            pFeatColl = CType(pGN, IFeatureClassContainer)
            pFCl = pFeatColl.ClassByID(CType(lCID, Integer))
            pFeat = pFCl.GetFeature(CType(lOID, Integer))
            If pFeat Is Nothing Then Exit Function

            pSpFilt = New SpatialFilter
            pSpFilt.Geometry = pFeat.Shape
            pSpFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            ' Two passes run over the same classes: pass 1 with the exact shape, pass 2 with a
            ' buffer of 1. A junction found in pass 1 ends the search before the buffer is built.
            For lC = 1 To 2
                If lC = 2 Then
                    'second pass: search within a buffer of 1 around the junction
                    pTopoOpOut = CType(pFeat.ShapeCopy, ITopologicalOperator)

                    pSpFilt = New SpatialFilter
                    pSpFilt.Geometry = pTopoOpOut.Buffer(1)
                    pSpFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    If Not pTopoOpOut Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOpOut)
                        pTopoOpOut = Nothing
                    End If
                End If
                Dim pFLCall As IEnumFeatureClass
                pFLCall = pFeatColl.Classes
                pFCl = pFLCall.Next()
                While Not pFCl Is Nothing
                    ' Only simple junction classes are searched, and only through their geometry
                    ' field, which is found by scanning the fields.
                    If Not pFCl.FeatureType = esriFeatureType.esriFTSimpleJunction Then GoTo NextOutLine
                    sGeometryField = ""
                    For lFld = 0 To pFCl.Fields.FieldCount - 1
                        pFld = pFCl.Fields.Field(CType(lFld, Integer))
                        If pFld.Type = esriFieldType.esriFieldTypeGeometry Then sGeometryField = pFld.Name : Exit For
                    Next
                    If sGeometryField = "" Then GoTo NextOutLine 'Fc has no geometry field

                    pSpFilt.GeometryField = sGeometryField
                    If Not pEFCurs Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pEFCurs)
                        pEFCurs = Nothing
                    End If
                    pEFCurs = pFCl.Search(pSpFilt, False)
                    pClickFeat = pEFCurs.NextFeature

                    While Not pClickFeat Is Nothing
                        ' Sub ID -1 is passed to GetEID, as in the other junction lookups here;
                        ' the resulting EID is then tested for attached edges.
                        lEFEid = pNetElements.GetEID(pFCl.ObjectClassID, pClickFeat.OID, -1, esriElementType.esriETJunction)
                        If JEIDisOnNetwork(lEFEid, pGN) Then
                            FindJEIDOnNetwork = lEFEid
                            Exit Function
                        End If
                        pClickFeat = pEFCurs.NextFeature
                    End While
NextOutLine:
                    pFCl = pFLCall.Next
                End While
            Next

        Catch ex As Exception

        Finally
            pEUtilNet = Nothing
            pNetElements = Nothing
            pFeat = Nothing
            pSpFilt = Nothing
            pFCl = Nothing
            If Not pEFCurs Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEFCurs)
                pEFCurs = Nothing
            End If
            pClickFeat = Nothing
            pFld = Nothing
        End Try

    End Function

    'Finds the OID of the next downstream junction of the same feature class as the input junction.
    'Returns 1 if found, 0 if none is found and -1 on error.
    Public Shared Function NextDSJunctionID(ByVal pInJunc As IFeature, ByRef lDSOID As Long, ByVal bChkSpatCoin As Boolean) As Long

        Dim lngOID As Long
        Dim pGN As IGeometricNetwork
        Dim pFC As IFeatureClass

        Dim iFCID As Long
        Dim iJunctionEID, iOID As Integer
        Dim pNE As INetElements
        Dim pJuncFeat As INetworkFeature
        Dim pTopo As INetTopology
        Dim lNEdgeCnt As Integer
        Dim alEdgeEIDs() As Integer
        Dim pbIsFromJuncs() As Boolean
        Dim iEdge As Integer
        Dim iFJE, iTJE As Long
        Dim pUtilNW As IUtilityNetwork
        Dim lngFC As Long
        Dim lDSEID As Long

        Dim pFeatCurs As IFeatureCursor

        ' Walks downstream breadth-first from the input junction along edges whose flow direction
        ' is set. At each new junction it asks DSJunctionFound whether it matches the input's
        ' class, and the first match ends the walk with its OID in lDSOID. Queued junctions are
        ' recorded so loops in the network cannot repeat. An input junction without attached edges
        ' is first replaced by a connected one at its location.
        Try
            iFCID = pInJunc.Class.ObjectClassID  'Get the object class ID of the input Junction feature 

            If TypeOf pInJunc Is INetworkFeature Then
                pJuncFeat = CType(pInJunc, INetworkFeature)
            Else
                NextDSJunctionID = -1
                Err.Description = "Input Feature Not Network Feature"
                Err.Number = 101
                Exit Function
            End If

            pGN = pJuncFeat.GeometricNetwork
            Dim pNWk As INetwork = pGN.Network   'Get the network of the current junction 
            pNE = pNWk
            pTopo = pNWk
            pUtilNW = pNWk

            If CType(CType(CreateObject("esriEditorExt.UtilityNetworkAnalysisExt"), IUtilityNetworkAnalysisExt), INetworkAnalysisExt) Is Nothing Then
                NextDSJunctionID = -1
                Err.Description = "NetworkAnalysisExt Not Found"
                Err.Number = 102
                Exit Function
            End If

            pFC = pInJunc.Class
            iJunctionEID = pNE.GetEID(iFCID, pInJunc.OID, -1, esriElementType.esriETJunction)
            If JEIDisOnNetwork(iJunctionEID, pGN) = False Then iJunctionEID = CType(FindJEIDOnNetwork(iJunctionEID, pGN), Integer)
            ' FindJEIDOnNetwork gives 0 when no connected junction exists near the input, so the
            ' walk cannot start.
            If iJunctionEID = 0 Then NextDSJunctionID = 0 : Exit Function 'no valid JEID on the network

            ' pLDSEIDHash holds every junction EID already queued, keyed by its text; lDSJunctions
            ' is the queue of junctions still to examine.
            Dim pLDSEIDHash As dCollection = New dCollection 'store all the visited EIDs, check to avoid an infinite loop
            Dim lDSJunctions As New List(Of Integer)
            lDSJunctions.Add(iJunctionEID)

            pLDSEIDHash.Add(iJunctionEID, CStr(iJunctionEID))

            ' The For bound is evaluated once, as 1, when the loop starts. Each pass reads the
            ' head of the list, removes it and steps iOID back to 0, so Next brings iOID back to 1
            ' and the new head is read. The list therefore works as a first-in first-out queue
            ' until Exit For on an empty list. Example: {J1} finds J2 and J3, giving {J2, J3};
            ' then J2 is handled, then J3.
            For iOID = 1 To lDSJunctions.Count 'use a for statement and error control instead of a while
                iJunctionEID = CInt(lDSJunctions.Item(iOID - 1))
                lNEdgeCnt = pTopo.GetAdjacentEdgeCount(iJunctionEID) 'Get connectivity information of the current Junction

                ' A junction with no attached edges ends the whole call with 0, even if other
                ' queued branches are still unexamined.
                If lNEdgeCnt = 0 Then
                    NextDSJunctionID = 0
                    Exit Function
                End If

                ReDim alEdgeEIDs(lNEdgeCnt - 1)
                ReDim pbIsFromJuncs(lNEdgeCnt - 1)

                ' GetAdjacentEdges fills the two arrays through their first elements, so they are
                ' sized to the edge count first.
                pTopo.GetAdjacentEdges(iJunctionEID, lNEdgeCnt, alEdgeEIDs(0), pbIsFromJuncs(0))
                For lngFC = 1 To lNEdgeCnt 'Loop through all the adjacent edges of the junction
                    lDSEID = 0

                    iEdge = alEdgeEIDs(lngFC - 1)
                    pTopo.GetFromToJunctionEIDs(iEdge, iFJE, iTJE)
                    ' An edge leads downstream from this junction only when its flow direction is
                    ' set: against-flow with this junction at the to end, or with-flow with this
                    ' junction at the from end. Edges with any other flow direction are not
                    ' followed. Example: edge 8 digitized J1→J2 and marked esriFDWithFlow makes J2
                    ' downstream of J1.
                    If pUtilNW.GetFlowDirection(iEdge) = esriFlowDirection.esriFDAgainstFlow And iTJE = iJunctionEID Then
                        'flow runs against the digitized direction, so the from junction is downstream
                        If pLDSEIDHash.ReturnKeys().Contains(CStr(iFJE)) = False Then
                            lDSEID = iFJE

                            ' A match ends the walk right away. Otherwise the junction joins the
                            ' queue and the visited set, so its own downstream edges are examined
                            ' later.
                            lngOID = DSJunctionFound(pGN, lDSEID, iFCID, bChkSpatCoin) 'lngOID contains the OID of the next valid junction
                            If lngOID <> 0 Then
                                lDSOID = lngOID : NextDSJunctionID = 1 : Exit Function
                            End If
                            lDSJunctions.Add(CInt(lDSEID)) 'Add downstream junctions to the list
                            pLDSEIDHash.Add(lDSEID, CStr(lDSEID))
                        End If
                    ElseIf pUtilNW.GetFlowDirection(iEdge) = esriFlowDirection.esriFDWithFlow And iFJE = iJunctionEID Then
                        'flow runs with the digitized direction, so the to junction is downstream
                        If pLDSEIDHash.ReturnKeys().Contains(CStr(iTJE)) = False Then
                            lDSEID = iTJE

                            lngOID = DSJunctionFound(pGN, lDSEID, iFCID, bChkSpatCoin) 'lngOID contains the OID of the next valid junction
                            If lngOID <> 0 Then
                                lDSOID = lngOID : NextDSJunctionID = 1 : Exit Function
                            End If
                            lDSJunctions.Add(CInt(lDSEID)) 'Add downstream junctions to the list
                            pLDSEIDHash.Add(lDSEID, CStr(lDSEID))
                        End If
                    End If

                Next
                ' Removing the processed head and decrementing iOID is what turns the fixed-bound
                ' For into a queue loop.
                lDSJunctions.RemoveAt(iOID - 1)
                iOID = iOID - 1
                If lDSJunctions.Count = 0 Then
                    Exit For
                End If
            Next
            ' Reached when the queue empties without any junction of the input class.
            NextDSJunctionID = 0 'found a junction EID with no valid downstream junctions

        Catch ex As Exception
            NextDSJunctionID = -1
        Finally
            If Not pGN Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGN)
                pGN = Nothing
            End If
            pNE = Nothing
            If Not pFC Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If
            If Not pFeatCurs Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCurs)
                pFeatCurs = Nothing
            End If
            pTopo = Nothing
            pUtilNW = Nothing
        End Try


    End Function
    ''' Returns the OID of the junction found at the given downstream EID, or 0 if none is found
    Public Shared Function DSJunctionFound(ByVal pGN As IGeometricNetwork, ByVal lDownEID As Long, ByVal lInClassID As Long, ByVal bChkSpatCoin As Boolean) As Long
        Dim pFC As IFeatureClass
        Dim pEnumFC As IEnumFeatureClass
        Dim iFCID As Long, lOID, lSID As Long
        Dim pFeatCurs As IFeatureCursor
        Dim pFeat As IFeature
        Dim pNetElements As INetElements
        Dim pSpFilter As ISpatialFilter
        Dim lOutEID As Long
        Dim pFoundFeat As IFeature
        Dim pNetFeat As IFeature
        ' Decides whether downstream junction lDownEID stands for a junction of class lInClassID
        ' and returns that junction's OID, else 0. A junction of the class itself is returned
        ' directly. With bChkSpatCoin a feature of the class lying at the same place counts too,
        ' preferring a connected one found by FindJEIDOnNetwork. When the class is not a simple
        ' junction class of the network, the raised error is caught and 0 comes back.
        Try
            DSJunctionFound = 0

            pNetElements = CType(pGN.Network, INetElements)
            pEnumFC = pGN.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFC.Reset()
            pFC = pEnumFC.Next
            While Not pFC Is Nothing
                ' Only simple junction classes are searched; pFC is Nothing afterwards when none
                ' has the requested ObjectClassID.
                If pFC.ObjectClassID = lInClassID Then Exit While
                pFC = pEnumFC.Next
            End While
            If pFC Is Nothing Then
                Err.Description = "Could not obtain feature class with ClassID = " & CStr(lInClassID)
                Err.Number = 239300
                Err.Raise(Err.Number, , Err.Description)
            End If
            With pNetElements
                .QueryIDs(CType(lDownEID, Integer), esriElementType.esriETJunction, iFCID, lOID, lSID)
            End With

            ' Compares the user class ID from QueryIDs with the caller's ObjectClassID.
            If iFCID = lInClassID Then 'lDownEID is a junction of the requested class
                DSJunctionFound = lOID
                Exit Function
            End If

            If bChkSpatCoin Then
                'Look for a junction of the requested class at the same location
                pFeat = GetFeatureFromEID(lDownEID, esriElementType.esriETJunction, pGN)
                ' Takes the first feature of the requested class that intersects the downstream
                ' junction's shape.
                If pFeat Is Nothing = False Then
                    pSpFilter = New SpatialFilter
                    pSpFilter.Geometry = pFeat.Shape
                    pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pFeatCurs = pFC.Search(pSpFilter, False)
                    pFoundFeat = pFeatCurs.NextFeature
                    If pFoundFeat Is Nothing = False Then

                        lOutEID = GetFeatureEID(pFoundFeat, esriElementType.esriETJunction)
                        ' A coincident feature that is not connected is swapped for a connected
                        ' junction at its place, but only when that junction is of the requested
                        ' class. Otherwise the coincident feature's own OID is returned.
                        If Not JEIDisOnNetwork(lOutEID, pGN) Then
                            lOutEID = FindJEIDOnNetwork(lOutEID, pGN)
                            If lOutEID <> 0 Then
                                pNetFeat = GetFeatureFromEID(lOutEID, esriElementType.esriETJunction, pGN)
                                If pNetFeat.Class.ObjectClassID = lInClassID Then
                                    DSJunctionFound = pNetFeat.OID
                                    Exit Function
                                End If
                            End If
                        End If
                        DSJunctionFound = pFoundFeat.OID
                        Exit Function
                    End If
                    If Not pFeatCurs Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCurs)
                        pFeatCurs = Nothing
                    End If
                End If
            End If

        Catch ex As Exception
        Finally
            If Not pFeatCurs Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCurs)
                pFeatCurs = Nothing
            End If
        End Try
    End Function
    ''' Finds the OIDs of all next downstream junctions of the same feature class as the input junction
    Public Shared Function NextDSJunctionsIDs(ByVal pInJunc As IFeature, ByRef lDSOID As Collection, ByVal bChkSpatCoin As Boolean) As Long

        Dim lngOID As Long
        Dim pGN As IGeometricNetwork
        Dim pFC As IFeatureClass

        Dim iFCID As Long
        Dim iJunctionEID, iOID, iEdge As Integer
        Dim pNE As INetElements
        Dim pJuncFeat As INetworkFeature
        Dim pTopo As INetTopology
        Dim pTopoEn As INetTopologyEditGEN
        Dim lNEdgeCnt As Integer
        Dim alEdgeEIDs() As Integer
        Dim bIsFromJuncs() As Boolean
        Dim lngFC As Long

        Dim lFJO, lTJO As Long
        Dim pUtilNW As IUtilityNetwork
        Dim lDSEID As Long
        Dim pEditorExtW As IUtilityNetworkAnalysisExt

        Dim pFeatCurs As IFeatureCursor

        ' Same breadth-first downstream walk as NextDSJunctionID, but it does not stop at the
        ' first match. Every junction of the input class that is reached is added to lDSOID and
        ' its branch ends there, while non-matching junctions are queued to continue. Returns 1
        ' when any match was found, 0 when none, and -1 on error. A queued junction with no
        ' attached edges still ends the call with 0, even when lDSOID already holds matches.
        Try
            lDSOID = New Collection
            'Get the object class ID of the input Junction feature 
            iFCID = pInJunc.Class.ObjectClassID
            If TypeOf pInJunc Is INetworkFeature Then
                pJuncFeat = CType(pInJunc, INetworkFeature)
            Else
                NextDSJunctionsIDs = -1
                Err.Description = "Input Feature Not Network Feature"
                Err.Number = 101
                Exit Function
            End If

            pGN = pJuncFeat.GeometricNetwork
            Dim pNWk As INetwork
            'Get the network of the current junction 
            pNWk = pGN.Network
            pNE = pNWk
            pTopo = pNWk
            pTopoEn = pNWk
            pUtilNW = pNWk

            pEditorExtW = CreateObject("esriEditorExt.UtilityNetworkAnalysisExt")

            If CType(pEditorExtW, INetworkAnalysisExt) Is Nothing Then
                NextDSJunctionsIDs = -1
                Err.Description = "NetworkAnalysisExt Not Found"
                Err.Number = 102
                Exit Function
            End If

            pFC = pInJunc.Class
            iJunctionEID = pNE.GetEID(iFCID, pInJunc.OID, -1, esriElementType.esriETJunction)
            If JEIDisOnNetwork(iJunctionEID, pGN) = False Then iJunctionEID = CType(FindJEIDOnNetwork(iJunctionEID, pGN), Integer)
            If iJunctionEID = 0 Then NextDSJunctionsIDs = 0 : Exit Function
            ' Matching junctions are not put into pLDSEIDHash, and lDSOID takes entries without
            ' keys, so a matching junction reached along two edges appears twice.
            Dim pLDSEIDHash As New Collection 'store all the visited EIDs in a collection object, check to avoid an infinite loop
            Dim lDSJunctions As New Collection
            lDSJunctions.Add(iJunctionEID) 'This one gets processed below
            pLDSEIDHash.Add(iJunctionEID, CStr(iJunctionEID))

            ' Collection indices start at 1, and the bound is fixed at 1 when the loop starts.
            ' Each pass reads item 1, removes it and steps iOID back to 0, so Next returns to 1
            ' and the Collection acts as a queue.
            For iOID = 1 To lDSJunctions.Count 'use a for statement and error control instead of a while
                iJunctionEID = CInt(CLng(lDSJunctions(iOID)))
                'Get connectivity information of the current Junction 
                lNEdgeCnt = pTopo.GetAdjacentEdgeCount(iJunctionEID)
                If lNEdgeCnt = 0 Then NextDSJunctionsIDs = 0 : Exit Function
                'Now get all the adjacent edges of the current Junction
                ReDim alEdgeEIDs(lNEdgeCnt - 1)
                ReDim bIsFromJuncs(lNEdgeCnt - 1)
                ' INetTopologyEditGEN takes whole arrays rather than first elements; both are
                ' sized to the edge count first.
                pTopoEn.GetAdjacentEdges(iJunctionEID, alEdgeEIDs, bIsFromJuncs)

                For lngFC = 1 To lNEdgeCnt 'Loop through all the adjacent edges of the junction
                    lDSEID = 0

                    iEdge = alEdgeEIDs(lngFC - 1)
                    pTopo.GetFromToJunctionEIDs(iEdge, lFJO, lTJO)
                    If pUtilNW.GetFlowDirection(iEdge) = esriFlowDirection.esriFDAgainstFlow And lTJO = iJunctionEID Then
                        'flow runs against the digitized direction, so the from junction is downstream
                        If pLDSEIDHash.Contains(CStr(lFJO)) = False Then
                            lDSEID = lFJO
                            lngOID = DSJunctionFound(pGN, lDSEID, iFCID, bChkSpatCoin) 'lngOID contains the OID of the next valid junction
                            If lngOID <> 0 Then
                                lDSOID.Add(lngOID)
                                NextDSJunctionsIDs = 1
                            Else 'add non-Junctions to collection and list
                                lDSJunctions.Add(lDSEID)
                                pLDSEIDHash.Add(lDSEID, CStr(lDSEID))
                            End If
                        End If
                    ElseIf pUtilNW.GetFlowDirection(iEdge) = esriFlowDirection.esriFDWithFlow And lFJO = iJunctionEID Then
                        'flow runs with the digitized direction, so the to junction is downstream
                        If pLDSEIDHash.Contains(CStr(lTJO)) = False Then
                            lDSEID = lTJO
                            lngOID = DSJunctionFound(pGN, lDSEID, iFCID, bChkSpatCoin) 'lngOID contains the OID of the next valid junction
                            If lngOID <> 0 Then
                                lDSOID.Add(lngOID)
                                NextDSJunctionsIDs = 1
                            Else 'add non-Junctions to collection and list
                                lDSJunctions.Add(lDSEID)
                                pLDSEIDHash.Add(lDSEID, CStr(lDSEID))
                            End If
                        End If
                    End If
                Next
                lDSJunctions.Remove(iOID)
                iOID = iOID - 1 'decrement from the for start ref
                If lDSJunctions.Count = 0 Then
                    Exit For
                End If
            Next
            If lDSOID.Count = 0 Then
                NextDSJunctionsIDs = 0 'found a junction EID with no valid downstream junctions
            End If

        Catch ex As Exception
            NextDSJunctionsIDs = -1
        Finally
            If Not pGN Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGN)
                pGN = Nothing
            End If
            pNE = Nothing

            If Not pFC Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If

            If Not pEditorExtW Is Nothing Then
                pEditorExtW = Nothing
            End If
            If Not pFeatCurs Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCurs)
                pFeatCurs = Nothing
            End If
            pTopo = Nothing
            pUtilNW = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns all EIDs of the given type for the feature, or Nothing when the lookup throws.
    ''' </summary>
    Public Shared Function GetFeatureEIDs2(ByVal pFeat As IFeature, ByVal eElType As esriElementType, ByVal pNetwork As INetwork) As IEnumNetEID
        Try
            GetFeatureEIDs2 = CType(pNetwork, INetElements).GetEIDs(pFeat.Class.ObjectClassID, pFeat.OID, eElType)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>Returns the from or to junction EID of the given edge EID
    ''' </summary>
    Public Shared Function GetEndJunctionEID(ByVal lEdgeEID As Long, ByVal pGN As IGeometricNetwork, ByVal bFromEID As Boolean) As Long
        Dim lFJO, lTJO As Long
        Dim pNte As INetTopology

        ' Reads both end junctions of the edge and returns the from junction when bFromEID is
        ' True, else the to junction; an exception gives 0.
        Try
            pNte = pGN.Network

            'Get the from and to junctions of the edge 
            pNte.GetFromToJunctionEIDs(CType(lEdgeEID, Integer), lFJO, lTJO)

            If bFromEID Then
                GetEndJunctionEID = lFJO
            Else
                GetEndJunctionEID = lTJO
            End If
        Catch ex As Exception

        End Try

    End Function

#Region "Edge Geometry Elements"

    ' Get a Feature from its network element id and geometric network object.
    Public Shared Function GetFeatureFromEID(ByVal theEID As Long, _
                                             ByVal elType As esriElementType, _
                                             ByVal pGeomNet As IGeometricNetwork _
                                            ) As IFeature

        Dim aUID As New UID
        Dim theOID, theSID, theCID As Long
        ' Resolves the EID to class and object IDs, then fetches the feature from the geometric
        ' network's class container; any failure returns Nothing.
        Try
            With CType(pGeomNet.Network, INetElements)
                .QueryIDs(CType(theEID, Integer), elType, theCID, theOID, theSID)
            End With

            'now that we have the class ID and the OID, get the Feature
            GetFeatureFromEID = CType(pGeomNet, IFeatureClassContainer).ClassByID(CType(theCID, Integer)).GetFeature(CType(theOID, Integer))

        Catch ex As Exception
        End Try


    End Function

    ' Returns the geometry of the edge element with the given EID.
    Public Shared Function EIDGeometry(ByVal lEdgeEID As Long, ByVal pGN As IGeometricNetwork) As IGeometry

        Try
            Dim lngFID As Long, lngOID As Long, lngUID As Long

            Dim pNetElements As INetElements
            Dim toFeat As IEdgeFeature
            pNetElements = CType(pGN.Network, INetElements)
            toFeat = CType(GetFeatureFromEID(lEdgeEID, esriElementType.esriETEdge, pGN), IEdgeFeature)
            pNetElements.QueryIDs(CType(lEdgeEID, Integer), esriElementType.esriETEdge, lngFID, lngOID, lngUID)

            ' The sub ID selects the part of the edge feature's geometry that this one element
            ' covers, which is smaller than the whole shape for a complex edge.
            Return toFeat.GeometryForEdgeElement(CType(lngUID, Integer))
        Catch ex As Exception

        End Try
    End Function

#End Region
    'Used to quickly get the network features of a feature class from an enumeration of EIDs
    Public Shared Function GetNetFeatures(ByVal pGeoNet As IGeometricNetwork, ByVal pEnumNetEID As IEnumNetEID, _
    ByVal pFeatureClass As IFeatureClass, ByVal bIsJunction As Boolean) As Hashtable

        'This function is used to get ALL feature objects on a network from a network element enumerator
        '   Use this function instead of multiple calls to WeightingTools.GetNetworkFeature since it works with a FeatureClass

        Dim pNE As INetElements
        Dim i As Long

        Dim sSFCLID As Integer

        Dim lEID As Long
        Dim lFeatureOID, lFeatureCLID, lFeatureSID As Long
        Dim pNetworkFeature As INetworkFeature
        'add hashtable
        Dim netFeatHash As New Hashtable

        ' Reads EIDs from the enumerator's current position until Next gives 0, without resetting
        ' it first. It keeps only those whose user class ID equals pFeatureClass.FeatureClassID
        ' and fetches each feature by object ID. Entries go through
        ' ApConfigBasic.HashtableAddValue with the object ID. An exception is logged and the table
        ' built so far is returned, and the end-of-function log entry is written either way.
        Try
            pNE = pGeoNet.Network
            i = 0
            lEID = pEnumNetEID.Next 'eid

            sSFCLID = pFeatureClass.FeatureClassID 'retrieve the class id of the feature class
            While lEID <> 0
                i = i + 1
                'QI
                If bIsJunction Then
                    pNE.QueryIDs(CType(lEID, Integer), esriElementType.esriETJunction, lFeatureCLID, lFeatureOID, lFeatureSID)
                Else
                    pNE.QueryIDs(CType(lEID, Integer), esriElementType.esriETEdge, lFeatureCLID, lFeatureOID, lFeatureSID)
                End If

                If lFeatureCLID = sSFCLID Then
                    'Add the feature record to the feature hash
                    pNetworkFeature = CType(pFeatureClass.GetFeature(CType(lFeatureOID, Integer)), INetworkFeature)
                    ApConfigBasic.HashtableAddValue(netFeatHash, lFeatureOID, pNetworkFeature, False)
                End If


                lEID = pEnumNetEID.Next 'eid

            End While
        Catch ex As Exception
            ApConfig.Write2Log("GetNetFeatures:" & ex.ToString, True, -1, True, "", Nothing)
        Finally
            ApConfig.Write2Log("EndD of GetNetFeatures", True, -1, True, "", Nothing)
        End Try

        Return netFeatHash

    End Function

    Public Shared Function GetNetworkFeatureClass(ByVal pGeometricNetWork As IGeometricNetwork, ByVal lFeatureClassID As Long) As IFeatureClass
        Dim pEnumFC As IEnumFeatureClass
        Dim pFC As IFeatureClass
        Dim bFlag As Boolean
        ' Searches simple junction, then simple edge, then complex edge classes for a matching
        ' FeatureClassID and returns the first hit. Other class types are not searched. When
        ' nothing matches, the last loop ends with pFC Nothing, which is returned, and an
        ' exception also returns Nothing.
        Try
            bFlag = False
            ' Search the simple junction, simple edge and complex edge classes of the network
            pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFC.Reset()
            pFC = pEnumFC.Next
            While Not pFC Is Nothing
                If pFC.FeatureClassID = lFeatureClassID Then
                    bFlag = True
                    Exit While
                End If
                pFC = pEnumFC.Next
            End While
            If Not bFlag Then

                pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFC.Reset()
                pFC = pEnumFC.Next
                While Not pFC Is Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFlag = True
                        Exit While
                    End If
                    pFC = pEnumFC.Next
                End While
            End If
            If Not bFlag Then

                pEnumFC = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFC.Reset()
                pFC = pEnumFC.Next
                While Not pFC Is Nothing
                    If pFC.FeatureClassID = lFeatureClassID Then
                        bFlag = True
                        Exit While
                    End If
                    pFC = pEnumFC.Next
                End While
            End If
        Catch ex As Exception
            pFC = Nothing
        Finally
            GetNetworkFeatureClass = pFC
        End Try

    End Function

    ''' <summary>Traces from the network element nearest to a point geometry
    ''' </summary>
    ''' <param name="dSnapDist">snap tolerance used to find the nearest network element</param>
    Public Shared Function TraceUpstream(ByVal pGeoNet As IGeometricNetwork, ByVal pPoint As IPoint, _
    ByVal pMap As IMap, _
    ByVal FlowMethod As esriFlowMethod, _
    ByVal FlowElements As esriFlowElements, _
    ByVal dSnapDist As Double, _
    ByRef pJunctionEIDs As IEnumNetEID, _
    ByRef pEdgeEIDs As IEnumNetEID, _
    Optional ByVal CheckJunction As Boolean = True, Optional ByRef messages As IGPMessages = Nothing) As Long
        Dim lJunctionEID, lCID, lOID, lSID, lEdgeEID As Long
        Dim dSegmentCost As Double
        ' Start time in ticks, passed to the timing log entry in Finally when bit 1 of WebDebug is
        ' set.
        Dim mBeginTicks As Long = System.DateTime.Now.Ticks
        ' Snaps the point with PointToEID against pMap, to the nearest junction within dSnapDist
        ' (when CheckJunction) or else the nearest edge, and traces in the direction FlowMethod
        ' gives. Returns the number of junction EIDs plus edge EIDs found, 0 when nothing lies
        ' within tolerance, or -1 after an exception. The exception is logged and added to
        ' messages when they are given.
        Try
            Dim pNetwork As INetwork
            Dim pFlowSolver As ITraceFlowSolver
            Dim pEdgeFlags(1) As IEdgeFlag
            Dim pJunctionFlags(1) As IJunctionFlag
            Dim pCurrentEdgeFlag As INetFlag
            Dim pCurrentJunctionFlag As INetFlag
            Dim pNetElements As INetElements

            Dim pPointToEID As IPointToEID
            Dim eSearchPoint As IPoint

            pNetwork = pGeoNet.Network
            pFlowSolver = New TraceFlowSolver
            CType(pFlowSolver, INetSolver).SourceNetwork = pNetwork

            pNetElements = pNetwork

            pPointToEID = New PointToEID
            pPointToEID.GeometricNetwork = pGeoNet
            pPointToEID.SourceMap = pMap
            pPointToEID.SnapTolerance = dSnapDist  'a multiple of the NW tolerance.  0 is an exact match.
            ' Bit 2 of ApConfigBasic.WebDebug switches on the detailed log lines.
            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)

            End If

            ' The search point is a new Point with only X and Y copied from pPoint.
            eSearchPoint = New ESRI.ArcGIS.Geometry.Point
            eSearchPoint.X = pPoint.X
            eSearchPoint.Y = pPoint.Y

            ApConfig.Write2Log("psearchpoint " & eSearchPoint.X & " " & eSearchPoint.Y, False, -1, True, "", Nothing)

            Dim pJuncPoint As IPoint = New ESRI.ArcGIS.Geometry.Point

            If CheckJunction Then
                pPointToEID.GetNearestJunction(eSearchPoint, lJunctionEID, pJuncPoint) 'first check to see if there's a close junction and snap to it
                If (ApConfigBasic.WebDebug And 2) = 2 Then
                    ApConfig.Write2Log("Trace upstream: junction lEID = " & lJunctionEID, False, -1, True, "", Nothing)

                End If
                ' Only a positive EID counts as found; otherwise the edge search below runs.
                If lJunctionEID > 0 Then
                    pNetElements.QueryIDs(lJunctionEID, esriElementType.esriETJunction, lCID, lOID, lSID)

                    pCurrentJunctionFlag = New JunctionFlag
                    pCurrentJunctionFlag.UserClassID = CType(lCID, Integer)
                    pCurrentJunctionFlag.UserID = lOID
                    pCurrentJunctionFlag.UserSubID = CType(lSID, Integer)
                    pCurrentJunctionFlag.Label = "Junction"
                    pJunctionFlags(0) = pCurrentJunctionFlag
                    pFlowSolver.PutJunctionOrigins(1, pJunctionFlags(0))
                End If
            End If
            ' Also reached when CheckJunction is False, since lJunctionEID keeps its initial 0.
            If lJunctionEID <= 0 Then
                pPointToEID.GetNearestEdge(eSearchPoint, lEdgeEID, pJuncPoint, dSegmentCost) 'finds the nearest edge EID within tolerance (=0 if not found nearby)
                If (ApConfigBasic.WebDebug And 2) = 2 Then
                    ApConfig.Write2Log("Trace upstream: edge lEID = " & lEdgeEID, False, -1, True, "", Nothing)

                End If
                If lEdgeEID > 0 Then

                    pNetElements.QueryIDs(lEdgeEID, esriElementType.esriETEdge, lCID, lOID, lSID)
                    pCurrentEdgeFlag = New EdgeFlag

                    pCurrentEdgeFlag.UserClassID = CType(lCID, Integer)
                    pCurrentEdgeFlag.UserID = lOID
                    pCurrentEdgeFlag.UserSubID = CType(lSID, Integer)
                    pCurrentEdgeFlag.Label = "Edge"
                    pEdgeFlags(0) = pCurrentEdgeFlag
                    pFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
                    ApConfig.Write2Log("trace upstream first try leid " & lEdgeEID, False, -1, True, "", Nothing)
                Else
                    ApConfig.Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
                End If
            End If
            If lEdgeEID > 0 Or lJunctionEID > 0 Then
                pFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)

                ' The count is junctions plus edges. Either enumerator may be Nothing, depending
                ' on FlowElements, and then adds nothing.
                If Not pJunctionEIDs Is Nothing Then TraceUpstream = pJunctionEIDs.Count
                If Not pEdgeEIDs Is Nothing Then TraceUpstream = TraceUpstream + pEdgeEIDs.Count
            Else
                'No network element found: project the point into the spatial reference of the network
                Dim pGeoDS As IGeoDataset
                ' When nothing was found, the caller's pPoint is projected in place into the
                ' network's spatial reference and the function returns 0.
                pGeoDS = CType(pGeoNet, IGeoDataset)
                pPoint.Project(pGeoDS.SpatialReference)
                eSearchPoint = pPoint
            End If

        Catch ex As Exception
            ApConfig.Write2Log("TraceUpstream: " & ex.ToString, False, -1, True, "", Nothing)
            TraceUpstream = -1
            If Not messages Is Nothing Then
                messages.AddError(2, "TraceUpstream:" & ex.ToString)
            End If
        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("TraceUpstream: ", False, mBeginTicks, True, "", Nothing)
            End If
        End Try

    End Function

    ''' <summary>Traces from the edge given by a UserClassID and ElementOID
    ''' </summary>
    ''' <param name="dSnapDist">snap distance, only written to the log</param>
    Public Shared Function TraceUpstream1(ByVal pGeoNet As IGeometricNetwork, _
                                          ByVal lUserClassID As Integer, ByVal lElementOID As Integer, _
    ByVal FlowMethod As esriFlowMethod, _
    ByVal FlowElements As esriFlowElements, _
    ByVal dSnapDist As Double, _
    ByRef pJunctionEIDs As IEnumNetEID, _
    ByRef pEdgeEIDs As IEnumNetEID, _
    Optional ByRef pEndJunctionEIDs As IEnumNetEID = Nothing, _
    Optional ByRef pEndEdgeEIDs As IEnumNetEID = Nothing, _
    Optional ByVal lEdgeToNodeEID As Integer = -1, _
    Optional ByRef bMissInitialEdge As Boolean = False, _
    Optional ByRef messages As IGPMessages = Nothing) As Long

        Dim lCID, lOID As Long
        Dim mBeginTicks As Long = System.DateTime.Now.Ticks
        ' Traces from a known edge feature, given by class ID and object ID, instead of snapping a
        ' point. For a downstream trace with lEdgeToNodeEID set, when the trace ends at exactly
        ' one junction, pEdgeEIDs is replaced by the downstream path from junction lEdgeToNodeEID
        ' to that end junction and bMissInitialEdge is set. Returns junction count plus edge
        ' count, 0 when the edge has no EID, and -1 after a logged exception.
        Try
            Dim pNetwork As INetwork
            Dim pFlowSolver As ITraceFlowSolver
            Dim pEdgeFlags(1) As IEdgeFlag
            Dim pJunctionFlags(1) As IJunctionFlag
            Dim pCurrentEdgeFlag As INetFlag
            Dim pCurrentJunctionFlag As INetFlag
            Dim pNetElements As INetElements

            Dim lEdgeEID As Long
            Dim pPathJunctionEIDs As IEnumNetEID

            pNetwork = pGeoNet.Network
            pFlowSolver = New TraceFlowSolver
            CType(pFlowSolver, INetSolver).SourceNetwork = pNetwork
            pNetElements = pNetwork

            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log("Trace upstream: snap distance = " & dSnapDist, False, -1, True, "", Nothing)

            End If
            ' Sub ID -1 is passed to GetEID; an EID of 0 or less means the feature is not an edge
            ' of this network.
            lEdgeEID = pNetElements.GetEID(lUserClassID, lElementOID, -1, esriElementType.esriETEdge)
            If (ApConfigBasic.WebDebug And 2) = 2 Then
                ApConfig.Write2Log("Trace upstream1: edge lEID = " & lEdgeEID, False, -1, True, "", Nothing)

            End If
            If lEdgeEID > 0 Then

                ' QueryIDs writes class ID, object ID and sub ID in that order. Here lUserClassID
                ' is overwritten with the class ID, lCID receives the object ID and lOID the sub
                ' ID, and the flag is filled accordingly.
                pNetElements.QueryIDs(lEdgeEID, esriElementType.esriETEdge, lUserClassID, lCID, lOID)
                pCurrentEdgeFlag = New EdgeFlag

                pCurrentEdgeFlag.UserClassID = lUserClassID
                pCurrentEdgeFlag.UserID = lCID
                pCurrentEdgeFlag.UserSubID = lOID
                pCurrentEdgeFlag.Label = "Edge"
                pEdgeFlags(0) = pCurrentEdgeFlag
                pFlowSolver.PutEdgeOrigins(1, pEdgeFlags(0))
            Else
                ApConfig.Write2Log("TraceUpstream:No nearby network element is found.", False, -1, True, "", Nothing)
            End If

            If lEdgeEID > 0 Then
                pFlowSolver.FindFlowElements(FlowMethod, FlowElements, pJunctionEIDs, pEdgeEIDs)
                'add the first segment when only its from node is in the group after the trace
                If FlowMethod = esriFlowMethod.esriFMDownstream AndAlso lEdgeToNodeEID > -1 Then

                    ' Runs only for downstream traces with lEdgeToNodeEID set, since the default
                    ' -1 skips it. The end elements of the trace decide whether a path is added.
                    pFlowSolver.FindFlowEndElements(FlowMethod, esriFlowElements.esriFEJunctionsAndEdges, _
                                                    pEndJunctionEIDs, pEndEdgeEIDs)
                    Dim lWeightCount As Integer
                    Dim aFlowRoots(0) As Object

                    ' The path is built only when the trace ends at one junction; with several end
                    ' junctions, pEdgeEIDs keeps the plain trace result.
                    If pEndJunctionEIDs.Count = 1 Then
                        pNetwork = pGeoNet.Network
                        Dim pSchmLayer As INetSchema
                        pSchmLayer = CType(pNetwork, INetSchema)
                        Dim pTraceFlowSolvergen As ITraceFlowSolver
                        Dim pFlowSolverG As ITraceFlowSolverGen

                        pTraceFlowSolvergen = New TraceFlowSolver
                        pFlowSolverG = pTraceFlowSolvergen

                        CType(pTraceFlowSolvergen, INetSolver).SourceNetwork = pNetwork
                        pNetElements = pNetwork
                        lWeightCount = pSchmLayer.WeightCount

                        Dim lSourceJunctionEID As Long = pEndJunctionEIDs.Next

                        GetNetworkFeatureClass(pGeoNet, lUserClassID)
                        ' Same output order again: lUserClassID, lCID and lOID become the class,
                        ' object and sub ID of junction lEdgeToNodeEID, which fill the source flag
                        ' below.
                        pNetElements.QueryIDs(lEdgeToNodeEID, esriElementType.esriETJunction, lUserClassID, lCID, lOID)
                        Dim eSearchPoint As IPoint
                        eSearchPoint = CType(GetNetworkFeatureClass(pGeoNet, lUserClassID).GetFeature(CType(lCID, Integer)).ShapeCopy, IPoint)
                        Dim pToNodeEID As Long = pGeoNet.EdgeElement(eSearchPoint)

                        'Now make a junction flag for the to node of the snapped edge
                        pCurrentJunctionFlag = New JunctionFlag
                        pCurrentJunctionFlag.UserClassID = lUserClassID
                        pCurrentJunctionFlag.UserID = lCID
                        pCurrentJunctionFlag.UserSubID = lOID
                        pCurrentJunctionFlag.Label = "Source Junction"
                        pJunctionFlags(0) = pCurrentJunctionFlag

                        pNetElements.QueryIDs(CType(lSourceJunctionEID, Integer), esriElementType.esriETJunction, lUserClassID, lCID, lOID)

                        pCurrentJunctionFlag = New JunctionFlag
                        pCurrentJunctionFlag.UserClassID = lUserClassID
                        pCurrentJunctionFlag.UserID = lCID
                        pCurrentJunctionFlag.UserSubID = lOID
                        pCurrentJunctionFlag.Label = "End Junction"
                        pJunctionFlags(1) = pCurrentJunctionFlag
                        ' Source and end flags go in together through ITraceFlowSolverGen, which
                        ' takes the whole array.
                        pFlowSolverG.PutJunctionOrigins(pJunctionFlags)

                        'Find the path between the two junctions
                        lWeightCount = 1
                        ' The path replaces pEdgeEIDs, while pJunctionEIDs keeps the junctions of
                        ' the original trace. lWeightCount is 1 because two flags make one
                        ' segment, whose cost goes into aFlowRoots.
                        pFlowSolverG.FindPath(esriFlowMethod.esriFMDownstream, _
                        esriShortestPathObjFn.esriSPObjFnMinMax, _
                        pPathJunctionEIDs, _
                        pEdgeEIDs, _
                        lWeightCount, _
                        aFlowRoots)

                        bMissInitialEdge = True   'Signal to output traces that we have added an extrapolated starting edge.

                    End If
                End If

                ' Either enumerator may be Nothing, depending on FlowElements, and then adds
                ' nothing to the count.
                If Not pJunctionEIDs Is Nothing Then TraceUpstream1 = pJunctionEIDs.Count
                If Not pEdgeEIDs Is Nothing Then TraceUpstream1 = TraceUpstream1 + pEdgeEIDs.Count
            End If

        Catch ex As Exception
            ApConfig.Write2Log("TraceUpstream1: " & ex.ToString, False, -1, True, "", Nothing)
            TraceUpstream1 = -1
            If Not messages Is Nothing Then
                messages.AddError(2, ex.ToString)
            End If
        Finally
            If (ApConfigBasic.WebDebug And 1) = 1 Then
                ApConfig.Write2Log("TraceUpstream1: ", False, mBeginTicks, True, "", Nothing)
            End If
        End Try

    End Function

End Class
