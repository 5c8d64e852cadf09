' Holds one field's settings (names, description, alias, lookup table columns, type, indexes and a
' value) and moves them to and from XML by reflection. ToXMLNode walks the public members. It
' writes simple values as attributes on an element named after the class, and asks any nested
' object that has its own ToXMLNode to append itself under that element. LoadXMLNode reverses
' this: it sets writable members from attributes by their declared type name and builds child
' objects from element names. Several getters fill an empty backing field from another member, so
' reading them changes the stored state, whether the read is direct, through reflection in
' ToXMLNode, or in Clone.
Imports System.Reflection

''' <summary>
''' Marked serializable so the whole instance, including the referenced ApWebFields collection, can
''' go through the runtime serializers; ICloneable is met by Clone below.
''' </summary>
<Serializable()> Public Class ApWebField
    Implements ICloneable
    ''' <summary>
    ''' Method and property names looked up by reflection on nested objects. A child must expose
    ''' LoadXMLNode or ToXMLNode with exactly these names, and a Name property, to be read or
    ''' written.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"

    ''' <summary>
    ''' The empty-string defaults matter: Name, TagName, Desc and FieldAlias treat "" as unset and
    ''' fall back to another member.
    ''' </summary>
    Private mName As String = ""
    Private mTagName As String = ""
    Private mDesc As String = ""
    Private mAlias As String = ""
    Private mType As Integer
    Private mIndex As Integer
    Private mToIndex As Integer
    ''' <summary>
    ''' Has no public accessor; it only feeds Order and is copied by Clone.
    ''' </summary>
    Private mMenuType As Integer
    Private mExtraParams As String
    ''' <summary>
    ''' Starts at 1 rather than 0, and is stored as an Integer rather than a Boolean, so callers
    ''' compare numbers.
    ''' </summary>
    Private mAllowEdit As Integer = 1
    Private mLUTable As String
    Private mLUKeyField As String
    Private mLUDispField As String
    Private mValue As String
    Private mApWebFields As ApWebFields
    ''' <summary>
    ''' Starts at -1 until a caller sets it.
    ''' </summary>
    Private mFieldOrder As Integer = -1

    Private bConstValue As Boolean = False
    Public Property ConstValue() As Boolean
        Get
            ConstValue = bConstValue
        End Get
        Set(ByVal value As Boolean)
            bConstValue = value
        End Set
    End Property

    Public Property FieldOrder() As Integer
        Get
            FieldOrder = mFieldOrder
        End Get
        Set(ByVal value As Integer)
            mFieldOrder = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Value = mValue
        End Get
        Set(ByVal value As String)
            mValue = value
        End Set
    End Property

    Public Property AllowEdit() As Integer
        Get
            AllowEdit = mAllowEdit
        End Get
        Set(ByVal value As Integer)
            mAllowEdit = value
        End Set
    End Property

    Public Property LUTable() As String
        Get
            LUTable = mLUTable
        End Get
        Set(ByVal value As String)
            mLUTable = value
        End Set
    End Property

    Public Property LUKeyField() As String
        Get
            LUKeyField = mLUKeyField
        End Get
        Set(ByVal value As String)
            mLUKeyField = value
        End Set
    End Property

    Public Property LUDispField() As String
        Get
            LUDispField = mLUDispField
        End Get
        Set(ByVal value As String)
            mLUDispField = value
        End Set
    End Property
    Public Property Index() As Integer
        Get
            Index = mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property
    Public Property ToIndex() As Integer
        Get
            ToIndex = mToIndex
        End Get
        Set(ByVal value As Integer)
            mToIndex = value
        End Set
    End Property

    Public Property ApWebFields() As ApWebFields
        Get
            ApWebFields = mApWebFields
        End Get
        Set(ByVal pApWebFields As ApWebFields)
            mApWebFields = pApWebFields
        End Set
    End Property

    Public Property ExtraParams() As String
        Get
            ExtraParams = mExtraParams
        End Get
        Set(ByVal Value As String)
            mExtraParams = Value
        End Set
    End Property

    Public Property Desc() As String
        Get
            ' The fallback is written into mDesc, so once Desc has been read while empty it keeps
            ' that name even if Name changes later.
            If mDesc = "" Then
                mDesc = Name
            End If
            Desc = mDesc
        End Get
        Set(ByVal value As String)
            mDesc = value
        End Set
    End Property
    Public Property FieldAlias() As String
        Get
            ' Like Desc, the alias latches the current Name the first time it is read empty.
            If mAlias = "" Then
                mAlias = Name
            End If
            Return mAlias
        End Get
        Set(ByVal value As String)
            mAlias = value
        End Set
    End Property
    Public Property Name() As String
        Get
            ' Name and TagName fill each other: whichever is read first while empty copies the
            ' other's backing value and keeps it. Example: with mName "" and mTagName "ROAD",
            ' reading Name stores and returns "ROAD"; setting TagName to "RIVER" afterwards still
            ' leaves Name as "ROAD".
            If mName = "" Then
                mName = mTagName
            End If
            Name = mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property TagName() As String
        Get
            ' Reads mName directly rather than Name, so the two getters never call each other in a
            ' loop.
            If mTagName = "" Then
                mTagName = mName
            End If
            TagName = mTagName
        End Get
        Set(ByVal value As String)
            mTagName = value
        End Set
    End Property

    Public ReadOnly Property Order() As Integer
        Get
            ' Combines type and menu type into one sort key: Type 2 with menu type 3 gives 23.
            ' Types stay in separate ranges only while the menu type is between 0 and 9.
            Order = mType * 10 + mMenuType
        End Get
    End Property
    Public Property Type() As Integer
        Get
            Type = mType
        End Get
        Set(ByVal value As Integer)
            mType = value
        End Set
    End Property

    ''' <summary>
    ''' make the object to a XML node
    ''' </summary>
    ''' <param name="pXMLDoc"></param>
    ''' <param name="pNodeParent"></param>
    ''' <returns></returns>
    Public Function ToXMLNode(ByRef pXMLDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As System.Xml.XmlNode
        Dim pXMLNode As System.Xml.XmlNode
        Dim pXMLAtt As System.Xml.XmlAttribute
        Dim pMemberInf As System.Reflection.MemberInfo
        Dim sMemberName As String
        Dim pObject As Object = Nothing
        Dim sPropertyType As String = ""
        Dim pXMLGeoTag As System.Xml.XmlElement
        Try
            ' The element takes the runtime class name, so for this class it is "ApWebField".
            pXMLGeoTag = pXMLDoc.CreateElement(Me.GetType.Name)
            Try
                'get properties
                For Each pMemberInf In Me.GetType.GetMembers
                    sMemberName = pMemberInf.Name
                    Select Case pMemberInf.MemberType
                        Case Reflection.MemberTypes.Field, Reflection.MemberTypes.Property
                            Try
                                If pMemberInf.MemberType = Reflection.MemberTypes.Property Then
                                    ' Reading a property runs its getter, so Name, TagName, Desc,
                                    ' FieldAlias and Text may fill their empty backing fields
                                    ' during serialization.
                                    pObject = Me.GetType.GetProperty(sMemberName).GetValue(Me, Nothing)
                                ElseIf pMemberInf.MemberType = Reflection.MemberTypes.Field Then
                                    pObject = Me.GetType.GetField(sMemberName).GetValue(Me)
                                End If
                                ' When ApConfigBasic.IsTypeObject reports False, the member
                                ' becomes an attribute whose text is whatever sPropertyType holds
                                ' after the call. Otherwise the value is treated as an object and
                                ' is written only if it is not Nothing.
                                If Not ApConfigBasic.IsTypeObject(pObject, sPropertyType) Then
                                    pXMLAtt = pXMLDoc.CreateAttribute(sMemberName)
                                    pXMLAtt.Value = sPropertyType
                                    pXMLGeoTag.Attributes.Append(pXMLAtt)
                                Else
                                    If Not pObject Is Nothing Then
                                        Dim aParams(1) As Object
                                        Dim pMtd As System.Reflection.MethodInfo
                                        pXMLNode = pXMLGeoTag
                                        ' A nested object that exposes ToXMLNode receives the
                                        ' document and this element, so it appends itself as a
                                        ' child element. An object without that method is silently
                                        ' left out.
                                        pMtd = pObject.GetType.GetMethod(_ToXMLNode)
                                        If Not pMtd Is Nothing Then
                                            aParams(0) = pXMLDoc
                                            aParams(1) = pXMLNode
                                            pMtd.Invoke(pObject, System.Reflection.BindingFlags.Instance, Nothing, aParams, Nothing)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                    End Select
                Next
            Catch ex As Exception

            End Try

            pXMLNode = pXMLGeoTag
            ' With no parent the element goes on the document itself. XmlDocument allows this only
            ' while it has no root element, so a second call throws and ends in the Nothing result
            ' below.
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pXMLNode)
            Else
                pXMLDoc.AppendChild(pXMLNode)
            End If
            ToXMLNode = pXMLNode
        Catch ex As Exception
            ' Any failure in creating or attaching the element returns Nothing rather than
            ' raising.
            ToXMLNode = Nothing
        End Try
    End Function
    ''' <summary>
    ''' load a xmlnode in the object
    ''' </summary>
    ''' <param name="pNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean
        Dim pChildNodeInList As System.Collections.IEnumerator
        Dim pXMLAtt As System.Xml.XmlAttribute
        Dim pPropertyInf As System.Reflection.PropertyInfo
        Dim pFieldInfo As FieldInfo
        Dim sPropertyType As String
        Dim paramPro(0) As System.Object
        Dim pIndex(0) As Integer
        Dim t As System.Type
        Dim pMtd As System.Reflection.MethodInfo
        Dim pXMLNode As System.Xml.XmlNode
        Dim pObj As Object
        Dim sName As String

        Try
            t = Me.GetType()
            Try
                pChildNodeInList = pNode.Attributes.GetEnumerator
                While pChildNodeInList.MoveNext
                    pXMLAtt = pChildNodeInList.Current
                    Try
                        'find in properties
                        pPropertyInf = Me.GetType.GetProperty(pXMLAtt.Name)
                        paramPro(0) = pXMLAtt.Value
                        If Not pPropertyInf Is Nothing Then
                            ' Read-only properties such as Order are skipped.
                            If pPropertyInf.CanWrite Then
                                Try
                                    sPropertyType = pPropertyInf.PropertyType.Name
                                    ' The switch keys on the declared type's short name. Example:
                                    ' attribute Type="3" finds the Int32 property Type and stores
                                    ' CInt("3") = 3. Types not listed, such as ApWebFields, are
                                    ' left unchanged.
                                    Select Case sPropertyType
                                        Case "Object" 'pObject
                                            t.InvokeMember(pXMLAtt.Name, System.Reflection.BindingFlags.SetProperty, Nothing, Me, paramPro, Nothing)
                                        Case "String"
                                            pPropertyInf.SetValue(Me, pXMLAtt.Value, Nothing)
                                        Case "Int32", "Int16", "Integer", "Int64"
                                            pPropertyInf.SetValue(Me, CInt(pXMLAtt.Value), Nothing)
                                        Case "Single"
                                            pPropertyInf.SetValue(Me, CSng(pXMLAtt.Value), Nothing)
                                        Case "Double", "Decimal"
                                            pPropertyInf.SetValue(Me, CDbl(pXMLAtt.Value), Nothing)
                                        Case "DateTime"
                                            pPropertyInf.SetValue(Me, CDate(pXMLAtt.Value), Nothing)
                                        Case "Boolean"
                                            pPropertyInf.SetValue(Me, CBool(pXMLAtt.Value), Nothing)
                                    End Select
                                Catch ex As Exception

                                End Try
                            End If
                        Else    'find in fields
                            ' Same conversions as the property branch, applied to a public field
                            ' of the attribute's name.
                            pFieldInfo = Me.GetType.GetField(pXMLAtt.Name)
                            If Not pFieldInfo Is Nothing Then
                                Try
                                    sPropertyType = pFieldInfo.FieldType.Name
                                    Select Case sPropertyType
                                        Case "Object" 'pObject
                                            t.InvokeMember(pXMLAtt.Name, System.Reflection.BindingFlags.SetField, Nothing, Me, paramPro, Nothing)
                                        Case "String"
                                            pFieldInfo.SetValue(Me, pXMLAtt.Value)
                                        Case "Int32", "Int16", "Integer", "Int64"
                                            pFieldInfo.SetValue(Me, CInt(pXMLAtt.Value))
                                        Case "Single"
                                            pFieldInfo.SetValue(Me, CSng(pXMLAtt.Value))
                                        Case "Double", "Decimal"
                                            pFieldInfo.SetValue(Me, CDbl(pXMLAtt.Value))
                                        Case "DateTime"
                                            pFieldInfo.SetValue(Me, CDate(pXMLAtt.Value))
                                        Case "Boolean"
                                            pFieldInfo.SetValue(Me, CBool(pXMLAtt.Value))
                                    End Select
                                Catch ex As Exception

                                End Try

                            End If
                        End If
                    Catch ex As Exception

                    End Try

                End While
            Finally
                ' Runs even when reading stops with an exception, before the outer handler returns
                ' False.
                If TypeOf pChildNodeInList Is IDisposable Then
                    DirectCast(pChildNodeInList, IDisposable).Dispose()
                End If
            End Try
            ' Each element child is turned into an object, loaded from that element, and then
            ' handed to the property of this instance whose name equals the loaded object's Name.
            ' Example: a child whose loaded Name is "ApWebFields" would be stored through the
            ' ApWebFields property.
            If pNode.HasChildNodes Then     'if the node has child nodes
                Try
                    pChildNodeInList = pNode.ChildNodes.GetEnumerator
                    While pChildNodeInList.MoveNext
                        pXMLNode = pChildNodeInList.Current
                        ' Text, comment and whitespace nodes are skipped.
                        If pXMLNode.NodeType = Xml.XmlNodeType.Element Then
                            Try
                                ' The element name is first tried as a type name on its own. An
                                ' unknown name makes GetType return Nothing, CreateInstance then
                                ' throws, and the name is retried with the application base
                                ' prefixed. If that also fails, this element is skipped and later
                                ' elements are still read.
                                pObj = System.Activator.CreateInstance(System.Type.GetType(pXMLNode.Name))
                            Catch ex As Exception
                                Try
                                    pObj = System.Activator.CreateInstance(System.Type.GetType(ApConfigBasic.GetAppNameBase() & "." & pXMLNode.Name))
                                Catch ex2 As Exception
                                    pObj = Nothing
                                End Try
                            End Try
                            If Not pObj Is Nothing Then
                                ' Objects without a LoadXMLNode method are created but never
                                ' assigned.
                                pMtd = pObj.GetType.GetMethod(_LoadXMLNode)
                                If Not pMtd Is Nothing Then
                                    paramPro(0) = pXMLNode
                                    pMtd.Invoke(pObj, System.Reflection.BindingFlags.Instance, Nothing, paramPro, Nothing)
                                    pPropertyInf = pObj.GetType.GetProperty(_Name)
                                    If Not pPropertyInf Is Nothing Then
                                        ' The object's own Name, not the element name, picks the
                                        ' target property, so one class can fill different
                                        ' properties.
                                        sName = CStr(pPropertyInf.GetValue(pObj, Nothing))
                                        pPropertyInf = Me.GetType.GetProperty(sName)
                                        If Not pPropertyInf Is Nothing Then
                                            paramPro(0) = pObj
                                            ' This block has only a Finally, so a failing Invoke
                                            ' or a type mismatch here ends the whole load with
                                            ' False.
                                            t.InvokeMember(sName, System.Reflection.BindingFlags.SetProperty, Nothing, Me, paramPro, Nothing)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While
                Finally
                    If TypeOf pChildNodeInList Is IDisposable Then
                        DirectCast(pChildNodeInList, IDisposable).Dispose()
                    End If
                End Try


            End If
            ' True means reading finished, not that every attribute was applied, since
            ' per-attribute failures are swallowed above. A node without an attribute collection,
            ' such as Nothing or a text node, ends in False.
            LoadXMLNode = True
        Catch ex As Exception
            LoadXMLNode = False
        End Try
    End Function
    ''' <summary>
    ''' Shadows hides Object.ToString instead of overriding it. This Desc-based text is returned
    ''' only when the call goes through an ApWebField-typed reference; code holding the value as
    ''' Object gets the base result.
    ''' </summary>
    Public Shadows Function ToString() As String
        ToString = Desc
    End Function
    Public Property Text() As String
        Get
            ' Desc already falls back to Name and, through it, TagName. Value is therefore used
            ' only when all three are empty, and the Desc setter stores the copy in mDesc.
            If Desc = "" Then
                Desc = Value
            End If
            Text = Desc
        End Get
        Set(ByVal Value As String)
            ' Setting Text writes Desc; there is no separate text field.
            Desc = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the members below are copied, including ToIndex, ExtraParams, FieldOrder, ConstValue
    ''' and the menu type.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Copies through the public getters, so reading them also fills empty Name, TagName, Desc
        ' and FieldAlias on the source. ApWebFields is copied as a reference, so the clone and the
        ' source share one collection. Text is assigned after Desc, so the clone's Desc ends equal
        ' to the source's Text.
        Dim pObject As New ApWebField
        pObject.Name = Name
        pObject.TagName = TagName
        pObject.FieldAlias = FieldAlias
        pObject.Desc = Desc
        pObject.Index = Index
        pObject.Value = Value
        pObject.ApWebFields = ApWebFields
        pObject.AllowEdit = AllowEdit
        pObject.Type = Type
        pObject.LUKeyField = LUKeyField
        pObject.LUTable = LUTable
        pObject.LUDispField = LUDispField
        pObject.ToIndex = ToIndex
        pObject.ExtraParams = ExtraParams
        pObject.FieldOrder = FieldOrder
        pObject.ConstValue = ConstValue
        pObject.mMenuType = mMenuType
        pObject.Text = Text
        pObject.Value = Value
        Clone = pObject
    End Function

End Class
