#If _MyType = "WindowsForms" Then
    Namespace My
        
        Partial Friend Class MyApplication
            
        End Class
    End Namespace
#End If
