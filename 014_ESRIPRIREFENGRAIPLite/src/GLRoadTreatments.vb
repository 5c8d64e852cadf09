' Holds a list of road treatments and exposes it three ways: as the live list, as a shallow copy,
' or by looking up one entry by name. The property recreates the list whenever the field is
' Nothing.
Imports System.Collections.Generic
Imports System.Linq

Public Class GLRoadTreatments
    Private lRoadTreatments As List(Of GLRoadTreatment)

    Sub New()
        lRoadTreatments = New List(Of GLRoadTreatment)
    End Sub


    Public ReadOnly Property RoadTreatments() As List(Of GLRoadTreatment)
        Get
            ' Rebuilds the list when the field is Nothing, so callers of this property always get
            ' a list rather than Nothing.
            If lRoadTreatments Is Nothing Then
                lRoadTreatments = New List(Of GLRoadTreatment)
            End If

            Return lRoadTreatments
        End Get

    End Property

    Public Function GetRoadTreatments() As List(Of GLRoadTreatment)
        ' Builds a new list holding the same objects, so adding to or removing from the result
        ' leaves this collection's own list unchanged.
        Return Me.lRoadTreatments.[Select](Function(o) o).ToList()
    End Function


    Public Function GetTreatmentByName(ByVal sTreatmentName As String) As GLRoadTreatment
        Dim oTreatment As GLRoadTreatment = Nothing
        ' Returns the first entry whose name equals the argument, or Nothing when no entry
        ' matches.
        For Each oTreat As GLRoadTreatment In RoadTreatments
            If oTreat.TreatmentName = sTreatmentName Then
                oTreatment = oTreat
                Exit For
            End If
        Next
        Return oTreatment
    End Function
End Class
