' The program's start: the application framework opens frmRegWork as its main form.
Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ESRI.PRIREFEN.ApRegWork.frmRegWork
        End Sub
    End Class
End Namespace
