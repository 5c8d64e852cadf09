' Keeps a string-keyed collection of ApLayer objects and moves it to and from XML through
' reflection. ToXMLString and ToXMLDoc call ToXMLNode. ToXMLNode writes one element named after
' the runtime type, adds public properties and fields as attributes, then passes the document,
' that element and the save mask to each layer's own ToXMLNode. LoadXMLString, LoadXMLFile and
' LoadXMLDoc find the element with that same type name and hand it to LoadXMLNode, which sets
' matching writable members from attributes and rebuilds one layer per child element. The rest
' looks layers up by Name, TagName, AliasName or Desc without regard to case, builds new layers
' through a chain of Create overloads, and clones or prints the set.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports System.Xml
Imports System.Reflection

Namespace ESRI.PRIREFEN.ApFramework
''' <summary>
''' The three GUIDs repeat ClassId, InterfaceId and EventsId below, so change them together to keep
''' the attribute and the constants in step.
''' </summary>
<ComClass("f7ef9c09-e72e-474f-8542-0558587e7866", "9bb84cf2-9119-4f43-831c-3ed8a911153c", "48849c92-e300-4b5a-b573-1a10d775b3e8")>
Public Class ApLayers
    Inherits Dictionary(Of String, ApLayer)
#Region "Members:Serialize to XML node"
    ''' <summary>
    ''' _LoadXMLNode and _ToXMLNode hold method names looked up by reflection on child objects, so
    ''' renaming those methods on a layer type stops its children from being written or read.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    ''' <summary>
    ''' _Name and _TagName are property names read from a freshly loaded child to choose its
    ''' dictionary key, with TagName tried first.
    ''' </summary>
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"
    ''' <summary>
    ''' Backing store of ExtraParams; as a public read/write String property it can be written as an
    ''' attribute and restored by LoadXMLNode's String branch.
    ''' </summary>
    Private mExtraParams As String
    Private Const _CLSNAME As String = "CLSName"
    ''' <summary>
    ''' Stays empty until CLSName is first read.
    ''' </summary>
    Private mCLSName As String = ""
#End Region
#Region "COM GUIDs"
    ''' <summary>
    ''' Public constants are public fields, so ToXMLNode's field pass can reflect them as well; on
    ''' load, assigning to a constant throws and the inner catch skips that attribute.
    ''' </summary>
    Public Const ClassId As String = "f7ef9c09-e72e-474f-8542-0558587e7866"
    Public Const InterfaceId As String = "9bb84cf2-9119-4f43-831c-3ed8a911153c"
    Public Const EventsId As String = "48849c92-e300-4b5a-b573-1a10d775b3e8"
#End Region
#Region "Properties"
    ''' <summary>A CLSNAME property allows derived classes the ability to implement
    ''' custom serialization and deserialization on a class by class basis.
    ''' CLSNAME will default to the same value as the class name.
    ''' </summary>
    Public ReadOnly Property CLSName As String
        Get
            ' An empty value means not yet set; the runtime type name is used so a derived class
            ' reports its own name, while this class reports "ApLayers".
            If mCLSName = "" Then
                mCLSName = Me.GetType().Name
            End If
            Return mCLSName
        End Get
    End Property
    Public Property ExtraParams As String
        Set(value As String)
            mExtraParams = value
        End Set
        Get
            Return mExtraParams
        End Get
    End Property
#End Region
#Region "ToXML methods"
    ''' <summary>
    ''' A fresh document is used so the collection becomes its single root element, and that root's
    ''' markup is returned.
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pXMLDoc As New System.Xml.XmlDocument
        pXMLDoc = ToXMLDoc(pXMLDoc)
        Return pXMLDoc.OuterXml
    End Function
    ''' <summary>
    ''' Returns an ApLayers object as an Xml Document
    ''' </summary>
    Public Function ToXMLDoc(Optional ByVal pDoc As System.Xml.XmlDocument = Nothing) As System.Xml.XmlDocument
        ' With no parent, ToXMLNode appends straight to the document; XmlDocument allows one root,
        ' so a passed document that already has a root makes AppendChild throw, the catch swallows
        ' it, and the document comes back without the collection.
        Dim pXMLNode As System.Xml.XmlNode
        Try
            If pDoc Is Nothing Then
                pDoc = New XmlDocument
            End If
            If pDoc IsNot Nothing Then
                pXMLNode = Me.ToXMLNode(pDoc, Nothing)
            End If
        Catch ex As Exception

        End Try

        ' The document is returned on every path, including after a swallowed exception.
        Return pDoc
    End Function

