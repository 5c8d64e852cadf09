' Hosts an ApXMLCtrl in a plain window: init gives the control a new ApXmlMgr, adds a
' FrameworkConfig root when the document is empty, hides the toolbar and loads the document.
Imports System
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApXMLCtrl

Public Class ApXMLForm

    Private Sub ApXMLForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.ApXMLCtrl1.IsInWindow = False
    End Sub

    Private Sub ApXMLCtrl1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Public Sub init(ByVal oXML As XmlDocument)
        Me.ApXMLCtrl1.pApXMLMgr = New ApXmlMgr
        ' An empty document gets its root first, so the control always loads at least one node.
        If oXML.HasChildNodes = False Then
            Me.ApXMLCtrl1.pApXMLMgr.AddRootNode(oXML, "FrameworkConfig")
        End If

        Me.ApXMLCtrl1.SetToolbarVisible(False)
        Me.ApXMLCtrl1.SetLocation("")


        Me.ApXMLCtrl1.pApXMLMgr.XMLDoc = oXML
        Me.ApXMLCtrl1.LoadXMLDoc(oXML)

    End Sub
End Class
