' Defines a Windows Forms form that handles its own Load event.
Imports System.Windows.Forms

Public Class frmDisplayBoard

    ''' <summary>
    ''' Raised once, before the form is first displayed.
    ''' </summary>
    Private Sub DisplayBoard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub
End Class