#Region "Default ApType common to all ApClasses"

    ''' <summary>
    ''' ToXMLSaveTypeIn is a bit mask where 1 selects properties and 2 selects fields; the default 7
    ''' gives 7 And 1 = 1 and 7 And 2 = 2, so both are written, while 1 writes properties only. The
    ''' same mask is handed to every child.
    ''' </summary>
    Public Function ToXMLNode(ByVal pDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode, Optional ByVal ToXMLSaveTypeIn As Integer = 7) As System.Xml.XmlNode
        Dim bSaved As Boolean
        Dim pNode As System.Xml.XmlNode = Nothing
        Dim pElement As System.Xml.XmlElement
        Dim sTempdata As String = ""
        Dim pAttribute As System.Xml.XmlAttribute
        Dim strTemp As String
        Dim oMember As System.Reflection.MemberInfo
        Dim oObjTemp As Object = Nothing
        Dim sTypeName As String = ""
        Dim oMemberType As System.Reflection.MemberTypes
        Dim oLayerItem As ApLayer
        ' When a new document is made here, the returned element belongs to a document the caller
        ' never sees.
        If pDoc Is Nothing Then pDoc = New System.Xml.XmlDocument
        If pDoc IsNot Nothing Then
            ' The element name is the short runtime type name; LoadXMLDoc searches for the same
            ' name, so the two must stay in step.
            sTempdata = Me.GetType.Name()
            pElement = pDoc.CreateElement(sTempdata)
            pNode = pElement
            ' GetMembers also returns public members inherited from Dictionary, such as Count,
            ' Keys and the Item indexer; the indexer needs an argument, so its GetValue throws and
            ' the catch drops only that member.
            Dim oMemberInfos As MemberInfo() = Me.GetType.GetMembers()
            Dim CurMemberInfo As System.Type = Me.GetType()
            For Each oMember In oMemberInfos
                strTemp = oMember.Name
                oMemberType = oMember.MemberType
                If (oMember.MemberType = System.Reflection.MemberTypes.Property) Or (oMember.MemberType = System.Reflection.MemberTypes.Field) Then

                    ' bSaved records whether this member was read under the current mask; without
                    ' it a member skipped by the mask would reuse oObjTemp from the previous
                    ' member.
                    bSaved = False
                    Try
                        If oMember.MemberType = System.Reflection.MemberTypes.Property Then
                            If (ToXMLSaveTypeIn And 1) = 1 Then
                                oObjTemp = Me.GetType.GetProperty(strTemp).GetValue(Me, Nothing)
                                bSaved = True
                            End If
                        ElseIf oMember.MemberType = System.Reflection.MemberTypes.Field Then
                            If (ToXMLSaveTypeIn And 2) = 2 Then
                                oObjTemp = Me.GetType.GetField(strTemp).GetValue(Me)
                                bSaved = True
                            End If
                        End If
                        ' An attribute is written only when ApConfigBasic.IsTypeObject returns
                        ' False. It is named after the member, and its value is the text held in
                        ' sTypeName after that call, not oObjTemp itself.
                        If Not ApConfigBasic.IsTypeObject(oObjTemp, sTypeName) Then
                            If bSaved Then
                                pAttribute = pDoc.CreateAttribute(strTemp)
                                pAttribute.Value = sTypeName
                                pElement.Attributes.Append(pAttribute)
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                End If
            Next oMember

            ' With no parent the element becomes the document root; otherwise it nests under the
            ' parent, which is how children end up inside this collection's element.
            If pNodeParent IsNot Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pDoc.AppendChild(pNode)
            End If

            ' oParams matches ToXMLNode's three parameters (document, parent, mask). The child
            ' method is found by name at run time, so a value whose type has no public ToXMLNode
            ' is left out of the XML without error.
            Dim oParams(2) As Object
            For Each oObj As Object In Me.Values
                Dim dynMethod As System.Reflection.MethodInfo
                dynMethod = oObj.GetType.GetMethod(_ToXMLNode)
                If dynMethod IsNot Nothing Then
                    oParams(0) = pDoc
                    oParams(1) = pNode
                    oParams(2) = ToXMLSaveTypeIn
                    ' The second Invoke argument is binding flags, not a method argument; each
                    ' child appends its own element under pNode.
                    dynMethod.Invoke(oObj, Reflection.BindingFlags.Instance, Nothing, oParams, Nothing)
                End If
            Next oObj
        End If

        Return pNode
    End Function

#End Region

#End Region
#Region "LoadXML methods"

#Region "Default ApType common to all ApClasses"
    ''' <summary>
    ''' Attributes are matched by exact name to this collection's public members, and child elements
    ''' become layers. The result is True on every path: bSuccess never changes, and failures,
    ''' including a Nothing pNode, end in the catches.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean
        Dim bSuccess As Boolean = True
        Dim Arguments(0) As String

        Try
            Dim oMemberInfo As MemberInfo
            Dim oPropertyInfo As PropertyInfo
            Dim oFieldInfo As FieldInfo
            Dim pType As System.Type = Me.GetType()
            Dim sArrayElementAlreadyInit As String
            For Each xmlAttr As XmlAttribute In pNode.Attributes
                Try
                    ' A property match wins over a field of the same name; once a property is
                    ' found the loop moves on even when it is read-only, so the field lookup is
                    ' skipped.
                    oPropertyInfo = Me.GetType.GetProperty(xmlAttr.Name)
                    Arguments(0) = xmlAttr.Value
                    If oPropertyInfo IsNot Nothing Then
                        If oPropertyInfo.CanWrite = True Then
                            Try
                                ' The conversion is picked from the short type name. A type not
                                ' listed, such as an enum, is left unchanged, and a value that
                                ' fails conversion is dropped by the catch, so an attribute
                                ' ExtraParams="abc" takes the String branch and is stored as is.
                                Select Case oPropertyInfo.PropertyType.Name
                                    Case "Object"
                                        ' An Object-typed property receives the raw attribute text
                                        ' through InvokeMember.
                                        pType.InvokeMember(xmlAttr.Name, Reflection.BindingFlags.SetProperty, Nothing, Me, Arguments, Nothing)
                                    Case "String"
                                        oPropertyInfo.SetValue(Me, xmlAttr.Value, Nothing)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        oPropertyInfo.SetValue(Me, CInt(xmlAttr.Value), Nothing)
                                    Case "Single"
                                        oPropertyInfo.SetValue(Me, CSng(xmlAttr.Value), Nothing)
                                    Case "Double", "Decimal"
                                        oPropertyInfo.SetValue(Me, CDbl(xmlAttr.Value), Nothing)
                                    Case "DateTime"
                                        oPropertyInfo.SetValue(Me, CDate(xmlAttr.Value), Nothing)
                                    Case "Boolean"
                                        oPropertyInfo.SetValue(Me, CBool(xmlAttr.Value), Nothing)
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                        Continue For
                    End If
                    ' Fields get the same name-based conversion as properties, and only when no
                    ' property of that name exists.
                    oFieldInfo = Me.GetType.GetField(xmlAttr.Name)
                    If oFieldInfo IsNot Nothing Then
                        Try
                            Select Case oFieldInfo.FieldType.Name
                                Case "Object"
                                    pType.InvokeMember(xmlAttr.Name, Reflection.BindingFlags.SetField, Nothing, Me, Arguments, Nothing)
                                Case "String"
                                    oFieldInfo.SetValue(Me, xmlAttr.Value)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    oFieldInfo.SetValue(Me, CInt(xmlAttr.Value))
                                Case "Single"
                                    oFieldInfo.SetValue(Me, CSng(xmlAttr.Value))
                                Case "Double", "Decimal"
                                    oFieldInfo.SetValue(Me, CDbl(xmlAttr.Value))
                                Case "DateTime"
                                    oFieldInfo.SetValue(Me, CDate(xmlAttr.Value))
                                Case "Boolean"
                                    oFieldInfo.SetValue(Me, CBool(xmlAttr.Value))
                            End Select
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If

                Catch ex As Exception

                End Try
            Next xmlAttr
            Dim oTempObj As Object
            Dim oParamsArray(0) As Object
            Dim oMethodInfo As System.Reflection.MethodInfo
            ' Each child element should name a layer type; comment or text nodes (named "#comment"
            ' or "#text") and unknown names end with oTempObj Nothing and are skipped.
            For Each xmlChildNode As XmlNode In pNode.ChildNodes
                Try
                    ' Element names are short type names without a namespace, so this first lookup
                    ' succeeds only if the name resolves as given; when Type.GetType returns
                    ' Nothing, CreateLayerInstance throws and the prefixed retry runs.
                    oTempObj = CreateLayerInstance(Type.GetType(xmlChildNode.Name))
                Catch ex As Exception
                    ' If this second lookup also throws, this element is skipped and later
                    ' child elements are still read.
                    Try
                        oTempObj = CreateLayerInstance(Type.GetType(ApConfigBasic.GetAppNameBase() + "." + xmlChildNode.Name))
                    Catch ex2 As Exception
                        oTempObj = Nothing
                    End Try
                End Try
                Try
                    If Not oTempObj Is Nothing Then
                        ' The child must expose a public LoadXMLNode taking the element; it fills
                        ' itself before its key is read below.
                        oMethodInfo = oTempObj.GetType.GetMethod(_LoadXMLNode)
                        If oMethodInfo IsNot Nothing Then
                            oParamsArray(0) = xmlChildNode
                            oMethodInfo.Invoke(oTempObj, Reflection.BindingFlags.Instance, Nothing, oParamsArray, Nothing)
                            ' The key is the TagName property, else the Name property when no
                            ' public TagName property exists, else the type name. A child with
                            ' TagName "Roads" is stored under "Roads"; one whose TagName is empty
                            ' or Nothing is stored as "ApLayer", since VB compares Nothing equal
                            ' to "".
                            Dim pPropInfo As PropertyInfo = oTempObj.GetType().GetProperty(_TagName)
                            If pPropInfo Is Nothing Then
                                pPropInfo = oTempObj.GetType().GetProperty(_Name)
                            End If
                            sArrayElementAlreadyInit = ""
                            If pPropInfo IsNot Nothing Then
                                sArrayElementAlreadyInit = CStr(pPropInfo.GetValue(oTempObj, Nothing))
                            End If
                            If sArrayElementAlreadyInit = "" Then
                                sArrayElementAlreadyInit = oTempObj.GetType.Name()
                            End If
                            ' Existing entries are kept, so loading into a non-empty collection
                            ' merges. A key already present makes Dictionary.Add throw, and the
                            ' catch drops that child while loading continues.
                            Call Me.Add(sArrayElementAlreadyInit, CType(oTempObj, ApLayer))
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Accepts only types assignable to ApLayer; a type with no public parameterless constructor
    ''' makes Activator.CreateInstance throw, which callers treat like an unknown name.
    ''' </summary>
    Private Shared Function CreateLayerInstance(ByVal pLayerType As System.Type) As Object
        If pLayerType Is Nothing OrElse Not GetType(ApLayer).IsAssignableFrom(pLayerType) Then
            Throw New TypeLoadException("Element does not name a layer type.")
        End If
        Return System.Activator.CreateInstance(pLayerType)
    End Function

    ''' <summary>
    ''' SelectSingleNode with the bare type name selects a root element of that name. A root with
    ''' another name gives Nothing, and LoadXMLNode then returns True with nothing loaded; a Nothing
    ''' pDoc throws to the caller.
    ''' </summary>
    Public Function LoadXMLDoc(ByVal pDoc As System.Xml.XmlDocument) As Boolean
        Dim pNode As System.Xml.XmlNode
        Dim sNodeName As String = Me.GetType.Name()
        pNode = pDoc.SelectSingleNode(sNodeName)
        Return Me.LoadXMLNode(pNode)
    End Function

    ''' <summary>
    ''' Unlike LoadXMLString, errors opening or parsing the file are not caught here and reach the
    ''' caller.
    ''' </summary>
    Public Function LoadXMLFile(ByVal FileName As String) As Boolean
        'Create instance of XML document object
        Dim xmlDocument As New XmlDocument
        'Load xml file into object
        xmlDocument.Load(FileName)
        Return Me.LoadXMLDoc(xmlDocument)
    End Function

    ''' <summary>
    ''' Malformed XML makes LoadXml throw, reported as False; once parsed, the result comes from
    ''' LoadXMLDoc and is True.
    ''' </summary>
    Public Function LoadXMLString(ByVal strXML As String) As Boolean
        Try
            Dim xmlDocument As New XmlDocument
            xmlDocument.LoadXml(strXML)
            Return Me.LoadXMLDoc(xmlDocument)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region
