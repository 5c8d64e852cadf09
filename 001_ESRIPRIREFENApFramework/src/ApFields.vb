' Keeps named ApField definitions in a string-keyed dictionary, writes them to XML and reads them
' back, and builds ArcObjects field sets from them. Saving creates one element named after the
' runtime type, writes member values as attributes, then calls ToXMLNode on every entry so each
' entry's element nests under it. Loading first sets writable members from attributes, then
' rebuilds entries from child elements and keys each by its TagName, its Name or its type name.
' The lookups compare Name, Name2, AliasName, TagName or Desc without regard to case, and return
' either the first hit or a new collection keyed "0", "1" and so on. Column indexes come from
' UpdateFieldsIndex or GetValues, which must run before row values are read.
Imports System
Imports System.Xml

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

Imports System.Reflection

Namespace ESRI.PRIREFEN.ApFramework

    ''' <summary>
    ''' Defines a dictionary of ApField classes. 
    ''' </summary>
    <ComClass(ApFields.ClassId, ApFields.InterfaceId, ApFields.EventsId), _
ProgId("ESRI.PRIREFEN.ApFramework.ApFields")> _
    Public Class ApFields
        Inherits Dictionary(Of String, ApField)

        ''' <summary>
        ''' COM identities used by the ComClass attribute; changing them gives COM callers a
        ''' different registration.
        ''' </summary>
        Public Const ClassId As String = "5a212e56-eabb-4961-bdeb-c0adc29821a0"
        Public Const InterfaceId As String = "2161ae33-2f5f-4d91-9f47-9209c76e04e9"
        Public Const EventsId As String = "1e48909e-d783-4a91-9a45-132e0a1ab683"

        Private mCLSName As String = ""
        ''' <summary>
        ''' Returns the runtime type name, so a subclass reports its own name rather than ApFields.
        ''' The value is cached in mCLSName on the first read.
        ''' </summary>
        Public ReadOnly Property CLSName() As String
            Get
                If mCLSName = "" Then
                    mCLSName = Me.GetType.Name
                End If
                Return mCLSName
            End Get
        End Property

#Region "'Methods'"

#Region "'Load & Save XML'"

#Region "'Save to XML'"
        ''' <summary>
        ''' Convert the object to an xml string 
        ''' </summary> 
        Public Function ToXMLString() As String
            ' The document starts empty, so the element built by ToXMLNode becomes the root, and
            ' OuterXml holds the whole collection with its entries.
            Dim pXmlDoc As New XmlDocument
            pXmlDoc = ToXMLDoc(pXmlDoc)
            Return pXmlDoc.OuterXml
        End Function

        ''' <summary>
        ''' Exceptions from ToXMLNode are swallowed, so the returned document may hold a partial
        ''' element or none. If the document passed in already has a root element, the root append
        ''' throws and nothing is added.
        ''' </summary>
        Public Function ToXMLDoc(Optional ByVal pDoc As XmlDocument = Nothing) As XmlDocument
            Dim pXmlNode As XmlNode = Nothing

            Try
                If pDoc Is Nothing Then
                    pDoc = New XmlDocument
                End If
                If pDoc IsNot Nothing Then
                    ' pXmlNode is still Nothing at this point, so the new element goes straight
                    ' onto the document as its root.
                    pXmlNode = Me.ToXMLNode(pDoc, pXmlNode)
                End If
            Catch ex As System.Exception

            End Try
            Return pDoc
        End Function

        ''' <summary>
        ''' ToXMLSaveTypeIn is a bit mask. Bit 1 writes properties and bit 2 writes fields, so the
        ''' default 7 writes both. The same mask is passed on to every entry.
        ''' </summary>
        Public Function ToXMLNode(ByVal pDoc As XmlDocument, _
                   ByVal pNodeParent As XmlNode, _
                   Optional ByVal ToXMLSaveTypeIn As Integer = 7) _
                   As XmlNode
            Dim pXmlNode As XmlNode = Nothing
            Dim pXmlElement As XmlElement
            Dim pXmlAttribute As XmlAttribute
            Dim sTagName As String
            Dim pMemberInfo As MemberInfo
            Dim pPropertyInfo As PropertyInfo
            Dim pFieldInfo As FieldInfo
            Dim sTypeName As String = ""
            Dim v As Object = Nothing
            Dim bSave As Boolean

            If pDoc Is Nothing Then
                pDoc = New XmlDocument
            End If

            If pDoc IsNot Nothing Then
                sTagName = Me.GetType.Name
                ' The tag is the runtime type name, which LoadXMLDoc later looks up on the root.
                pXmlElement = pDoc.CreateElement(sTagName)
                pXmlNode = pXmlElement

                '1) Save properties, fields
                For Each pMemberInfo In Me.GetType.GetMembers
                    sTagName = pMemberInfo.Name

                    If pMemberInfo.MemberType = MemberTypes.Property Or pMemberInfo.MemberType = MemberTypes.Field Then
                        'Get the Property/Field value
                        bSave = False
                        ' A getter that needs index arguments, such as the dictionary's Item,
                        ' throws on GetValue. The empty Catch then skips that member.
                        Try
                            If pMemberInfo.MemberType = MemberTypes.Property Then
                                If (ToXMLSaveTypeIn And 1) = 1 Then
                                    pPropertyInfo = Me.GetType.GetProperty(sTagName)
                                    v = pPropertyInfo.GetValue(Me, Nothing)
                                    bSave = True
                                End If
                            Else
                                If ((ToXMLSaveTypeIn And 2) = 2) Then
                                    pFieldInfo = Me.GetType.GetField(sTagName)
                                    v = pFieldInfo.GetValue(Me)
                                    bSave = True
                                End If
                            End If

                            ' An attribute is written only when IsTypeObject returns False and a
                            ' value was read for this member. It is named after the member and
                            ' holds sTypeName as its text.
                            If ApConfigBasic.IsTypeObject(v, sTypeName) = False Then
                                If bSave Then
                                    pXmlAttribute = pDoc.CreateAttribute(sTagName)
                                    pXmlAttribute.Value = sTypeName

                                    pXmlElement.Attributes.Append(pXmlAttribute)
                                End If
                            End If
                        Catch ex As System.Exception

                        End Try


                    End If
                Next

                ' The element is attached before the entries are saved, so each entry's ToXMLNode
                ' receives it as parent. An XmlDocument takes one root only, so with no parent and
                ' an existing root this append throws.
                If Not pNodeParent Is Nothing Then
                    pNodeParent.AppendChild(pXmlNode)
                Else
                    pDoc.AppendChild(pXmlNode)
                End If

                '2) Save SubObjects
                Dim pMethodInfo As MethodInfo
                ' The three slots match ToXMLNode's parameters: document, parent node and mask.
                Dim oParams(2) As Object
                Dim v2 As Object

                For Each v2 In Me.Values
                    ' The method is looked up by name on each entry's runtime type. An entry
                    ' without a public ToXMLNode method is left out of the XML without notice.
                    pMethodInfo = v2.GetType.GetMethod(SaveMethodNodeName)
                    If Not pMethodInfo Is Nothing Then
                        oParams(0) = pDoc
                        oParams(1) = pXmlNode
                        oParams(2) = ToXMLSaveTypeIn
                        pMethodInfo.Invoke(v2, BindingFlags.Instance, Nothing, oParams, Nothing)
                    End If
                Next

            End If

            Return pXmlNode

        End Function
#End Region


#Region "'Load from XML'"
        ''' <summary>
        ''' These method names are resolved through reflection. Renaming LoadXMLNode or ToXMLNode on
        ''' ApField breaks loading or saving without any compile error.
        ''' </summary>
        Private Const LoadMethodNodeName As String = "LoadXMLNode"
        Private Const SaveMethodNodeName As String = "ToXMLNode"

        ''' <summary>
        ''' Property names read from each loaded entry to choose its dictionary key, TagName first.
        ''' </summary>
        Private Const NamePropety As String = "Name"
        Private Const TagNamePropety As String = "TagName"

        Private Const CLSNameAttribute As String = "CLSName"

        Dim mExtraParams As String
        ''' <summary>
        ''' As a public writable String property, ExtraParams is restored on load from an attribute
        ''' of the same name.
        ''' </summary>
        Public Property ExtraParams() As String
            Get
                Return mExtraParams
            End Get
            Set(ByVal value As String)
                mExtraParams = value
            End Set
        End Property

        '1) Load Attributes first
        '2) Load Nodes
        Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean
            Dim bSuccess As Boolean = True
            Dim pAttribute As XmlAttribute
            Dim pPropertyInfo As PropertyInfo
            Dim pFieldInfo As FieldInfo
            Dim pSubNode As XmlNode
            Dim pSubObj As Object
            Dim sTagName As String
            Dim aVal(0) As String
            Dim oType As Type


            Try
                oType = Me.GetType
                'Load Attributes
                For Each pAttribute In pNode.Attributes
                    Try
                        pPropertyInfo = Me.GetType.GetProperty(pAttribute.Name)
                        aVal(0) = pAttribute.Value

                        If Not (pPropertyInfo Is Nothing) Then
                            ' A read-only property such as CLSName is skipped, so its saved
                            ' attribute has no effect on load.
                            If Not pPropertyInfo.CanWrite Then
                                GoTo SkipSetProperty
                            End If

                            Try
                                ' Dispatch is on the short type name, and values go through VB
                                ' conversions that follow the current culture. An Int64 value
                                ' outside the Int32 range overflows in CInt and is dropped by the
                                ' Catch. Types not listed, such as enums, are left unchanged.
                                Select Case pPropertyInfo.PropertyType.Name
                                    ' An Object-typed property receives the raw attribute string
                                    ' through InvokeMember, with aVal as the argument array.
                                    Case "Object" : oType.InvokeMember(pAttribute.Name, BindingFlags.SetProperty, Nothing, Me, aVal)
                                    Case "String" : pPropertyInfo.SetValue(Me, pAttribute.Value, Nothing)
                                    Case "Int32", "Int16", "Integer", "Int64" : pPropertyInfo.SetValue(Me, CInt(pAttribute.Value), Nothing)
                                    Case "Single" : pPropertyInfo.SetValue(Me, CSng(pAttribute.Value), Nothing)
                                    Case "Double", "Decimal" : pPropertyInfo.SetValue(Me, CDbl(pAttribute.Value), Nothing)
                                    Case "DateTime" : pPropertyInfo.SetValue(Me, CDate(pAttribute.Value), Nothing)
                                    Case "Boolean" : pPropertyInfo.SetValue(Me, CBool(pAttribute.Value), Nothing)
                                End Select
                            Catch ex As System.Exception

                            End Try

