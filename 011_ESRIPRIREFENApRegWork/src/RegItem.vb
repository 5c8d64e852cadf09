''' <summary>
''' Holds one registry search match (name, alias, full path, base class); ToString, which a ListBox
''' shows, and ToMsg join these fields with commas.
''' </summary>
Public Class RegItem
    Public Name, NameAlias, FullName, BaseClass As String
    Public Deleted As Boolean = False
    Public Overrides Function ToString() As String
        Return Me.FullName & "," & BaseClass & "," & Name & "," & NameAlias
    End Function

    Public Function ToMsg() As String
        Return Name & "," & Me.FullName & "," & Me.NameAlias

    End Function
End Class
