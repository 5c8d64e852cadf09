''' <summary>
''' The web layers of a result, keyed by layer name (as ApWebFields keeps its fields). Written as
''' an ApWebLayers element holding one ApWebLayer element a layer, and read back the same way.
''' </summary>
<Serializable()> Public Class ApWebLayers
    Inherits Hashtable

    Public Function ToXMLString() As String
        Dim pDoc As New Xml.XmlDocument
        ToXMLNode(pDoc, Nothing)
        Return pDoc.OuterXml
    End Function

    Public Function ToXMLNode(ByVal pXMLDoc As Xml.XmlDocument, ByVal pNodeParent As Xml.XmlNode) As Xml.XmlNode
        Dim pEle As Xml.XmlElement = pXMLDoc.CreateElement(Me.GetType().Name)
        If pNodeParent Is Nothing Then
            pXMLDoc.AppendChild(pEle)
        Else
            pNodeParent.AppendChild(pEle)
        End If
        For Each oLayer As Object In Me.Values
            If TypeOf oLayer Is ApWebLayer Then CType(oLayer, ApWebLayer).ToXMLNode(pXMLDoc, pEle)
        Next
        Return pEle
    End Function

    Public Function LoadXMLNode(ByVal pNode As Xml.XmlNode) As Boolean
        If pNode Is Nothing Then Return False
        For Each pChild As Xml.XmlNode In pNode.ChildNodes
            If pChild.Name = GetType(ApWebLayer).Name Then
                Dim oLayer As New ApWebLayer
                If oLayer.LoadXMLNode(pChild) Then Me(oLayer.Name) = oLayer
            End If
        Next
        Return True
    End Function
End Class