SkipSetProperty:
                        Else
                            ' Fields follow the same type dispatch as properties. Only an
                            ' attribute with no matching property reaches this branch.
                            pFieldInfo = Me.GetType.GetField(pAttribute.Name)
                            If Not (pFieldInfo Is Nothing) Then
                                Try
                                    Select Case pFieldInfo.FieldType.Name
                                        Case "Object" : oType.InvokeMember(pAttribute.Name, BindingFlags.SetField, Nothing, Me, aVal)
                                        Case "String" : pFieldInfo.SetValue(Me, pAttribute.Value)
                                        Case "Int32", "Int16", "Integer", "Int64" : pFieldInfo.SetValue(Me, CInt(pAttribute.Value))
                                        Case "Single" : pFieldInfo.SetValue(Me, CSng(pAttribute.Value))
                                        Case "Double", "Decimal" : pFieldInfo.SetValue(Me, CDbl(pAttribute.Value))
                                        Case "DateTime" : pFieldInfo.SetValue(Me, CDate(pAttribute.Value))
                                        Case "Boolean" : pFieldInfo.SetValue(Me, CBool(pAttribute.Value))
                                    End Select
                                Catch ex As System.Exception

                                End Try

                            End If
                        End If

                    Catch ex As System.Exception

                    End Try

                Next

                Dim aParam(0) As Object
                Dim pSubType As Type
                For Each pSubNode In pNode.ChildNodes
                    Try
                        ' The element name is tried as a type name. An unqualified name is
                        ' searched only in the calling assembly and the core library.
                        pSubType = System.Type.GetType(pSubNode.Name)
                    Catch ex As System.Exception
                        pSubType = Nothing
                    End Try
                    If pSubType Is Nothing Then
                        ' This is the fallback lookup with the application's base namespace in
                        ' front. For a base of N, an element named ApField is looked up as
                        ' N.ApField.
                        pSubType = System.Type.GetType(ApConfigBasic.GetAppNameBase & "." & pSubNode.Name)
                    End If

                    ' Only ApField and its subclasses are loaded. Text nodes, comments and
                    ' unrelated child elements are passed over.
                    If pSubType Is Nothing OrElse Not GetType(ApField).IsAssignableFrom(pSubType) Then
                        Continue For
                    End If

                    ' A public parameterless constructor is required. This call sits outside the
                    ' inner Try, so a throwing constructor ends the whole load through the outer
                    ' Catch, and entries already added stay.
                    pSubObj = System.Activator.CreateInstance(pSubType)

                    Try
                        If pSubObj Is Nothing Then
                            Continue For
                        End If

                        Dim pMI As MethodInfo
                        ' The entry loads itself from its own element before its key is read, so
                        ' the key reflects the loaded TagName or Name.
                        pMI = pSubObj.GetType.GetMethod(LoadMethodNodeName)

                        If Not (pMI Is Nothing) Then
                            aParam(0) = pSubNode
                            pMI.Invoke(pSubObj, BindingFlags.Instance, Nothing, aParam, Nothing)

                            ' The key is chosen in this order: TagName if the type has that
                            ' property, otherwise Name. An empty or Nothing value falls back to
                            ' the type name. For example, <ApField TagName="ID" Name="FID"/> is
                            ' stored under "ID".
                            pPropertyInfo = pSubObj.GetType.GetProperty(TagNamePropety)

                            If pPropertyInfo Is Nothing Then
                                pPropertyInfo = pSubObj.GetType.GetProperty(NamePropety)
                            End If

                            sTagName = ""
                            If Not pPropertyInfo Is Nothing Then
                                sTagName = pPropertyInfo.GetValue(pSubObj, Nothing)
                            End If

                            If sTagName = "" Then
                                sTagName = pSubObj.GetType.Name
                            End If

                            ' Dictionary.Add throws on a key that is already present, and the
                            ' inner Catch drops that entry. The collection is not cleared before
                            ' loading, so new entries join existing ones, and on a duplicate key
                            ' the first one kept wins.
                            MyBase.Add(sTagName, pSubObj)

                        End If
                    Catch ex As System.Exception

                    End Try
                Next

            Catch ex As System.Exception
                bSuccess = False
            End Try

            ' The result is False when pNode is Nothing or another failure ends the load; failures
            ' of single values or entries show only as missing values or entries.
            Return bSuccess

        End Function

        Public Function LoadXMLDoc(ByVal pDoc As XmlDocument) As Boolean
            Dim sName As String
            Dim pNode As XmlNode

            sName = Me.GetType.Name
            ' The root element must carry this class's type name. Otherwise pNode is Nothing and
            ' LoadXMLNode returns False with nothing loaded.
            pNode = pDoc.SelectSingleNode(sName)
            ' LoadXMLDoc expects a document built by ToXMLDoc or ToXMLString, whose root is named
            ' after the same runtime type.
            Return LoadXMLNode(pNode)

        End Function

        Public Function LoadXMLFile(ByVal FileName As String) As Boolean
            Dim pDoc As New Xml.XmlDocument
            ' With no resolver, the parser does not fetch external DTDs or entities. Errors from
            ' Load, such as a missing file or malformed XML, are not caught here and reach the
            ' caller.
            pDoc.XmlResolver = Nothing
            pDoc.Load(FileName)
            Return LoadXMLDoc(pDoc)
        End Function

        Public Function LoadXMLString(ByVal strXML As String) As Boolean
            Dim pDoc As XmlDocument

            ' Parse errors and a Nothing string are turned into False instead of propagating.
            Try
                pDoc = New XmlDocument
                pDoc.XmlResolver = Nothing
                pDoc.LoadXml(strXML)
                Return LoadXMLDoc(pDoc)
            Catch ex As System.Exception
                Return False
            End Try

        End Function
