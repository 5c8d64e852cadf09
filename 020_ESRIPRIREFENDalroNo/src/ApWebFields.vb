' Holds a keyed collection of ApWebField objects by inheriting Hashtable, and converts the
' collection to and from XML by reflection. Saving goes from ToXMLString through ToXMLDoc to
' ToXMLNode. That writes one element named after the runtime class, puts convertible public
' properties and fields on it as attributes, then asks each stored value to append its own
' element. Loading goes from LoadXMLFile or LoadXMLString through LoadXMLDoc to LoadXMLNode, which
' sets members from attributes and builds a keyed child object for each child element. The lookup
' methods scan the stored values, and several getters fill their backing fields from one another
' on first read.
Imports System.Xml
Imports System.Reflection

<Serializable()> _
Public Class ApWebFields
    Inherits Hashtable
    ''' <summary>
    ''' Method names looked up by reflection on each child object. GetMethod by name alone throws
    ''' when a child class overloads one of these names.
    ''' </summary>
    Private Const _LoadXMLNode = "LoadXMLNode"
    Private Const _ToXMLNode = "ToXMLNode"
    ''' <summary>
    ''' Property names read from a loaded child to build its Hashtable key, with TagName tried
    ''' first.
    ''' </summary>
    Private Const _Name = "Name"
    Private Const _TagName = "TagName"

    Private mName As String = "" 'FullDomain Name for ArcMap
    Private mTagName As String = ""
    Private mDesc As String = ""
    Private mType As Int32
    Private mExtraParams As String
    ''' <summary>
    ''' Starts as Nothing, which VB's string comparison treats as equal to "", so the getter builds
    ''' the list on first read.
    ''' </summary>
    Private mFieldNames As String

    Public Property FieldNames() As String
        Get
            ' The list is built once and cached, so fields added or removed later are left out
            ' until FieldNames is set to "" again. The order follows Hashtable enumeration, not
            ' insertion or FieldOrder, so values named "A" and "B" may give "B,A".
            If mFieldNames = "" Then
                'Assemble FieldNames from values
                Dim vApWebField As ApWebField
                For Each vApWebField In Me.Values
                    If mFieldNames = "" Then
                        mFieldNames = vApWebField.Name
                    Else
                        mFieldNames = mFieldNames + "," + vApWebField.Name
                    End If
                Next
            End If
            Return mFieldNames
        End Get
        Set(ByVal value As String)
            mFieldNames = value
        End Set
    End Property
    Public Property ExtraParams() As String
        Get
            Return mExtraParams
        End Get
        Set(ByVal value As String)
            mExtraParams = value
        End Set
    End Property
    Public Property Desc() As String
        Get
            ' Reading Desc stores the fallback. After that, a change to Name or TagName no longer
            ' reaches Desc unless Desc is first reset to "".
            If mDesc = "" Then
                mDesc = Me.Name
            End If
            Return mDesc
        End Get
        Set(ByVal value As String)
            mDesc = value
        End Set
    End Property
    Public Property Name() As String
        Get
            ' With TagName "Parcels" and no Name set, the first read returns "Parcels" and keeps
            ' it. ToXMLNode reads every public property, so serializing also fixes Name, Desc and
            ' FieldNames to their derived values.
            If mName = "" Then
                mName = Me.TagName
            End If
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property TagName() As String
        Get
            Return mTagName
        End Get
        Set(ByVal value As String)
            mTagName = value
        End Set
    End Property
    ''' <summary>
    ''' ToXMLDoc swallows exceptions, so a failure while building gives a partial or empty string
    ''' rather than an error.
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pDoc As New Xml.XmlDocument
        pDoc = Me.ToXMLDoc(pDoc)

        Return pDoc.OuterXml
    End Function
    Public Function ToXMLDoc(Optional ByVal pDoc As Xml.XmlDocument = Nothing) As Xml.XmlDocument
        ' Any exception raised during serialization, including one thrown by a child's ToXMLNode,
        ' ends up here. The document is then returned in whatever state it had reached.
        Try
            If pDoc Is Nothing Then
                pDoc = New Xml.XmlDocument
            End If
            If Not pDoc Is Nothing Then
                ' A Nothing parent makes the element the document root, so a document that already
                ' has a root throws on append, and that exception is swallowed above.
                Me.ToXMLNode(pDoc, Nothing)
            End If
        Catch ex As Exception

        End Try
        Return pDoc
    End Function
    Public Function ToXMLNode(ByVal pDoc As XmlDocument, ByVal pNodeParent As XmlNode) As XmlNode
        ' In level Element class name, Attributes are public properties
        Dim pNodeElement As XmlNode = Nothing
        If pDoc Is Nothing Then
            pDoc = New XmlDocument
        End If

        Dim pXmlElement As XmlElement
        Dim sPropName As String
        Dim pXmlAttribute As XmlAttribute
        Dim pMemberInfo As MemberInfo
        Dim sPropValue As String = ""
        Dim vTmpValue As Object = Nothing

        If Not pDoc Is Nothing Then
            'Copied from ApDomain: In level elment domain class name, properties are XML fields 
            sPropName = Me.GetType.Name
            ' The element is named after the runtime class, which is also the name LoadXMLDoc
            ' searches for. A subclass therefore saves and loads under its own name.
            pXmlElement = pDoc.CreateElement(sPropName)
            pNodeElement = pXmlElement

            ' GetMembers returns only public members, including inherited Hashtable members such
            ' as Count and Keys, so private constants and m-prefixed fields are never written.
            Dim pMemberInfos() As MemberInfo = Me.GetType.GetMembers
            Dim pType As Type = Me.GetType
            For I As Integer = 0 To pMemberInfos.Length - 1
                'Process Properties
                pMemberInfo = pMemberInfos(I)
                sPropName = pMemberInfo.Name
                Dim pMemberTypes As MemberTypes = pMemberInfo.MemberType
                If (pMemberInfo.MemberType = MemberTypes.Property) Or (pMemberInfo.MemberType = MemberTypes.Field) Then
                    Try
                        If pMemberInfo.MemberType = MemberTypes.Property Then
                            ' An indexed property such as Hashtable's Item throws when it is read
                            ' without an index. The catch below swallows that, so the member is
                            ' just left out.
                            vTmpValue = Me.GetType.GetProperty(sPropName).GetValue(Me, Nothing)
                        ElseIf pMemberInfo.MemberType = MemberTypes.Field Then
                            vTmpValue = Me.GetType.GetField(sPropName).GetValue(Me)
                        End If

                        ' An attribute is written only when IsTypeObject returns False, and it
                        ' uses the string placed in sPropValue. Appending an attribute whose name
                        ' is already on the element replaces the earlier one.
                        If ApConfigBasic.IsTypeObject(vTmpValue, sPropValue) = False Then
                            pXmlAttribute = pDoc.CreateAttribute(sPropName)
                            pXmlAttribute.Value = sPropValue
                            pXmlElement.Attributes.Append(pXmlAttribute)
                        End If
                    Catch ex As Exception

                    End Try

                End If
            Next

            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pXmlElement)
            Else
                pDoc.AppendChild(pXmlElement)
            End If

            'Need to saving ApDomain Child Domains
            Dim pParams(1) As Object
            ' Each value gets the document and this element, so its XML nests under this element.
            ' A value with no public ToXMLNode method is left out, and exceptions from Invoke are
            ' not caught in this method.
            For Each pObj In Me.Values
                Dim pMETH As Reflection.MethodInfo
                pMETH = pObj.GetType.GetMethod(_ToXMLNode)
                If pMETH Is Nothing = False Then
                    pParams(0) = pDoc
                    pParams(1) = pXmlElement
                    pMETH.Invoke(pObj, Reflection.BindingFlags.Instance, Nothing, pParams, Nothing)
                End If
            Next
        End If

        Return pNodeElement
    End Function
    Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean
        ' The result is False when an attribute or a found child fails to load or the node is
        ' Nothing. Failures are still swallowed per attribute or child, and a child element of no
        ' known type is skipped.
        Dim bLoadXmlNode As Boolean = True
        Dim strPropName As String = ""
        Dim pXMLAttribute As XmlAttribute
        Dim pPropertyInfo As System.Reflection.PropertyInfo
        Dim pFieldInfo As System.Reflection.FieldInfo
        Dim pType As Type
        Dim pParams(0) As String
        Try
            pType = Me.GetType
            ' Each attribute is matched to a public property first, and to a public field only
            ' when no property has that name.
            For Each pXMLAttribute In pNode.Attributes
                Try
                    Dim strPropertyType As String = ""
                    'Loop through each attribute and try to cast to class
                    pPropertyInfo = Me.GetType.GetProperty(pXMLAttribute.Name)
                    pParams(0) = pXMLAttribute.Value
                    If Not pPropertyInfo Is Nothing Then
                        ' Read-only properties are skipped without marking failure, so attributes
                        ' saved from read-only members are ignored on load.
                        If pPropertyInfo.CanWrite = False Then Continue For
                        Try
                            strPropertyType = pPropertyInfo.PropertyType.Name
                            ' The conversion is chosen by the CLR type name. A type not listed,
                            ' such as an enum, matches no case and is ignored without failing the
                            ' load. CInt, CDbl, CDate and CBool parse using the current culture,
                            ' so "abc" for an Int32 property makes CInt throw and the result
                            ' becomes False.
                            Select Case strPropertyType
                                Case "Object"
                                    ' For an Object-typed property, the raw attribute string is
                                    ' passed through InvokeMember, so the property receives a
                                    ' String.
                                    pType.InvokeMember(pXMLAttribute.Name, Reflection.BindingFlags.SetProperty, Nothing, Me, pParams, Nothing)
                                Case "String"
                                    pPropertyInfo.SetValue(Me, pXMLAttribute.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pPropertyInfo.SetValue(Me, CInt(pXMLAttribute.Value), Nothing)
                                Case "Single"
                                    pPropertyInfo.SetValue(Me, CSng(pXMLAttribute.Value), Nothing)
                                Case "Double", "Decimal"
                                    pPropertyInfo.SetValue(Me, CDbl(pXMLAttribute.Value), Nothing)
                                Case "DateTime"
                                    pPropertyInfo.SetValue(Me, CDate(pXMLAttribute.Value), Nothing)
                                Case "Boolean"
                                    pPropertyInfo.SetValue(Me, CBool(pXMLAttribute.Value), Nothing)
                            End Select
                        Catch ex As Exception
                            bLoadXmlNode = False
                        End Try
                        Continue For
                    End If

                    ' Fields use the same type-name conversion as properties.
                    pFieldInfo = Me.GetType.GetField(pXMLAttribute.Name)
                    If Not pFieldInfo Is Nothing Then
                        Try
                            strPropertyType = pFieldInfo.FieldType.Name
                            Select Case strPropertyType
                                Case "Object"
                                    pType.InvokeMember(pXMLAttribute.Name, Reflection.BindingFlags.SetField, Nothing, Me, pParams, Nothing)
                                Case "String"
                                    pFieldInfo.SetValue(Me, pXMLAttribute.Value)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pFieldInfo.SetValue(Me, CInt(pXMLAttribute.Value))
                                Case "Single"
                                    pFieldInfo.SetValue(Me, CSng(pXMLAttribute.Value))
                                Case "Double", "Decimal"
                                    pFieldInfo.SetValue(Me, CDbl(pXMLAttribute.Value))
                                Case "DateTime"
                                    pFieldInfo.SetValue(Me, CDate(pXMLAttribute.Value))
                                Case "Boolean"
                                    pFieldInfo.SetValue(Me, CBool(pXMLAttribute.Value))
                            End Select
                        Catch ex As Exception
                            bLoadXmlNode = False
                        End Try
                    End If
                Catch ex As Exception
                    bLoadXmlNode = False
                End Try
            Next

            Dim pXMLNode As XmlNode
            Dim pParamObject(0) As Object
            ' Only element children are processed, so text, whitespace and comment nodes are
            ' skipped.
            For Each pXMLNode In pNode.ChildNodes
                If pXMLNode.NodeType = Xml.XmlNodeType.Element Then
                    Dim pXMLNodeType As System.Type
                    Dim pObj As Object
                    Try
                        'Get object from xml node name
                        pXMLNodeType = GetType(ApWebFields).Assembly.GetType(pXMLNode.Name)
                        pObj = Activator.CreateInstance(pXMLNodeType)
                    Catch ex As Exception
                        ' Element names are short class names, so the first lookup usually finds
                        ' no type and CreateInstance throws; this retry qualifies the name with
                        ' the app base namespace. If this also fails, only this child element
                        ' is skipped.
                        Try
                            pObj = Activator.CreateInstance(GetType(ApWebFields).Assembly.GetType(ApConfigBasic.GetAppNameBase & "." & pXMLNode.Name))
                        Catch ex2 As Exception
                            pObj = Nothing
                        End Try
                    End Try

                    Try
                        If pObj Is Nothing = False Then
                            ' The child's own Boolean result is discarded. Only an exception
                            ' escaping the invoked method marks this load as failed.
                            Dim pMETH As Reflection.MethodInfo = pObj.GetType.GetMethod(_LoadXMLNode)
                            If pMETH Is Nothing = False Then
                                pParamObject(0) = pXMLNode
                                pMETH.Invoke(pObj, Reflection.BindingFlags.Instance, Nothing, pParamObject, Nothing)

                                ' If the child type has a TagName property, Name is never
                                ' consulted, even when TagName is empty. For example, an
                                ' ApWebField element whose TagName attribute is "OWNER" is stored
                                ' under "OWNER", and one with an empty TagName is stored under
                                ' "ApWebField".
                                pPropertyInfo = pObj.GetType.GetProperty(_TagName)
                                If pPropertyInfo Is Nothing Then
                                    pPropertyInfo = pObj.GetType.GetProperty(_Name)
                                End If
                                Dim strKey As String = ""
                                If Not pPropertyInfo Is Nothing Then
                                    strKey = CStr(pPropertyInfo.GetValue(pObj, Nothing))
                                End If
                                If strKey = "" Then
                                    strKey = pObj.GetType.Name
                                End If
                                ' Hashtable.Add throws on a duplicate key. The child is then
                                ' dropped and the load returns False, and loading into a non-empty
                                ' table drops entries whose keys already exist.
                                Me.Add(strKey, pObj)
                            End If
                        End If
                    Catch ex As Exception
                        bLoadXmlNode = False
                    End Try

                End If
            Next
        Catch ex As Exception
            bLoadXmlNode = False
        End Try

        Return bLoadXmlNode
    End Function
    Public Function LoadXMLDoc(ByVal pDoc As Xml.XmlDocument) As Boolean
        Dim sTagName As String
        Dim pNode As XmlNode

        sTagName = Me.GetType.Name
        ' The XPath is evaluated from the document, so it matches only a root element with the
        ' class name. Any other root gives Nothing, and LoadXMLNode then returns False.
        pNode = pDoc.SelectSingleNode(sTagName)

        Return Me.LoadXMLNode(pNode)
    End Function
    Public Function LoadXMLFile(ByVal FileName As String) As Boolean
        Dim pXMLDoc As New Xml.XmlDocument
        ' Without a resolver, no external DTDs or entities are fetched. File and parse errors from
        ' Load are not caught and reach the caller.
        pXMLDoc.XmlResolver = Nothing
        pXMLDoc.Load(FileName)

        Return Me.LoadXMLDoc(pXMLDoc)
    End Function
    Public Function LoadXMLString(ByVal strXML As String) As Boolean
        Dim pXMLDoc As Xml.XmlDocument
        ' Any parse or load exception here produces False instead of propagating.
        Try
            pXMLDoc = New XmlDocument
            pXMLDoc.XmlResolver = Nothing
            pXMLDoc.LoadXml(strXML)
            Return Me.LoadXMLDoc(pXMLDoc)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetApWebFieldByOrder(ByVal FieldOrder As Integer) As ApWebField
        Dim sKey As String
        Dim pApWebField As ApWebField = Nothing
        Dim vApWebField As ApWebField

        Try
            ' This is a linear scan in which the first matching FieldOrder wins, and with
            ' duplicates the winner depends on enumeration order. A stored value that is not an
            ' ApWebField fails the cast, and the result is Nothing.
            For Each sKey In Me.Keys
                vApWebField = Me(sKey)
                If FieldOrder = vApWebField.FieldOrder Then
                    pApWebField = vApWebField
                    Exit For
                End If
            Next
        Catch ex As Exception
            pApWebField = Nothing
        End Try
        Return pApWebField
    End Function
    Public Function GetApWebFieldByName(ByVal sName As String) As ApWebField
        Dim sKey As String
        Dim pApWebField As ApWebField = Nothing

        Try
            Dim vApWebField As ApWebField
            ' Only the search text is trimmed, while stored names are uppercased but not trimmed.
            ' So " Parcel_ID " matches "parcel_id" but not "parcel_id ", and a Nothing argument
            ' gives Nothing.
            sName = sName.Trim.ToUpper
            For Each sKey In Me.Keys
                vApWebField = Me(sKey)
                If UCase(vApWebField.Name) = sName Then
                    pApWebField = vApWebField
                    Exit For
                End If
            Next
        Catch ex As Exception
            pApWebField = Nothing
        End Try
        Return pApWebField
    End Function
    Public Function GetApWebFieldByFieldAlias(ByVal sAlias As String) As ApWebField
        Dim sKey As String
        Dim pApWebField As ApWebField = Nothing

        Try
            Dim vApWebField As ApWebField
            ' Uses the same matching rules as GetApWebFieldByName, applied to FieldAlias.
            sAlias = sAlias.Trim.ToUpper
            For Each sKey In Me.Keys
                vApWebField = Me(sKey)
                If UCase(vApWebField.FieldAlias) = sAlias Then
                    pApWebField = vApWebField
                    Exit For
                End If
            Next
        Catch ex As Exception
            pApWebField = Nothing
        End Try
        Return pApWebField
    End Function
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Binary deserialization requires this constructor. It restores the Hashtable contents and
    ''' the fields declared in this class.
    ''' </summary>
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' The loop sees every entry, including those Hashtable wrote for itself, and the
        ' "ApWebFields." prefix keeps these names apart from them.
        For Each pEntry As Runtime.Serialization.SerializationEntry In info
            Select Case pEntry.Name
                Case "ApWebFields.mName"
                    mName = CStr(pEntry.Value)
                Case "ApWebFields.mTagName"
                    mTagName = CStr(pEntry.Value)
                Case "ApWebFields.mDesc"
                    mDesc = CStr(pEntry.Value)
                Case "ApWebFields.mType"
                    mType = CInt(pEntry.Value)
                Case "ApWebFields.mExtraParams"
                    mExtraParams = CStr(pEntry.Value)
                Case "ApWebFields.mFieldNames"
                    mFieldNames = CStr(pEntry.Value)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' These key names must match the Case labels in the deserialization constructor exactly. A new
    ''' field needs both sides updated to survive binary serialization.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ApWebFields.mName", mName)
        info.AddValue("ApWebFields.mTagName", mTagName)
        info.AddValue("ApWebFields.mDesc", mDesc)
        ' mType is stored as Int32, which matches the CInt used when reading it back.
        info.AddValue("ApWebFields.mType", mType)
        info.AddValue("ApWebFields.mExtraParams", mExtraParams)
        info.AddValue("ApWebFields.mFieldNames", mFieldNames)
    End Sub
End Class
