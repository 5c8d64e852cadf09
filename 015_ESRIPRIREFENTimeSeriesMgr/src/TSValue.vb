' Holds time-series values keyed by date. TSValue pairs a number with its date and the original
' date text. TSValues is a dictionary from date to TSValue, with a guarded add and a lookup that
' also accepts text keys.
Imports ESRI.PRIREFEN.ApFramework

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class TSValue
    Public Value As Double
    Public TSDateTime As Date
    Public sDateTime As String
End Class

''' <summary>
''' The Dictionary with Date as Key and TSValue as value
''' </summary>
''' <remarks></remarks>
Public Class TSValues
    Inherits Dictionary(Of Date, TSValue)
    ''' <summary>
    ''' Keeps the first entry for a date unless bOverwrite is set; returns False only if an
    ''' exception occurs.
    ''' </summary>
    Public Function AddValue(ByVal ValueIn As TSValue, ByVal dtKey As Date, Optional bOverwrite As Boolean = False) As Boolean
        Try
            If Not Me.ContainsKey(dtKey) Then
                Me.Add(dtKey, ValueIn)
            Else
                If bOverwrite Then
                    If Me.Remove(dtKey) Then Me.Add(dtKey, ValueIn)
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the key as a date; if the indexer throws, it falls back to an exact match on
    ''' sDateTime. Unparseable keys return Nothing.
    ''' </summary>
    Public Function GetValue(oKey As Object) As TSValue
        Try
            Dim dtKey As Date
            If Date.TryParse(oKey, dtKey) Then
                Return Me(dtKey)
            End If
        Catch ex As Exception
            Dim oTSValue As TSValue
            For Each oTSValue In Me.Values
                If oTSValue.sDateTime = oKey Then
                    Return oTSValue
                End If
            Next oTSValue
        End Try
    End Function
End Class

End Namespace
