' Written for the build: this part's own members of the shared ApConfig class, whose other members stand in 015's
' ApConfig.vb and ApConfig.Load.vb (this part's vbproj compiles them too).
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml

Partial Public Class ApConfig
    ''' <summary>
    ''' The cast throws if the application's document is not an ArcMap document.
    ''' </summary>
    Public Shared ReadOnly Property pMap() As IMap
        Get
            Return CType(pApp.Document, IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>The names of the application configs under the framework's root node.</summary>
    Public Shared Function GetApplicationNames() As ArrayList
        ' Returns an empty list when no manager is loaded, when the root node is missing or when
        ' any step throws; otherwise it holds one entry per child node, in document order, with
        ' the node's element name.
        GetApplicationNames = New ArrayList
        Try
            If Not apProgMgr Is Nothing Then
                Dim pAppNode As XmlNode = apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName, Nothing)
                If Not pAppNode Is Nothing Then
                    For Each pNode As XmlNode In pAppNode.ChildNodes
                        GetApplicationNames.Add(pNode.Name)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub setAttribute(ByVal pNode As XmlNode, ByVal sName As String, ByVal sValue As String)
        Try
            ' Any node that is not an element makes the cast throw, and the error is swallowed, so
            ' the call does nothing.
            CType(pNode, XmlElement).SetAttribute(sName, sValue)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Scale becomes Decimals, and the domain name is set only when the field has a domain.
    ''' </summary>
    Public Shared Function IField2ApField(ByVal pField As IField) As ApField
        Dim pApField As New ApField
        pApField.Name = pField.Name
        pApField.AliasName = pField.AliasName
        pApField.FieldType = pField.Type
        pApField.FieldWidth = pField.Length
        pApField.Decimals = pField.Scale
        If Not pField.Domain Is Nothing Then pApField.DomainName = pField.Domain.Name
        Return pApField
    End Function

    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        ' The input is trimmed first, so " ab12 " passes, while "ab_12" fails on the underscore.
        Return System.Text.RegularExpressions.Regex.Match(str.Trim(), "^[a-zA-Z0-9]*$").Success
    End Function

    ''' <summary>The first feature layer (top level or in a group) whose feature class alias matches, ignoring case.</summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, ByVal sFeatureClassAliasName As String) As IFeatureLayer
        Try
            Dim pResultLayer As IFeatureLayer = Nothing
            ' Looks one level into group layers: for each top-level group, its direct children are
            ' checked first and the first match ends the search; groups nested inside groups are
            ' not opened.
            For i As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(i) Is IGroupLayer Then
                    Dim pCompLayer As ICompositeLayer = pMap.Layer(i)
                    For j As Integer = 0 To pCompLayer.Count - 1
                        ' Both names are uppercased, so an alias of "Basins" matches "BASINS".
                        If TypeOf pCompLayer.Layer(j) Is IFeatureLayer AndAlso CType(pCompLayer.Layer(j), IFeatureLayer).FeatureClass IsNot Nothing AndAlso UCase(CType(pCompLayer.Layer(j), IFeatureLayer).FeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                            pResultLayer = pCompLayer.Layer(j)
                            Exit For
                        End If
                    Next
                    If pResultLayer IsNot Nothing Then Exit For
                End If
                If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                    Dim pFLayer As IFeatureLayer = pMap.Layer(i)
                    If Not pFLayer.FeatureClass Is Nothing AndAlso UCase(pFLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                        pResultLayer = pFLayer
                        Exit For
                    End If
                End If
            Next
            Return pResultLayer
        Catch ex As Exception
            ' Any error returns Nothing, the same result as no match.
            Return Nothing
        End Try
    End Function

    ''' <summary>Adds the field (nullable, with the ApField's name, alias, type and width) unless the table has it.</summary>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, ByVal pApField As ApField, ByRef pMessages As Object, Optional ByVal sConfigNodeName As String = "") As Boolean
        Try
            ' An existing field with that name is left unchanged and still counts as success; its
            ' type and width are not compared.
            If pTable.Fields.FindField(pApField.Name) < 0 Then
                Dim pField As IFieldEdit = New FieldClass()
                pField.Type = pApField.FieldType
                pField.Name = pApField.Name
                pField.IsNullable = True
                pField.AliasName = pApField.AliasName
                ' The ApField's Decimals and domain are not applied to the new field.
                pField.Length = pApField.FieldWidth
                pTable.AddField(pField)
            End If
            Return True
        Catch ex As Exception
            ' pMessages is typed Object, so AddMessage is called late-bound; on failure a message
            ' is added only when a messages object was given, and the function returns False.
            If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>The path of the workspace holding the layer's feature class; sDataset gets the dataset's name.</summary>
    Public Shared Function GetLayerWorkspacePath(ByVal pFLayer As ILayer, ByRef sDataset As String) As String
        ' The cast throws if the layer is not a feature layer.
        Dim pDS As IDataset = CType(pFLayer, IFeatureLayer).FeatureClass
        sDataset = pDS.Name
        Return GetWorkspacePath(pDS.Workspace, pDS)
    End Function

    Public Shared Function GetTableWorkspacePath(ByVal pTable As ITable) As String
        ' The cast succeeds only when the table also implements IDataset.
        Dim pDS As IDataset = pTable
        Return GetWorkspacePath(pDS.Workspace, pDS)
    End Function
End Class
