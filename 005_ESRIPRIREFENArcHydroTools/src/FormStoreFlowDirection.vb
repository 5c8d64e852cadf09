' Written for this part from its caller (CmdStoreFlowDirection.vb): the form's own file is not in the tree. Plain
' form on ApPlainForm with the controls its caller reads.
Imports System.Windows.Forms
Public Class FormStoreFlowDirection
    Inherits ApPlainForm
    Friend lstEdgeLayers As ListBox = AddOption("lstEdgeLayers", New ListBox With {.SelectionMode = SelectionMode.MultiExtended, .Height = 120, .Width = 250}, "Edge layers")
    Private m_pGN As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
    Public Sub New(ByVal pGN As ESRI.ArcGIS.Geodatabase.IGeometricNetwork)
        m_pGN = pGN
        Me.Text = "Store Flow Direction"
    End Sub
    Private Sub FormStoreFlowDirection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ApConfigAHT.AddLayersToListFromNetwork(m_pGN, ApConfigWork.apProgMgr.pMap, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge, lstEdgeLayers)
        ApConfigAHT.AddLayersToListFromNetwork(m_pGN, ApConfigWork.apProgMgr.pMap, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge, lstEdgeLayers)
    End Sub
End Class
