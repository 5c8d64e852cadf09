' Keeps a string-keyed collection of ApField items, exposed to COM, and moves it to and from XML
' by reflection. ToXMLNode writes the collection's own public properties and fields as attributes
' of an element named after its runtime type, then has each item append its own child element.
' LoadXMLNode reverses this: it sets writable members from attributes and builds one item per
' child element, keying each by its TagName or Name. The lookup methods compare Name, AliasName,
' TagName or Desc without regard to case, and the Create overloads fill in defaults before they
' build a single ApField. The geodatabase methods keep each item's index in step with a table's
' columns, then read row values or build an IFields set from the items.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Reflection
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices



''' <summary>
''' The three GUID constants declared below are handed to ComClass as the COM class, interface and
''' events identities, so they must stay stable once the class is registered.
''' </summary>
<ComClass(ApFields.ClassId, ApFields.InterfaceId, ApFields.EventsId)> _
<ProgId("ESRI.PRIREFEN.DalroNo.ApFields")> _
Public Class ApFields
    Inherits Dictionary(Of String, ApField)

    Public Const ClassId As String = "5a212e56-eabb-4961-bdeb-c0adc29821a0"
    Public Const InterfaceId As String = "2161ae33-2f5f-4d91-9f47-9209c76e04e9"
    Public Const EventsId As String = "1e48909e-d783-4a91-9a45-132e0a1ab683"

