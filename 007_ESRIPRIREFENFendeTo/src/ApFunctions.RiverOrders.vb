' The river-ordering member of ApFunctions that RiverProfileTool calls; the rest of ApFunctions is
' 025's apFunctions.vb, compiled into this part (see the .vbproj).
Imports ESRI.ArcGIS.Geodatabase

Partial Public Class ApFunctions

    ''' <summary>
    ''' Puts the river features of htFeatures (OID -> IFeature) in order from upstream to
    ''' downstream by their NextDownID: htOrder (OID -> order) gets 0 for the segment no other
    ''' segment flows into, then 1, 2, ... along the NextDownID chain (at most nMaxOrder + 1
    ''' segments). maxOrder is the last order given. True when every feature got an order.
    ''' </summary>
    Public Shared Function getRiverOrdersViaNextDownID(ByVal htFeatures As Hashtable, ByVal htOrder As Hashtable,
                                                       ByVal sNextDownIDField As String, ByVal sHydroIDField As String,
                                                       ByVal nMaxOrder As Integer, ByRef maxOrder As Integer) As Boolean
        maxOrder = -1
        Dim byHydroID As New Hashtable
        Dim nextDown As New Hashtable
        For Each de As DictionaryEntry In htFeatures
            Dim pFeat As IFeature = CType(de.Value, IFeature)
            Dim hydroID As String = CStr(pFeat.Value(pFeat.Fields.FindField(sHydroIDField)))
            byHydroID(hydroID) = de.Key
            nextDown(de.Key) = CStr(pFeat.Value(pFeat.Fields.FindField(sNextDownIDField)))
        Next
        Dim startKey As Object = Nothing
        For Each de As DictionaryEntry In htFeatures
            Dim hydroID As String = Nothing
            For Each h As DictionaryEntry In byHydroID
                If h.Value.Equals(de.Key) Then hydroID = CStr(h.Key)
            Next
            Dim flowsIn As Boolean = False
            For Each n As DictionaryEntry In nextDown
                If CStr(n.Value) = hydroID Then flowsIn = True
            Next
            If Not flowsIn Then
                If startKey IsNot Nothing Then Return False
                startKey = de.Key
            End If
        Next
        If startKey Is Nothing Then Return False
        Dim key As Object = startKey
        Dim order As Integer = 0
        While key IsNot Nothing AndAlso order <= nMaxOrder
            htOrder(key) = order
            maxOrder = order
            order += 1
            key = byHydroID(CStr(nextDown(key)))
        End While
        Return maxOrder = htFeatures.Count - 1
    End Function

End Class
