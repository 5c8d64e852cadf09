''' <summary>
''' Dictionary of DBOp entries keyed by name. GetDBOpByName tries an exact key first. When that
''' throws, it scans the keys without regard to case, and the last match wins. It returns Nothing
''' when the dictionary is empty or nothing matches, and logs other errors through
''' ApConfigBasic.write2Log.
''' </summary>
Public Class DBOps
    Inherits Dictionary(Of String, DBOp)
    Public Function GetDBOpByName(ByVal sName As String) As DBOp
        Dim dbop As DBOp = Nothing
        Try
            If Me.Count = 0 Then
                dbop = Nothing
            Else
                Try
                    dbop = Me.Item(sName)
                Catch exN As Exception
                    sName = sName.ToUpper
                    For Each itm As String In Me.Keys
                        If itm.ToUpper = sName Then
                            dbop = Me.Item(itm)
                        End If
                    Next
                End Try
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("GetDBOpByName:" & ex.Message)
        End Try
        Return dbop
    End Function
End Class
