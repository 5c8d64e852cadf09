Imports System.Reflection

''' <summary>
''' Answers the part's own modal message boxes during a test: a timer on the test's UI thread
''' notes each open message box's text and closes it with the next given answer; another modal form is
''' noted by its title and cancelled.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly mAnswers As Queue(Of DialogResult)
    Private WithEvents mTimer As New Timer With {.Interval = 100}

    Public Sub New(ParamArray answers As DialogResult())
        mAnswers = New Queue(Of DialogResult)(answers)
        mTimer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                Dim fld = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(CStr(fld.GetValue(f)))
                f.DialogResult = If(mAnswers.Count > 0, mAnswers.Dequeue(), DialogResult.OK)
                Exit For
            ElseIf f.Modal AndAlso f.Visible Then
                ' Another modal form (the framework's input form): noted by its title and cancelled.
                Messages.Add("[form] " & f.Text)
                f.DialogResult = DialogResult.Cancel
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