#End Region

#End Region

#End Region

        ''' <summary>
        ''' Returns 0 on success. It returns 1 when Dictionary.Add throws, for example on a
        ''' duplicate key or a Nothing key; the error is logged and any existing entry is kept.
        ''' </summary>
        Public Overloads Function Add(ByRef pApField As ApField, ByVal sKey As String) As Integer
            Try
                MyBase.Add(sKey, pApField)
            Catch ex As Exception
                ApConfigBasic.write2Log("ApFields.Add,-324 " & ex.Message, False)
                Return 1
            End Try
            Return 0
        End Function

        Overloads Sub Add(ByVal oApField As ApField, ByVal Key As String, ByVal bOverwrite As Boolean)
            ' For an existing key, the entry is replaced only when bOverwrite is True and oApField
            ' is not Nothing; otherwise the old entry stays and the caller is not told. A new key
            ' is added even when oApField is Nothing.
            If Me.ContainsKey(Key) Then
                If bOverwrite And oApField IsNot Nothing Then
                    Me.Remove(Key)
                    MyBase.Add(Key, oApField)
                Else
                    Exit Sub
                End If
            Else
                MyBase.Add(Key, oApField)
            End If
        End Sub

        Function Clone() As ApFields
            Dim pApFields As New ApFields
            For Each pApField As ApField In Me.Values
                ' The clone is keyed by each field's Name rather than its original key. When two
                ' fields share a Name, the second is logged by Add and left out, so the clone can
                ' have fewer entries.
                Dim p As ApField = pApField.Clone
                pApFields.Add(p, p.Name)
            Next
            Return pApFields
        End Function

        'Get first field with field.Name2=Name2 -- resource name
        Function GetApFieldByName2(ByVal sName2 As String) As ApField
            Dim pApField As ApField = Nothing
            Dim pApField2 As ApField
            Try
                ' Both sides are upper-cased, so the match ignores case. The first hit in
                ' dictionary enumeration order is returned. The result is Nothing when nothing
                ' matches or when sName2 is Nothing, because ToUpper throws and the Catch returns
                ' the empty result.
                sName2 = sName2.ToUpper
                For Each pApField2 In Me.Values
                    If UCase(pApField2.Name2) = sName2 Then
                        pApField = pApField2
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApField
        End Function

        'Get first field with field.Name=Name -- resource name
        Function GetApFieldByName(ByVal sName As String) As ApField
            Dim pApField As ApField = Nothing
            Dim pApField2 As ApField
            Try
                ' Uses the same first-match, case-insensitive rule as GetApFieldByName2, applied
                ' to Name.
                sName = sName.ToUpper
                For Each pApField2 In Me.Values
                    If UCase(pApField2.Name) = sName Then
                        pApField = pApField2
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApField
        End Function

        'Get all fields with field.Name=Name -- resource name
        Function GetApFieldsByName(ByVal sName As String) As ApFields
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim i As Integer = 0
            pApFields = New ApFields
            Try
                For Each pApField In Me.Values
                    If UCase(pApField.Name) = UCase(sName) Then
                        ' The Integer counter converts to the String key. For example, if the
                        ' second and third entries are named Area, the result holds them under "0"
                        ' and "1" in enumeration order.
                        pApFields.Add(pApField, i)
                        i += 1
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApFields
        End Function

        'Get first field with field.AliasName=sAliasName -- resource name
        Function GetApFieldByAliasName(ByVal sAliasName As String) As ApField
            Dim pApField As ApField = Nothing
            Dim pApField2 As ApField
            Try
                ' Uses the same first-match rule, applied to AliasName; a Nothing argument yields
                ' Nothing.
                sAliasName = sAliasName.ToUpper
                For Each pApField2 In Me.Values
                    If UCase(pApField2.AliasName) = sAliasName Then
                        pApField = pApField2
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApField
        End Function

        'Get all fields with field.AliasName=sAliasName -- resource name
        Function GetApFieldsByAliasName(ByVal sAliasName As String) As ApFields
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim i As Integer = 0
            pApFields = New ApFields
            Try
                For Each pApField In Me.Values
                    If UCase(pApField.AliasName) = UCase(sAliasName) Then
                        ' Keys in the result are "0", "1" and so on, in the order of the matches.
                        pApFields.Add(pApField, i)
                        i += 1
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApFields
        End Function

        'Get all fields with field.TagName=sTagName -- resource name
        Function GetApFieldsByTagName(ByVal sTagName As String) As ApFields
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim i As Integer = 0
            pApFields = New ApFields
            Try
                For Each pApField In Me.Values
                    If UCase(pApField.TagName) = UCase(sTagName) Then
                        ' Keys are the match order, not the TagName, so several entries with the
                        ' same TagName can sit side by side.
                        pApFields.Add(pApField, i)
                        i += 1
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApFields
        End Function

        'Get first field with field.TagName=sTagName -- resource name
        Function GetApFieldByTagName(ByVal sTagName As String) As ApField
            Dim pApField As ApField = Nothing
            Dim pApField2 As ApField
            Try
                ' Returns the first entry whose TagName matches without regard to case.
                sTagName = sTagName.ToUpper
                For Each pApField2 In Me.Values
                    If UCase(pApField2.TagName) = sTagName Then
                        pApField = pApField2
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApField
        End Function

        'Get ApFields by Desc
        Function GetApFieldsByDesc(ByVal sDesc As String) As ApFields
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim i As Integer = 0
            pApFields = New ApFields
            Try
                For Each pApField In Me.Values
                    If UCase(pApField.Desc) = UCase(sDesc) Then
                        ' Keys in the result follow the match order, "0" upward.
                        pApFields.Add(pApField, i)
                        i += 1
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApFields
        End Function

        'Get ApField by Desc
        Function GetApFieldByDesc(ByVal sDesc As String) As ApField
            Dim pApField As ApField = Nothing
            Dim pApField2 As ApField
            Try
                ' Returns the first entry whose Desc matches without regard to case, or Nothing.
                sDesc = sDesc.ToUpper
                For Each pApField2 In Me.Values
                    If UCase(pApField2.Desc) = sDesc Then
                        pApField = pApField2
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return pApField
        End Function

        'Get TagNames
        Function GetTagNames() As List(Of String)
            Dim aListRep As New List(Of String)
            Dim pApField As ApField
            Try
                ' Gives one item per entry in enumeration order, keeping duplicates and Nothing
                ' values. The list lines up by position with GetNames, GetDescs and GetAliasNames.
                For Each pApField In Me.Values
                    aListRep.Add(pApField.TagName)
                Next
            Catch ex As Exception
            End Try
            Return aListRep
        End Function

        'Get Names
        Function GetNames() As List(Of String)
            Dim aListRep As New List(Of String)
            Dim pApField As ApField
            Try
                For Each pApField In Me.Values
                    aListRep.Add(pApField.Name)
                Next
            Catch ex As Exception
            End Try
            Return aListRep
        End Function

        'Get Descs
        Function GetDescs() As List(Of String)
            Dim aListRep As New List(Of String)
            Dim pApField As ApField
            Try
                For Each pApField In Me.Values
                    aListRep.Add(pApField.Desc)
                Next
            Catch ex As Exception
            End Try
            Return aListRep
        End Function

        'Get AliasNames
        Function GetAliasNames() As List(Of String)
            Dim aListRep As New List(Of String)
            Dim pApField As ApField
            Try
                For Each pApField In Me.Values
                    aListRep.Add(pApField.AliasName)
                Next
            Catch ex As Exception
            End Try
            Return aListRep
        End Function

        ' Names part 004 uses.
        ''' <summary>Adds the field keyed by its TagName.</summary>
        Public Overloads Function Add(ByRef pApField As ApField) As Integer
            ' Goes through the keyed Add, so a duplicate TagName is logged and returns 1. A
            ' Nothing field throws when TagName is read, and that error is not caught.
            Return Me.Add(pApField, pApField.TagName)
        End Function
        ''' <summary>A string field named TagName, looked for and added where missing.</summary>
        Overloads Function Create(ByVal TagName As String) As ApField
            ' Each shorter Create overload fills in one more default and calls the next one. The
            ' defaults are String type, Name and Desc from TagName, width 50, no decimals, alias
            ' from Name, and AllowNull 1. The new field is returned only; it is not put into this
            ' collection.
            Return Create(TagName, ApField.ApFieldMustExist.E_CheckOrCreate)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist) As ApField
            Return Create(TagName, MustExist, esriFieldType.esriFieldTypeString, TagName)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType) As ApField
            Return Create(TagName, MustExist, FieldType, TagName)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String) As ApField
            Return Create(TagName, MustExist, FieldType, Name, TagName)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String, _
                                  ByVal Desc As String) As ApField
            Return Create(TagName, MustExist, FieldType, Name, Desc, 50)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String, _
                                  ByVal Desc As String, _
                                  ByVal FieldWidth As Integer) As ApField
            Return Create(TagName, MustExist, FieldType, Name, Desc, FieldWidth, 0)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String, _
                                  ByVal Desc As String, _
                                  ByVal FieldWidth As Integer, _
                                  ByVal Decimals As Integer) As ApField
            Return Create(TagName, MustExist, FieldType, Name, Desc, FieldWidth, Decimals, Name)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String, _
                                  ByVal Desc As String, _
                                  ByVal FieldWidth As Integer, _
                                  ByVal Decimals As Integer, _
                                  ByVal AliasName As String) As ApField
            Return Create(TagName, MustExist, FieldType, Name, Desc, FieldWidth, Decimals, AliasName, 1)
        End Function

        Overloads Function Create(ByVal TagName As String, _
                                  ByVal MustExist As ApField.ApFieldMustExist, _
                                  ByVal FieldType As esriFieldType, _
                                  ByVal Name As String, _
                                  ByVal Desc As String, _
                                  ByVal FieldWidth As Short, _
                                  ByVal Decimals As Short, _
                                  ByVal Alias_Renamed As String, _
                                  ByVal AllowNull As Short) As ApField
            ' Width and decimals are Short here, so an Integer width above 32767 from the other
            ' overloads fails on conversion. An empty Desc, alias or Name falls back to TagName.
            ' For example, Create("ID", m, t, "", "") yields Name, Desc and AliasName all equal to
            ' "ID", because the alias passed on is the empty Name.
            Dim pApField As New ApField
            With pApField
                .TagName = TagName
                .Desc = IIf(Desc = "", TagName, Desc)
                .AliasName = IIf(Alias_Renamed = "", TagName, Alias_Renamed)
                .Name = IIf(Name = "", TagName, Name)
                .MustExist = MustExist
                .FieldWidth = FieldWidth
                .Decimals = Decimals
                .FieldType = FieldType
                .AllowNull = AllowNull
            End With
            Return pApField
        End Function

        Function toString_Renamed() As String
            toString_Renamed = ""
            ' Joins each entry's text with CRLF. With Resume Next, an entry whose text raises an
            ' error adds nothing, and the loop goes on.
            On Error Resume Next
            Dim i As Short = 0
            Dim pApField As ApField
            For Each pApField In Me.Values
                If i = 0 Then
                    toString_Renamed = pApField.toString_Renamed("")
                Else
                    toString_Renamed = toString_Renamed & vbCrLf & pApField.toString_Renamed("")
                End If
                i = i + 1
            Next
        End Function

        ''' <summary>
        ''' Resolves each field's column index in the given table and returns how many were found.
        ''' The result is 0 for a Nothing table.
        ''' </summary>
        Function UpdateFieldsIndex(ByVal pTable As ITable) As Short
            Dim pField As ApField
            Dim iField As Short

            Try
                If Not pTable Is Nothing Then
                    For Each pField In Me.Values
                        Try
                            ' Lookup order is FindField by Name, then alias by Name, then
                            ' FindField by AliasName, then alias by AliasName. FindField gives -1
                            ' when nothing is found, so an unmatched field ends with a negative
                            ' index.
                            pField.index = pTable.Fields.FindField(pField.Name)
                            If pField.index < 0 Then
                                pField.index = pTable.Fields.FindFieldByAliasName(pField.Name)
                            End If
                            If pField.index < 0 Then
                                pField.index = pTable.Fields.FindField(pField.AliasName)
                            End If
                            If pField.index < 0 Then
                                pField.index = pTable.Fields.FindFieldByAliasName(pField.AliasName)
                            End If
                            If pField.index >= 0 Then
                                iField += 1
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            Catch ex As Exception
                ApConfigBasic.write2Log("UpdateFieldsIndex,-613 " & ex.Message)
            End Try
            Return iField
        End Function

        ''' <summary>
        ''' Resolves an index only for fields whose index is still negative. Indexes set earlier, by
        ''' UpdateFieldsIndex or by another row, are reused, so rows must share one field layout.
        ''' Returns the number of values read.
        ''' </summary>
        Function GetValues(ByVal pRow As IRow) As Short
            On Error Resume Next
            GetValues = 0
            If Not pRow Is Nothing Then
                Dim pField As ApField
                For Each pField In Me.Values
                    If pField.index < 0 Then
                        pField.index = pRow.Fields.FindField(pField.Name)
                        If pField.index < 0 Then
                            pField.index = pRow.Fields.FindFieldByAliasName(pField.Name)
                        End If
                        If pField.index < 0 Then
                            pField.index = pRow.Fields.FindField(pField.AliasName)
                        End If
                        If pField.index < 0 Then
                            pField.index = pRow.Fields.FindFieldByAliasName(pField.AliasName)
                        End If
                    End If
                    If pField.index >= 0 Then
                        ' Concatenating with an empty string stores the cell as text in Value.
                        pField.Value = "" & pRow.Value(pField.index)
                        If pField.index >= 0 Then GetValues += 1
                    End If
                Next
            End If
        End Function

        Function ToIFields(Optional ByVal pWorkspace As IWorkspace = Nothing) As IFields
            Dim pField As ApField
            Dim pFields As IFields = Nothing
            Dim pEdits As IFieldsEdit
            Dim pEdit As IFieldEdit
            Dim pWorkspaceDataSet As IWorkspaceDomains = Nothing
            Dim pDomain As IDomain = Nothing

            Try
                ' An empty collection gives Nothing rather than an empty field set.
                If Me.Count <= 0 Then Return Nothing
                If Not pWorkspace Is Nothing Then
                    ' A file-system workspace gets no domain lookup. Other workspaces are taken as
                    ' IWorkspaceDomains so that fields can carry their named domain.
                    If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                        pWorkspaceDataSet = pWorkspace
                    Else
                        pWorkspaceDataSet = Nothing
                    End If
                Else
                    pWorkspaceDataSet = Nothing
                End If

                pEdits = New Fields
                ' pFields refers to the same object before the loop, so an exception partway
                ' through returns the fields added up to that point.
                pFields = pEdits
                With pEdits
                    For Each pField In Me.Values
                        If pField.DomainName <> "" Then
                            If pWorkspaceDataSet IsNot Nothing Then
                                pDomain = pWorkspaceDataSet.DomainByName(pField.DomainName)
                            Else
                                pDomain = Nothing
                            End If
                        Else
                            pDomain = Nothing
                        End If
                        pEdit = New Field
                        With pEdit
                            ' An empty AliasName falls back to Name.
                            .AliasName = IIf(pField.AliasName = "", pField.Name, pField.AliasName)
                            .Name = pField.Name
                            .Type = pField.FieldType
                            If pField.DomainName <> "" Then
                                If Not pDomain Is Nothing Then
                                    pEdit.Domain = pDomain
                                End If
                            End If
                            ' For Single or Double, a width of 0 or less gives Precision 8, Scale
                            ' comes from Decimals, and Length is 8 or 4. For example, a Double
                            ' with width 0 and 2 decimals gives precision 8, scale 2 and length 8.
                            ' Short and long integer fields keep the settings of a new Field.
                            ' Other types take their width as Length, or 8 when the width is 0 or
                            ' less.
                            Select Case pField.FieldType
                                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                                    .Precision = IIf(pField.FieldWidth <= 0, 8, pField.FieldWidth)
                                    .Scale = IIf(pField.Decimals > 0, pField.Decimals, 0)
                                    If pField.FieldType = esriFieldType.esriFieldTypeDouble Then
                                        .Length = 8
                                    Else
                                        .Length = 4
                                    End If
                                Case esriFieldType.esriFieldTypeSmallInteger
                                Case esriFieldType.esriFieldTypeInteger
                                Case Else
                                    .Length = IIf(pField.FieldWidth <= 0, 8, pField.FieldWidth)
                            End Select
                        End With
                        .AddField(pEdit)
                    Next
                End With
            Catch ex As Exception
            End Try
            Return pFields
        End Function

        Function FieldCount() As Integer
            ' Gives the same value as Count, for callers that use a method.
            Return Me.Count
        End Function

    End Class

End Namespace
