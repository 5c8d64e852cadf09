''' <summary>
''' Holds a model's full name together with its short name.
''' </summary>
Public Class ApFlowModelName
    Public Name As String
    Public ShortName As String
End Class