#End Region

#Region "ApLayer"
#Region "properties"
    ''' <summary>
    ''' Returns the dictionary's Count.
    ''' </summary>
    Public Function LayerCount() As Integer
        Return Me.Count
    End Function

#End Region
#Region "methods"
    ''' <summary>
    ''' Returns 0 on success and 1 when Dictionary.Add throws, for example on a duplicate or Nothing
    ''' key, in which case the message is logged and the existing entry kept. A call with arguments
    ''' (layer, key) binds here rather than to the base Add(key, layer).
    ''' </summary>
    Public Overloads Function Add(ByRef oApLayer As ApLayer, ByVal sKey As String) As Integer
        Try
            Call Me.Add(sKey, oApLayer)
        Catch ex As Exception
            Call ApConfigBasic.write2Log("ApLayers.Add,-320 " + ex.Message, False)
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' For an existing key, the entry is replaced only when bOverwrite is True and oApLayer is not
    ''' Nothing; otherwise nothing changes and nothing is reported. A new key is added even with a
    ''' Nothing layer. A Nothing key makes ContainsKey throw, uncaught.
    ''' </summary>
    Public Overloads Sub Add(ByVal oApLayer As ApLayer, ByVal Key As String, ByVal bOverwrite As Boolean)
        If Me.ContainsKey(Key) Then
            If bOverwrite And oApLayer IsNot Nothing Then
                Call Me.Remove(Key)
                Call Me.Add(Key, oApLayer)
            End If
        Else
            Call Me.Add(Key, oApLayer)
        End If

    End Sub

    ''' <summary>
    ''' Matches are copied into a new collection under keys "0", "1", "2" in enumeration order,
    ''' because the Integer index converts to the String key of Add(ApLayer, String); original keys
    ''' are lost. Both sides are upper-cased. A Nothing sName makes ToUpper throw, giving an empty
    ''' result.
    ''' </summary>
    Public Function GetApLayersByName(ByVal sName As String) As ApLayers
        Dim oApLayers As ApLayers
        Dim iIndex As Integer = 0
        oApLayers = New ApLayers
        Try
            sName = sName.ToUpper
            For Each oApLayer As ApLayer In Me.Values
                If UCase(oApLayer.Name) = sName Then
                    Call oApLayers.Add(oApLayer, iIndex)
                    iIndex = iIndex + 1
                End If
            Next
        Catch ex As Exception
        End Try
        Return oApLayers
    End Function

    ''' <summary>
    ''' Same sequential-key result as GetApLayersByName, matched on AliasName with both sides
    ''' upper-cased inside the loop.
    ''' </summary>
    Public Function GetApLayersByAliasName(ByVal sAliasName As String) As ApLayers
        Dim oApLayers As ApLayers
        Dim iIndex As Integer = 0
        oApLayers = New ApLayers
        Try
            For Each oApLayer As ApLayer In Me.Values
                If UCase(oApLayer.AliasName) = UCase(sAliasName) Then
                    Call oApLayers.Add(oApLayer, iIndex)
                    iIndex = iIndex + 1
                End If
            Next
        Catch ex As Exception
        End Try
        Return oApLayers
    End Function

    ''' <summary>
    ''' Same sequential-key result, matched on TagName without regard to case.
    ''' </summary>
    Public Function GetApLayersByTagName(ByVal sTagName As String) As ApLayers
        Dim oApLayers As ApLayers
        Dim iIndex As Integer = 0
        oApLayers = New ApLayers
        Try
            For Each oApLayer As ApLayer In Me.Values
                If UCase(oApLayer.TagName) = UCase(sTagName) Then
                    Call oApLayers.Add(oApLayer, iIndex)
                    iIndex = iIndex + 1
                End If
            Next
        Catch ex As Exception
        End Try
        Return oApLayers
    End Function

    ''' <summary>
    ''' Same sequential-key result, matched on Desc without regard to case.
    ''' </summary>
    Public Function GetApLayersByDesc(ByVal sDesc As String) As ApLayers
        Dim oApLayers As ApLayers
        Dim iIndex As Integer = 0
        oApLayers = New ApLayers
        Try
            For Each oApLayer As ApLayer In Me.Values
                If UCase(oApLayer.Desc) = UCase(sDesc) Then
                    Call oApLayers.Add(oApLayer, iIndex)
                    iIndex = iIndex + 1
                End If
            Next
        Catch ex As Exception
        End Try
        Return oApLayers
    End Function

    ''' <summary>
    ''' Tags are listed in enumeration order and may repeat; a Nothing layer in the collection makes
    ''' the loop throw, and the list then holds only the tags gathered before it.
    ''' </summary>
    Public Function GetTagNames() As List(Of String)
        Dim oNames As New List(Of String)
        Try
            For Each oApLayer As ApLayer In Me.Values
                oNames.Add(oApLayer.TagName)
            Next
        Catch ex As Exception
        End Try
        Return oNames
    End Function

    ''' <summary>
    ''' Same as GetTagNames, collecting Name.
    ''' </summary>
    Public Function GetNames() As List(Of String)
        Dim oNames As New List(Of String)
        Try
            For Each oApLayer As ApLayer In Me.Values
                oNames.Add(oApLayer.Name)
            Next
        Catch ex As Exception
        End Try
        Return oNames
    End Function

    ''' <summary>
    ''' Same as GetTagNames, collecting Desc.
    ''' </summary>
    Public Function GetDescs() As List(Of String)
        Dim oNames As New List(Of String)
        Try
            For Each oApLayer As ApLayer In Me.Values
                oNames.Add(oApLayer.Desc)
            Next
        Catch ex As Exception
        End Try
        Return oNames
    End Function

    ''' <summary>
    ''' Same as GetTagNames, collecting AliasName.
    ''' </summary>
    Public Function GetAliasNames() As List(Of String)
        Dim oNames As New List(Of String)
        Try
            For Each oApLayer As ApLayer In Me.Values
                oNames.Add(oApLayer.AliasName)
            Next
        Catch ex As Exception
        End Try
        Return oNames
    End Function

    ''' <summary>
    ''' Returns the first layer, in enumeration order, whose Desc matches without regard to case, or
    ''' Nothing. The Catch resets only the loop variable, so a failure also yields Nothing.
    ''' </summary>
    Public Function GetApLayerByDesc(ByVal sDesc As String) As ApLayer

        Dim oApLayer As ApLayer
        Dim oApLayerRet As ApLayer = Nothing
        Try
            For Each oApLayer In Me.Values
                If UCase(oApLayer.Desc) = UCase(sDesc) Then
                    oApLayerRet = oApLayer
                    Exit For
                End If
            Next

        Catch
            oApLayer = Nothing
        End Try

        Return oApLayerRet

    End Function

    ''' <summary>
    ''' The search text is upper-cased once before the loop; a Nothing sTagName makes ToUpper throw
    ''' and the result is Nothing.
    ''' </summary>
    Public Function GetApLayerByTagName(ByVal sTagName As String) As ApLayer
        Dim oApLayer As ApLayer
        Dim oApLayerRet As ApLayer = Nothing
        Try
            sTagName = sTagName.ToUpper()
            For Each oApLayer In Me.Values
                If UCase(oApLayer.TagName) = sTagName Then
                    oApLayerRet = oApLayer
                    Exit For
                End If
            Next

        Catch
            oApLayer = Nothing
        End Try

        Return oApLayerRet

    End Function

    ''' <summary>
    ''' First match on AliasName, with the same upper-casing and Nothing handling as
    ''' GetApLayerByTagName.
    ''' </summary>
    Public Function GetApLayerByAliasName(ByVal sAliasName As String) As ApLayer

        Dim oApLayer As ApLayer
        Dim oApLayerRet As ApLayer = Nothing
        Try
            sAliasName = sAliasName.ToUpper()
            For Each oApLayer In Me.Values
                If UCase(oApLayer.AliasName) = sAliasName Then
                    oApLayerRet = oApLayer
                    Exit For
                End If
            Next
        Catch

            oApLayer = Nothing
        End Try

        Return oApLayerRet
    End Function

    ''' <summary>
    ''' First match on Name, with the same upper-casing and Nothing handling as GetApLayerByTagName.
    ''' </summary>
    Public Function GetApLayerByName(ByVal sName As String) As ApLayer

        Dim oApLayer As ApLayer
        Dim oApLayerRet As ApLayer = Nothing
        Try
            sName = sName.ToUpper()
            For Each oApLayer In Me.Values
                If UCase(oApLayer.Name) = sName Then
                    oApLayerRet = oApLayer
                    Exit For
                End If
            Next
        Catch

            oApLayer = Nothing
        End Try

        Return oApLayerRet
    End Function

    ''' <summary>
    ''' Each shorter Create overload fills in one default and calls the next longer one, ending at
    ''' the sixteen-argument version. Create("Parcels") gives ForInput True, a feature layer,
    ''' E_CanCreateOrAppend, no fields, point shape, simple features, AllowNull False,
    ''' Name/Desc/AliasName "Parcels", no subtype, no Z or M, an empty layer key and
    ''' AllowNullWhenExist True.
    ''' </summary>
    Public Function Create(ByVal TagName As String) As ApLayer
        Return Create(TagName, True)
    End Function
    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean) As ApLayer
        Return Create(TagName, ForInput, ApLayer.ApLayerType.FeatureLayer)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType) As ApLayer
        Return Create(TagName, ForInput, LayerType, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, Nothing)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, esriGeometryType.esriGeometryPoint)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, esriFeatureType.esriFTSimple)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, False)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, TagName)
    End Function

    ''' <summary>
    ''' The Name given here also becomes Desc and AliasName, not TagName: TagName "Roads" with Name
    ''' "Streets" gives Name, Desc and AliasName "Streets".
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Name)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, Name)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName, "")
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String, ByVal SubTypeName As String) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName, SubTypeName, ApLayer.ApHas.E_HasNot)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String, ByVal SubTypeName As String, ByVal HasZ As ApLayer.ApHas) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName, SubTypeName, HasZ, ApLayer.ApHas.E_HasNot)
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String, ByVal SubTypeName As String, ByVal HasZ As ApLayer.ApHas, ByVal HasM As ApLayer.ApHas) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName, SubTypeName, HasZ, HasM, "")
    End Function

    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal cApFields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String, ByVal SubTypeName As String, ByVal HasZ As ApLayer.ApHas, ByVal HasM As ApLayer.ApHas, ByVal strLayerKey As String) As ApLayer
        Return Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName, SubTypeName, HasZ, HasM, strLayerKey, True)
    End Function

    ''' <summary>
    ''' The layer is built and returned but not added to this collection. Fields is assigned only
    ''' when given, so the new layer otherwise keeps its own default. If a setter throws, the partly
    ''' filled layer is still returned; only a failing constructor returns Nothing.
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal ForInput As Boolean, ByVal LayerType As ApLayer.ApLayerType, ByVal CanCreate As ApLayer.ApLayerCreation, ByVal Fields As ApFields, ByVal ShapeType As esriGeometryType, ByVal FeatureType As esriFeatureType, ByVal AllowNull As Boolean, ByVal Name As String, ByVal Desc As String, ByVal AliasName As String, ByVal SubTypeName As String, ByVal hasZ As ApLayer.ApHas, ByVal hasM As ApLayer.ApHas, ByVal strLayerKey As String, ByVal AllowNullWhenExistIn As Boolean) As ApLayer
        Dim oApLayer As ApLayer = Nothing
        Try
            oApLayer = New ApLayer
            oApLayer.AllowNull = AllowNull
            oApLayer.CanCreate = CanCreate
            oApLayer.ForInput = ForInput
            oApLayer.FeatureType = FeatureType
            oApLayer.ShapeType = ShapeType
            oApLayer.LayerType = LayerType
            oApLayer.TagName = TagName
            ' An empty or Nothing Desc, AliasName or Name falls back to TagName, since VB treats
            ' Nothing as equal to "".
            oApLayer.Desc = CStr(IIf(Desc = "", TagName, Desc))
            oApLayer.AliasName = CStr(IIf(AliasName = "", TagName, AliasName))
            oApLayer.Name = CStr(IIf(Name = "", TagName, Name))
            oApLayer.SubTypeName = SubTypeName
            oApLayer.HasZ = hasZ
            oApLayer.HasM = hasM
            oApLayer.LayerKey = strLayerKey
            oApLayer.AllowNullWhenExist = AllowNullWhenExistIn
            If Fields IsNot Nothing Then
                oApLayer.Fields = Fields
            End If
        Catch ex As Exception
        End Try
        Return oApLayer
    End Function

    ''' <summary>
    ''' Only the first entry is preceded by LeadingSpaces and a line break. Layers A and B with
    ''' LeadingSpaces "  " give "  " &amp; CrLf &amp; A &amp; CrLf &amp; B, where each layer's text
    ''' comes from its own toString_Renamed; an empty collection gives "".
    ''' </summary>
    Public Function toString_Renamed(Optional ByVal LeadingSpaces As String = "") As String
        Dim oApLayer As ApLayer
        Dim sApLayers As String = ""

        If Me.Count > 0 Then
            For Each oApLayer In Me.Values
                If sApLayers = "" Then
                    sApLayers = LeadingSpaces + vbCrLf + oApLayer.toString_Renamed(LeadingSpaces)
                Else
                    sApLayers = sApLayers + vbCrLf + oApLayer.toString_Renamed(LeadingSpaces)
                End If

            Next
        End If
        toString_Renamed = sApLayers
    End Function
