' Holds one flow of a model, identified by its return year, with its Q and Z values, a base point
' and its position, and display state (selection and line color). The Q, Z and H field names are
' built from the model short name, a letter and the year. Clone copies every field into a new
' item.
Imports ESRI.ArcGIS.Geometry
Public Class ApFlowItem
    Public ReturnYear As Integer = 0
    Public ModelName As String
    Public ModelShortName As String
    Public Selected As Boolean = True
    Public LineColor As System.Drawing.Color = System.Drawing.Color.Blue
    Public QValue As Double
    Public ZValue As Double
    Public BasePoint As ESRI.ArcGIS.Geometry.IPoint
    Public BasePointPosition As Double
    Public ReadOnly Property FlowName() As String
        Get
            Return "Q" & ReturnYear
        End Get
    End Property
    ''' <summary>
    ''' The item's text form is its flow name, so a ReturnYear of 100 shows as Q100.
    ''' </summary>
    Public Overrides Function tostring() As String
        Return FlowName
    End Function
    Public ReadOnly Property QFieldName() As String
        Get
            ' Str puts a leading space before a positive number, so Trim is needed: short name M1
            ' with year 100 gives M1_Q100.
            Return ModelShortName & "_Q" & Str(ReturnYear).Trim
        End Get
    End Property
    Public ReadOnly Property ElevationFieldName() As String
        Get
            Return ModelShortName & "_Z" & Str(ReturnYear).Trim
        End Get
    End Property
    Public ReadOnly Property DepthFieldName() As String
        Get
            Return ModelShortName & "_H" & Str(ReturnYear).Trim
        End Get
    End Property
    Public Function Clone() As ApFlowItem
        Dim NewObj As New ApFlowItem

        NewObj.ReturnYear = Me.ReturnYear
        NewObj.ModelName = Me.ModelName
        NewObj.ModelShortName = Me.ModelShortName
        ' BasePoint is assigned by reference, so the clone and the original share one point
        ' object.
        NewObj.BasePoint = Me.BasePoint
        NewObj.BasePointPosition = Me.BasePointPosition
        NewObj.Selected = Me.Selected
        NewObj.QValue = Me.QValue
        NewObj.ZValue = Me.ZValue
        NewObj.LineColor = Me.LineColor
        NewObj.HydroID = Me.HydroID
        Return NewObj

    End Function
    Public HydroID As Integer
End Class
