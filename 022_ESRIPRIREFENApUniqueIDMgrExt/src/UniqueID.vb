' Written for the build: the class UniqueID that UniqueIDMgr and UniqueIDs use and no file of the
' part declares. One entry of the ESRI.PRIREFEN.UIDS setting: the field that gets the ID, the name
' of its counter, and where the counter lives (a database or a web service).
Imports System.Xml

Public Class UniqueID
    Public Property FieldName As String = ""
    Public Property IDName As String = ""
    Public Property Name As String = ""
    Public Property DBFactory As String = ""
    Public Property DBConn As String = ""
    Public Property UniqueIDWSURL As String = ""
    Public Property IDMgr As String = ""

    ' UniqueIDs.ToXMLNode calls this on each entry (by reflection) to write it under its node.
    Public Function ToXMLNode(ByVal pDoc As XmlDocument, ByVal pNodeParent As XmlNode) As XmlNode
        Dim pElement As XmlElement = pDoc.CreateElement(Me.GetType.Name)
        For Each pProp As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            pElement.SetAttribute(pProp.Name, CStr(pProp.GetValue(Me, Nothing)))
        Next
        If pNodeParent Is Nothing Then pDoc.AppendChild(pElement) Else pNodeParent.AppendChild(pElement)
        Return pElement
    End Function

    ' UniqueIDs.LoadXMLNode calls this on each entry (by reflection) to read it back.
    Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean
        For Each pAttr As XmlAttribute In pNode.Attributes
            Dim pProp As System.Reflection.PropertyInfo = Me.GetType.GetProperty(pAttr.Name)
            If pProp IsNot Nothing Then pProp.SetValue(Me, pAttr.Value, Nothing)
        Next
        Return True
    End Function
End Class
