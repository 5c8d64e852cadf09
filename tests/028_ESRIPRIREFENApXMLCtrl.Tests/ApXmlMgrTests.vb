Imports ESRI.PRIREFEN.ApXMLCtrl

Public Class ApXmlMgrTests
    <Fact>
    Public Sub Placeholder()
        Dim c As New dCollection()
        c.Add("a", "k")
        Assert.Equal(1, c.Count)
    End Sub
End Class