#End Region
#End Region
#Region "Clone"
    ''' <summary>
    ''' Each copy comes from ApLayer.Clone and is re-keyed by its TagName, whatever key the original
    ''' had, so a GetApLayersByName result keyed "0", "1" clones to tag-name keys. Two layers with
    ''' the same TagName collide: the second Add returns 1, is logged, and that layer is missing
    ''' from the clone.
    ''' </summary>
    Public Function Clone() As ApLayers
        Dim oNewApLayers As New ApLayers
        For Each oItem As ApLayer In Me.Values
            Dim oNewItem As ApLayer = oItem.Clone
            oNewApLayers.Add(oNewItem, oNewItem.TagName)
        Next
        Return oNewApLayers
    End Function
#End Region
    ' Names part 004 uses.
    ''' <summary>Adds the layer keyed by its TagName.</summary>
    Public Overloads Sub Add(ByRef oApLayer As ApLayer)
        ' Binds to the Integer-returning Add, so a duplicate TagName is logged and ignored instead
        ' of thrown; a Nothing layer throws here when TagName is read.
        Me.Add(oApLayer, oApLayer.TagName)
    End Sub
    ' Names part 007 uses: the keys of GetApLayersByCollection's result (the layers, the error).
    Public Enum ApLayerNotThere
        ''' <summary>
        ''' Each member takes its number from ApConfigWork.FrameWorkReturns, so changing that
        ''' enumeration changes these values too.
        ''' </summary>
        apApRGBLayersError = ApConfigWork.FrameWorkReturns.ApLayers
        apApErrorObject = ApConfigWork.FrameWorkReturns.ApErrorObj
    End Enum
End Class
End Namespace