#Region "Class Member Variables"
    ''' <summary>
    ''' _LoadXMLNode and _ToXMLNode are method names looked up on each item by reflection. _TagName
    ''' and _Name are property names tried in that order to choose the key of an item rebuilt from
    ''' XML.
    ''' </summary>
    Const _LoadXMLNode As String = "LoadXMLNode"
    Const _ToXMLNode As String = "ToXMLNode"
    Const _Name As String = "Name"
    Const _TagName As String = "TagName"


    Private Const _CLSNAME As String = "CLSName"
    Private mCLSName As String = ""
    ''' <summary>
    ''' Filled lazily from the runtime type, so a derived class reports its own name. As a readable
    ''' public property it is written out as an XML attribute, but LoadXMLNode skips it because it
    ''' has no setter.
    ''' </summary>
    Public ReadOnly Property CLSName() As String
        Get
            If mCLSName = "" Then
                mCLSName = MyBase.GetType.Name
            End If
            Return mCLSName
        End Get
    End Property

    Private mExtraParams As String
    ''' <summary>
    ''' Being a public read/write string, this value is written as an attribute by ToXMLNode and
    ''' restored by LoadXMLNode, so it survives a round trip.
    ''' </summary>
    Public Property ExtraParams() As String
        Get
            Return mExtraParams
        End Get
        Set(ByVal value As String)
            mExtraParams = value
        End Set
    End Property

    ''' <summary>
    ''' Works on a fresh document, so the returned text has a single root element named after this
    ''' class, with one child per item.
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pDoc As Xml.XmlDocument = New Xml.XmlDocument
        pDoc = Me.ToXMLDoc(pDoc)
        Return pDoc.OuterXml
    End Function
    ''' <summary>
    ''' The root element is appended to the document passed in. If that document already has a
    ''' document element, XmlDocument refuses a second one, the exception is swallowed, and the
    ''' document comes back unchanged.
    ''' </summary>
    Public Function ToXMLDoc(Optional ByVal pDoc As System.Xml.XmlDocument = Nothing) As System.Xml.XmlDocument
        Try
            If pDoc Is Nothing Then
                pDoc = New Xml.XmlDocument
            End If
            If pDoc IsNot Nothing Then
                Me.ToXMLNode(pDoc, Nothing)
            End If
        Catch ex As Exception

        End Try
        Return pDoc
    End Function

    ''' <summary>
    ''' Builds the element for this collection, attaches it, then lets the items add their children
    ''' beneath it. When pNodeParent is Nothing the element becomes the document root. The return
    ''' value is the new element, or Nothing only if no document could be made.
    ''' </summary>
    Public Function ToXMLNode(ByVal pDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As System.Xml.XmlNode

        Dim pEleNew As Xml.XmlElement

        Dim pPropertyInfo As System.Reflection.PropertyInfo
        Dim pNode As Xml.XmlNode = Nothing
        Dim pAttr As Xml.XmlAttribute
        Dim pMemberInfoDictionary As MemberInfo
        Dim sMemberName As String = ""
        Dim pField As System.Reflection.FieldInfo
        Dim sPropertyGet As String = ""
        Dim oVar As Object = Nothing
        If pDoc Is Nothing Then
            pDoc = New Xml.XmlDocument
        End If
        'Create node
        If Not (pDoc Is Nothing) Then
            sMemberName = Me.GetType.Name 'get class Name
            pEleNew = pDoc.CreateElement(sMemberName)
            pNode = pEleNew

            ' GetMembers returns public members, including those inherited from Dictionary, such
            ' as Count and Keys. Whether each one becomes an attribute is decided by IsTypeObject.
            ' A property that cannot be read without arguments, such as the indexer Item, throws
            ' inside the Try and is left out.
            For Each pMemberInfoDictionary In Me.GetType.GetMembers
                sMemberName = pMemberInfoDictionary.Name
                If pMemberInfoDictionary.MemberType = MemberTypes.Property Or pMemberInfoDictionary.MemberType = MemberTypes.Field Then
                    Try
                        If pMemberInfoDictionary.MemberType = MemberTypes.Property Then
                            pPropertyInfo = Me.GetType.GetProperty(sMemberName)
                            oVar = pPropertyInfo.GetValue(Me, Nothing)
                        ElseIf pMemberInfoDictionary.MemberType = MemberTypes.Field Then
                            pField = Me.GetType.GetField(sMemberName)
                            oVar = pField.GetValue(Me)
                        End If

                        ' An attribute is written only when IsTypeObject returns False, and it
                        ' takes the text left in sPropertyGet.
                        If IsTypeObject(oVar, sPropertyGet) = False Then
                            pAttr = pDoc.CreateAttribute(sMemberName)
                            pAttr.Value = sPropertyGet
                            pEleNew.Attributes.Append(pAttr)
                        End If

                    Catch ex As Exception

                    End Try
                End If


            Next

            ' The element is attached before the items are written, so each item's ToXMLNode
            ' appends under a node that is already in the document.
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pDoc.AppendChild(pNode)
            End If

            ' params(1) holds two slots, matching ToXMLNode(pDoc, pNodeParent) on the item. Items
            ' are found by method name rather than through a shared interface, and an item with no
            ' ToXMLNode is silently left out. Dictionary keys are not written, because LoadXMLNode
            ' rebuilds them from each item's TagName or Name.
            Dim params(1) As Object
            Dim oValue As Object
            For Each oValue In Values
                Dim method As MethodInfo
                method = oValue.GetType.GetMethod(_ToXMLNode)
                If Not method Is Nothing Then
                    params(0) = pDoc 'parameter of toXMLNode() is pDoc
                    params(1) = pNode
                    method.Invoke(oValue, BindingFlags.Instance, Nothing, params, Nothing)
                End If
            Next
        End If
        Return pNode
    End Function

    ''' <summary>
    ''' Works in two passes: attributes onto this object's own members, then child elements into new
    ''' items. Existing items are not cleared, so a child whose key is already present makes Add
    ''' throw, and that child is dropped. If pNode is Nothing, reading its Attributes throws to the
    ''' outer Catch and the result is False.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean
        ' pRetValue is set to False only when an exception reaches the outer catch.
        ' Failures are swallowed per attribute and per child.
        Dim pRetValue As Boolean = True
        ' A one-element String array, used as the argument list when InvokeMember sets an
        ' Object-typed member, so such a member receives the attribute text as a String.
        Dim params(0) As String
        Try

            Dim pAttribute As System.Xml.XmlAttribute
            Dim pProperty As System.Reflection.PropertyInfo
            Dim pField As System.Reflection.FieldInfo
            Dim pTypeApActionConfigInfo As Type = [GetType]()

            'read property of class, set value to object
            For Each pAttribute In pNode.Attributes
                Try
                    ' A property of the attribute's name is preferred. A field of that name is
                    ' used only when no such property exists.
                    pProperty = Me.GetType().GetProperty(pAttribute.Name)
                    params(0) = pAttribute.Value

                    If Not pProperty Is Nothing Then
                        ' Read-only properties, such as CLSName and Count written out by
                        ' ToXMLNode, are skipped so that reloading its own output does not fail on
                        ' them.
                        If pProperty.CanWrite = False Then
                            Continue For
                        End If
                        Try
                            ' The conversion is chosen by the member's type name, using VB's
                            ' culture-sensitive CInt, CSng, CDbl, CDate and CBool. For example,
                            ' "12" on an Int32 property becomes 12, and "True" on a Boolean
                            ' becomes True. Types not listed, and values that fail to convert,
                            ' leave the member unchanged, because the inner Catch swallows the
                            ' error.
                            Select Case pProperty.PropertyType.Name
                                Case "Object"
                                    pTypeApActionConfigInfo.InvokeMember(pAttribute.Name, _
                                    Reflection.BindingFlags.SetProperty, Nothing, Me, params, Nothing)
                                Case "String"
                                    pProperty.SetValue(Me, pAttribute.Value, Nothing)

                                Case "Int32", "Int16", "Integer", "Int64"
                                    pProperty.SetValue(Me, CInt(pAttribute.Value), Nothing)
                                Case "Single"
                                    pProperty.SetValue(Me, CSng(pAttribute.Value), Nothing)
                                Case "Double", "Decimal"
                                    pProperty.SetValue(Me, CDbl(pAttribute.Value), Nothing)
                                Case "DateTime"
                                    pProperty.SetValue(Me, CDate(pAttribute.Value), Nothing)
                                Case "Boolean"
                                    pProperty.SetValue(Me, CBool(pAttribute.Value), Nothing)

                            End Select
                        Catch ex As Exception

                        End Try


                    Else
                        ' if attribute is a field, convert it property
                        pField = Me.GetType().GetField(pAttribute.Name)
                        ' Fields get the same type-name conversion table as properties, and an
                        ' Object-typed field is again set through InvokeMember with the raw
                        ' string.
                        If Not pField Is Nothing Then
                            Try


                                Select Case pField.FieldType.Name
                                    Case "Object"
                                        pTypeApActionConfigInfo.InvokeMember(pAttribute.Name, _
                                       Reflection.BindingFlags.SetField, Nothing, Me, params, Nothing)
                                    Case "String"
                                        pField.SetValue(Me, pAttribute.Value)

                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pField.SetValue(Me, CInt(pAttribute.Value))
                                    Case "Single"
                                        pField.SetValue(Me, CSng(pAttribute.Value))
                                    Case "Double", "Decimal"
                                        pField.SetValue(Me, CDbl(pAttribute.Value))
                                    Case "DateTime"
                                        pField.SetValue(Me, CDate(pAttribute.Value))
                                    Case "Boolean"
                                        pField.SetValue(Me, CBool(pAttribute.Value))
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next pAttribute

            ' Each child element's name is taken as a type name. The type must be ApField or
            ' derive from it. An instance is created and loads itself from the child through its
            ' own LoadXMLNode.
            Dim params2(0) As Object
            Dim pNodeChild As System.Xml.XmlNode
            Dim pobjclsBaseItems As Object
            Dim sTagName As String
            For Each pNodeChild In pNode.ChildNodes
                Try
                    ' Type.GetType with a bare element name only finds types in the calling
                    ' assembly or mscorlib. On TypeLoadException the lookup retries with the
                    ' GetAppNameBase() prefix. If that second call also fails, this child
                    ' is skipped and later child elements are still read.
                    pobjclsBaseItems = CreateApFieldItem(pNodeChild.Name)
                Catch ex As Exception
                    Try
                        pobjclsBaseItems = CreateApFieldItem(GetAppNameBase() & "." & pNodeChild.Name)
                    Catch ex2 As Exception
                        pobjclsBaseItems = Nothing
                    End Try
                End Try

                ' The item is added only after its LoadXMLNode has run, because the key is read
                ' from the item's loaded state.
                Try
                    If Not pobjclsBaseItems Is Nothing Then
                        Dim method As MethodInfo
                        method = pobjclsBaseItems.GetType.GetMethod(_LoadXMLNode)
                        If Not method Is Nothing Then
                            params2(0) = pNodeChild
                            method.Invoke(pobjclsBaseItems, BindingFlags.Instance, Nothing, params2, Nothing)
                            ' Key selection: a TagName property, else a Name property, and if the
                            ' value is empty the item's type name. For example, a child element
                            ' ApField with TagName="X" is stored under "X". Two empty-named items
                            ' of the same type share a key, and the second Add throws and is
                            ' skipped.
                            pProperty = pobjclsBaseItems.GetType.GetProperty(_TagName)
                            If pProperty Is Nothing Then
                                pProperty = pobjclsBaseItems.GetType.GetProperty(_Name)
                            End If
                            sTagName = ""
                            If Not pProperty Is Nothing Then
                                sTagName = CStr(pProperty.GetValue(pobjclsBaseItems, Nothing))
                            End If
                            If sTagName = "" Then sTagName = pobjclsBaseItems.GetType.Name
                            ' The cast cannot fail here, because CreateApFieldItem accepts only
                            ' types assignable to ApField.
                            MyBase.Add(sTagName, CType(pobjclsBaseItems, ApField))
                        End If

                    End If
                Catch ex As Exception

                End Try

            Next
        Catch ex As Exception
            pRetValue = False
        End Try

        Return pRetValue


    End Function

    ''' <summary>
    ''' Throwing TypeLoadException both for an unknown name and for a type outside the ApField
    ''' hierarchy lets LoadXMLNode treat the two cases alike and retry with a prefixed name.
    ''' Activator.CreateInstance needs a public parameterless constructor on the found type.
    ''' </summary>
    Private Function CreateApFieldItem(ByVal sTypeName As String) As Object
        Dim pItemType As Type = Type.GetType(sTypeName)
        If pItemType Is Nothing OrElse Not GetType(ApField).IsAssignableFrom(pItemType) Then
            Throw New TypeLoadException(sTypeName)
        End If
        Return Activator.CreateInstance(pItemType)
    End Function

    ''' <summary>
    ''' The class name is used as an XPath from the document node, so it matches only a root element
    ''' with that exact name. If none matches, Nothing is passed on and LoadXMLNode returns False.
    ''' </summary>
    Public Function LoadXMLDoc(ByVal pDoc As System.Xml.XmlDocument) As Boolean
        Dim pNode As Xml.XmlNode
        Dim sMyName As String = Me.GetType.Name
        pNode = pDoc.SelectSingleNode(sMyName)
        Return Me.LoadXMLNode(pNode)
    End Function
    ''' <summary>
    ''' Errors from Load, such as a missing file or malformed XML, reach the caller as exceptions,
    ''' unlike LoadXMLString, which returns False for bad text.
    ''' </summary>
    Public Function LoadXMLFile(ByVal FileName As String) As Boolean
        Dim pDoc As Xml.XmlDocument = New Xml.XmlDocument
        pDoc.Load(FileName)
        Return Me.LoadXMLDoc(pDoc)
    End Function
    Public Function LoadXMLString(ByVal strXML As String) As Boolean
        Try
            Dim pDoc As Xml.XmlDocument = New Xml.XmlDocument
            pDoc.LoadXml(strXML)
            Return LoadXMLDoc(pDoc)
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shadows Dictionary.Add with the arguments in the order item, key. A key already present
    ''' still makes the underlying Add throw ArgumentException.
    ''' </summary>
    Public Shadows Sub Add(ByRef pApField As ApField, ByVal sKey As String)
        MyBase.Add(sKey, pApField)
    End Sub

    ''' <summary>
    ''' The loop does not stop at the first hit, so when several items share a name the last one in
    ''' enumeration order is returned. If none matches, the result is Nothing, and any exception
    ''' during the scan is swallowed, returning the match found so far.
    ''' </summary>
    Public Function GetApFieldByName(ByVal sName As String) As ApField
        Dim pField As ApField
        GetApFieldByName = Nothing
        Try
            For Each pField In Values
                If UCase(pField.Name) = UCase(sName) Then
                    GetApFieldByName = pField
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Matches are put in a new ApFields keyed "0", "1", "2" in the order they are found. The
    ''' original keys are not kept, so callers should look up results by position key or by item
    ''' properties.
    ''' </summary>
    Public Function GetApFieldsByName(ByVal sName As String) As ApFields
        Dim pField As ApField
        Dim pApFields As ApFields
        Dim n As Integer = 0
        pApFields = New ApFields
        Try
            For Each pField In Values
                If UCase(pField.Name) = UCase(sName) Then
                    pApFields.Add(pField, CStr(n))
                    n = n + 1
                End If
            Next
        Catch ex As Exception

        End Try
        GetApFieldsByName = pApFields
    End Function

    ''' <summary>
    ''' Same scan as GetApFieldByName, compared on AliasName. The last matching item wins.
    ''' </summary>
    Public Function GetApFieldByAliasName(ByVal sAliasName As String) As ApField
        Dim pField As ApField
        GetApFieldByAliasName = Nothing
        Try

            For Each pField In Values
                If UCase(pField.AliasName) = UCase(sAliasName) Then
                    GetApFieldByAliasName = pField
                End If
            Next
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Same as GetApFieldsByName, compared on AliasName, with results keyed "0", "1" and so on.
    ''' </summary>
    Public Function GetApFieldsByAliasName(ByVal sAliasName As String) As ApFields
        Dim pField As ApField
        Dim n As Integer = 0
        Dim pApFields As ApFields
        pApFields = New ApFields
        Try
            For Each pField In Values
                If UCase(pField.AliasName) = UCase(sAliasName) Then
                    pApFields.Add(pField, CStr(n))
                    n = n + 1
                End If
            Next
        Catch ex As Exception

        End Try

        GetApFieldsByAliasName = pApFields

    End Function

    ''' <summary>
    ''' Same as GetApFieldsByName, compared on TagName, with results keyed "0", "1" and so on.
    ''' </summary>
    Public Function GetApFieldsByTagName(ByVal sTagName As String) As ApFields
        Dim pField As ApField
        Dim n As Integer = 0

        Dim pApFields As ApFields
        pApFields = New ApFields
        Try
            For Each pField In Values
                If UCase(pField.TagName) = UCase(sTagName) Then
                    pApFields.Add(pField, CStr(n))
                    n = n + 1
                End If
            Next
        Catch ex As Exception

        End Try
        GetApFieldsByTagName = pApFields
    End Function

    ''' <summary>
    ''' Compares TagName without regard to case and returns the last match, or Nothing. It does not
    ''' use the dictionary key, which can differ from TagName when items were added under another
    ''' key.
    ''' </summary>
    Public Function GetApFieldByTagName(ByVal sTagName As String) As ApField
        Dim pField As ApField
        GetApFieldByTagName = Nothing
        Try
            For Each pField In Values
                If UCase(pField.TagName) = UCase(sTagName) Then
                    GetApFieldByTagName = pField

                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same as GetApFieldsByName, compared on Desc, with results keyed "0", "1" and so on.
    ''' </summary>
    Public Function GetApFieldsByDesc(ByVal sDesc As String) As ApFields
        Dim pField As ApField
        Dim n As Integer = 0

        Dim pApFields As ApFields
        pApFields = New ApFields
        Try
            For Each pField In Values
                If UCase(pField.Desc) = UCase(sDesc) Then
                    pApFields.Add(pField, CStr(n))
                    n = n + 1
                End If
            Next
        Catch ex As Exception

        End Try
        GetApFieldsByDesc = pApFields
    End Function

    ''' <summary>
    ''' Compares Desc without regard to case and returns the last match, or Nothing.
    ''' </summary>
    Public Function GetApFieldByDesc(ByVal sDesc As String) As ApField
        Dim pField As ApField
        GetApFieldByDesc = Nothing
        Try
            For Each pField In Values
                If UCase(pField.Desc) = UCase(sDesc) Then
                    GetApFieldByDesc = pField
                End If
            Next
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' One entry per item, in dictionary enumeration order, with duplicates and empty values kept.
    ''' The same holds for GetNames, GetDescs and GetAliasNames.
    ''' </summary>
    Public Function GetTagNames() As List(Of String)
        Dim pField As ApField
        GetTagNames = New List(Of String)
        Try
            For Each pField In Values
                GetTagNames.Add(pField.TagName)
            Next
        Catch ex As Exception

        End Try

    End Function

    Public Function GetNames() As List(Of String)
        Dim pField As ApField
        GetNames = New List(Of String)
        Try
            For Each pField In Values
                GetNames.Add(pField.Name)
            Next
        Catch ex As Exception

        End Try
    End Function

    Public Function GetDescs() As List(Of String)
        Dim pField As ApField
        GetDescs = New List(Of String)
        Try
            For Each pField In Values
                GetDescs.Add(pField.Desc)
            Next
        Catch ex As Exception

        End Try
    End Function

    Public Function GetAliasNames() As List(Of String)
        Dim pField As ApField
        GetAliasNames = New List(Of String)
        Try
            For Each pField In Values
                GetAliasNames.Add(pField.AliasName)
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Each shorter overload fills one more default and calls the next. Create("ROADNO", m) ends
    ''' with FieldType String, Name "ROADNO", Desc "ROADNO", FieldWidth 15, Decimals 0, AliasName
    ''' "ROADNO" and AllowNull 1. The new field is returned but not added to this collection.
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist) As ApField
        Return Me.Create(TagName, MustExist, esriFieldType.esriFieldTypeString, TagName)
    End Function
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType) As ApField
        Return Me.Create(TagName, MustExist, FieldType, TagName)
    End Function
    ''' <summary>
    ''' In the chain that follows, AliasName defaults to this Name, not to TagName.
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String) As ApField
        ' This overload passes the given Name on as Name and TagName as Desc.
        Return Me.Create(TagName, MustExist, FieldType, Name, TagName)
    End Function
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String, ByVal Desc As String) As ApField
        Return Me.Create(TagName, MustExist, FieldType, Name, Desc, 15)
    End Function
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String, ByVal Desc As String, ByVal FieldWidth As Integer) As ApField
        Return Me.Create(TagName, MustExist, FieldType, Name, Desc, FieldWidth, 0)
    End Function
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String, ByVal Desc As String, ByVal FieldWidth As Integer, ByVal Decimals As Integer) As ApField
        Return Me.Create(TagName, MustExist, FieldType, Name, Desc, FieldWidth, Decimals, Name)
    End Function
    ''' <summary>
    ''' Narrows width and decimals to Short with CShort, which throws OverflowException for values
    ''' outside the Short range.
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String, ByVal Desc As String, ByVal FieldWidth As Integer, ByVal Decimals As Integer, ByVal AliasName As String) As ApField
        Return Create(TagName, MustExist, FieldType, Name, Desc, CShort(FieldWidth), CShort(Decimals), AliasName, CShort(1))
    End Function
    ''' <summary>
    ''' An empty Desc, alias or Name falls back to TagName. MustExist is stored as its Short enum
    ''' value.
    ''' </summary>
    Public Function Create(ByVal TagName As String, ByVal MustExist As ApField.ApFieldMustExist, ByVal FieldType As esriFieldType, ByVal Name As String, ByVal Desc As String, ByVal FieldWidth As Short, ByVal Decimals As Short, ByVal Alias_Renamed As String, ByVal AllowNull As Short) As ApField
        Dim pApField As New ApField
        With pApField
            .TagName = TagName
            .Desc = CStr(IIf(Desc = "", TagName, Desc))
            .AliasName = CStr(IIf(Alias_Renamed = "", TagName, Alias_Renamed))
            .Name = CStr(IIf(Name = "", TagName, Name))
            .MustExist = CShort(MustExist)
            .FieldWidth = FieldWidth
            .Decimals = Decimals
            .FieldType = FieldType
            .AllowNull = AllowNull
        End With
        Create = pApField
    End Function
    ''' <summary>
    ''' Joins each item's toString_Renamed("") text with CRLF, in enumeration order. An empty
    ''' collection gives "". Under On Error Resume Next, a statement that fails is skipped and the
    ''' text built so far is kept.
    ''' </summary>
    Public Function toString_Renamed() As String
        Dim pClass As ApField
        toString_Renamed = ""
        On Error Resume Next
        Dim n As Short = 0
        For Each pClass In Values
            If n = 0 Then
                toString_Renamed = pClass.toString_Renamed("")
            Else
                toString_Renamed = toString_Renamed & vbCrLf & pClass.toString_Renamed("")
            End If
            n = n + 1
        Next
    End Function
    ''' <summary>
    ''' Returns how many items were matched to a column of pTable, with the count held in the
    ''' function name, starting at 0. Lookups run in order: FindField by Name, FindFieldByAliasName
    ''' by Name, then the same two by AliasName, stopping at the first index of 0 or more. An item
    ''' with no match keeps the -1 from the last lookup.
    ''' </summary>
    Public Function UpdateFieldsIndex(ByVal pTable As ITable) As Short
        Dim pApField As ApField

        Try
            If pTable Is Nothing = False Then
                For Each pApField In Values
                    Try
                        pApField.index = pTable.Fields.FindField(pApField.Name)
                        If pApField.index < 0 Then
                            pApField.index = pTable.Fields.FindFieldByAliasName(pApField.Name)
                        End If
                        If pApField.index < 0 Then
                            pApField.index = pTable.Fields.FindField(pApField.AliasName)
                        End If
                        If pApField.index < 0 Then
                            pApField.index = pTable.Fields.FindFieldByAliasName(pApField.AliasName)
                        End If

                        If pApField.index >= 0 Then
                            UpdateFieldsIndex += 1
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception
            ' Only errors outside the per-item Try reach this log call. Errors for a single item
            ' are swallowed, and that item is simply not counted.
            write2Log("UpdateFieldsIndex,-613 " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Copies row values into the items and returns how many were filled. Only items whose index is
    ''' still negative are looked up, using the same four-step order as UpdateFieldsIndex. An index
    ''' already 0 or more is used as is, so it must refer to the same field layout as pRow.
    ''' </summary>
    Public Function GetValues(ByVal pRow As IRow) As Short
        Dim pApField As ApField
        On Error Resume Next
        If pRow Is Nothing = False Then
            For Each pApField In Values
                If pApField.index < 0 Then
                    pApField.index = pRow.Fields.FindField(pApField.Name)
                    If pApField.index < 0 Then
                        pApField.index = pRow.Fields.FindFieldByAliasName(pApField.Name)
                    End If
                    If pApField.index < 0 Then
                        pApField.index = pRow.Fields.FindField(pApField.AliasName)
                    End If
                    If pApField.index < 0 Then
                        pApField.index = pRow.Fields.FindFieldByAliasName(pApField.AliasName)
                    End If
                End If
                If pApField.index >= 0 Then
                    ' The value is stored as text through string concatenation. Under On Error
                    ' Resume Next, an index out of range for this row skips the assignment but
                    ' still adds to the count.
                    pApField.Value = "" & pRow.Value(pApField.index)
                    If pApField.index >= 0 Then GetValues += 1
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing for an empty collection. Otherwise it builds a new Fields set with one Field
    ''' per item, in enumeration order. Domains are looked up only when a workspace is given and it
    ''' is not a file-system workspace. If an exception occurs part way, the fields added so far are
    ''' returned.
    ''' </summary>
    Public Function ToIFields(Optional ByVal pWorkspace As IWorkspace = Nothing) As IFields
        Dim pFields As IFields
        Dim pFieldEdit As IFieldEdit
        Dim pApField As ApField
        Dim pFieldsEdit As IFieldsEdit
        Dim pIWorkspaceDomains As IWorkspaceDomains = Nothing
        Dim pDomain As IDomain = Nothing
        pFields = Nothing
        Try
            If Values.Count > 0 Then
                If pWorkspace Is Nothing = False Then
                    If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                        pIWorkspaceDomains = CType(pWorkspace, IWorkspaceDomains)
                    Else
                        pIWorkspaceDomains = Nothing
                    End If
                Else
                    pIWorkspaceDomains = Nothing
                End If
                pFieldsEdit = New ESRI.ArcGIS.Geodatabase.Fields
                pFields = CType(pFieldsEdit, IFields)
                For Each pApField In Values
                    If pApField.DomainName <> "" Then
                        If pIWorkspaceDomains Is Nothing = False Then
                            pDomain = pIWorkspaceDomains.DomainByName(pApField.DomainName)
                        Else
                            pDomain = Nothing
                        End If
                    Else
                        pDomain = Nothing
                    End If

                    pFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                    With pFieldEdit
                        ' An empty AliasName falls back to Name, so the field always gets a
                        ' non-empty alias when Name is set.
                        .AliasName = CStr(IIf(pApField.AliasName = "", pApField.Name, pApField.AliasName))
                        .Name = pApField.Name
                        .Type = pApField.FieldType
                        If pApField.DomainName <> "" AndAlso pDomain Is Nothing = False Then pFieldEdit.Domain = pDomain

                        ' Single and Double get a Precision of FieldWidth, or 8 when the width is
                        ' 0 or less, and a Scale of Decimals, or 0 if not positive. Their Length
                        ' is 8 for Double and 4 for Single. Small and long integer types set no
                        ' size. All other types take FieldWidth as Length, so the default width 15
                        ' from Create gives a 15-character string, and a width of 0 gives 8.
                        Select Case pApField.FieldType
                            Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                                .Precision = CInt(IIf(pApField.FieldWidth <= 0, 8, pApField.FieldWidth))
                                .Scale = CInt(IIf(pApField.Decimals > 0, pApField.Decimals, 0))
                                If pApField.FieldType = esriFieldType.esriFieldTypeDouble Then
                                    .Length = 8
                                Else
                                    .Length = 4
                                End If
                            Case esriFieldType.esriFieldTypeSmallInteger
                            Case esriFieldType.esriFieldTypeInteger
                            Case Else
                                .Length = CInt(IIf(pApField.FieldWidth <= 0, 8, pApField.FieldWidth))
                        End Select
                    End With
                    pFieldsEdit.AddField(CType(pFieldEdit, IField))
                Next
            End If
        Catch ex As Exception

        End Try
        Return pFields
    End Function
    ''' <summary>
    ''' Same value as the inherited Count, as a method.
    ''' </summary>
    Public Function FieldCount() As Integer

        Return Count
    End Function
    ''' <summary>
    ''' Adds one item per column of pTable, setting its index to the column position, so GetValues
    ''' can read rows of this table without another lookup. Returns the number of items added. A
    ''' table of Nothing throws to the caller, because the loop bound is read outside the Try.
    ''' </summary>
    Public Function AddFieldsFromTable(ByVal pTable As ITable, ByVal ToUppder As Boolean) As Integer
        Dim pField As IField
        Dim pApField As ApField
        Dim i As Integer
        Dim n As Integer = 0
        For i = 0 To pTable.Fields.FieldCount - 1
            Try
                pField = pTable.Fields.Field(i)
                pApField = New ApField
                ' Names are uppercased when ToUppder is set and used as the key. A second
                ' column with the same resulting name makes Add throw, and that column is
                ' skipped and not counted.
                pApField.Name = CStr(IIf(ToUppder, pField.Name.ToUpper, pField.Name))
                ' TagName mirrors the stored Name, so TagName lookups and XML keys match the
                ' column name as it was stored, uppercased or not.
                pApField.TagName = pApField.Name
                pApField.index = i
                MyBase.Add(pApField.Name, pApField)
                n = n + 1
            Catch ex As Exception

            End Try
        Next
        AddFieldsFromTable = n
    End Function

End Class
