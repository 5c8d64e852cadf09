''' <summary>
''' The flow splits of a drainage line flow split table (FEATUREID: the line that splits,
''' NEXTDOWNID: a line downstream of the split), kept as ApSplitters.
''' </summary>
Public Class ApFlowSplitMgr
    Private ReadOnly m_Splitters As New ApSplitters

    Public Sub New(ByVal pFlowSplitTable As ESRI.ArcGIS.Geodatabase.ITable)
        Dim iFID As Integer = pFlowSplitTable.FindField("FEATUREID")
        Dim iNID As Integer = pFlowSplitTable.FindField("NEXTDOWNID")
        If iFID < 0 OrElse iNID < 0 Then Return
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = pFlowSplitTable.Search(Nothing, False)
        Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
        Do While pRow IsNot Nothing
            If Not IsDBNull(pRow.Value(iFID)) AndAlso Not IsDBNull(pRow.Value(iNID)) Then
                m_Splitters.Add(CInt(pRow.Value(iFID)), CInt(pRow.Value(iNID)))
            End If
            pRow = pCursor.NextRow
        Loop
    End Sub

    Public ReadOnly Property Splitters As ApSplitters
        Get
            Return m_Splitters
        End Get
    End Property

    ''' <summary>The IDs of all lines that start at a flow split.</summary>
    Public ReadOnly Property AllDownStreamLineIDs As List(Of Integer)
        Get
            Return m_Splitters.Splitters.Select(Function(o) o.NextDownID).Distinct().ToList()
        End Get
    End Property
    ' Names part 004 uses.
    ''' <summary>The lines that split, each with the lines downstream of its split.</summary>
    Public ReadOnly Property FlowSplits As Dictionary(Of Integer, List(Of Integer))
        Get
            Dim d As New Dictionary(Of Integer, List(Of Integer))
            For Each o As ApSplitter In m_Splitters.Splitters
                If Not d.ContainsKey(o.FeatureID) Then d.Add(o.FeatureID, New List(Of Integer))
                d(o.FeatureID).Add(o.NextDownID)
            Next
            Return d
        End Get
    End Property

    ''' <summary>The lines downstream of the split of the line (none when it does not split).</summary>
    Public Function GetDownstreamSplits(ByVal nHydroID As Integer) As List(Of Integer)
        Return m_Splitters.Splitters.Where(Function(o) o.FeatureID = nHydroID).Select(Function(o) o.NextDownID).ToList()
    End Function

    ''' <summary>The lines that split into the line.</summary>
    Public Function GetUpstreamIDs(ByVal nHydroID As Integer) As List(Of Integer)
        Return m_Splitters.Splitters.Where(Function(o) o.NextDownID = nHydroID).Select(Function(o) o.FeatureID).ToList()
    End Function

    ''' <summary>Whether a split line flows into the line.</summary>
    Public Function HasUpStreamLine(ByVal nHydroID As Integer) As Boolean
        Return m_Splitters.Splitters.Exists(Function(o) o.NextDownID = nHydroID)
    End Function
End Class
