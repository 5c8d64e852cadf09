' Holds UniqueID entries in a Hashtable exposed to COM, and saves and restores the collection as
' XML through reflection. Saving runs ToXMLString, then ToXMLDoc, then ToXMLNode. ToXMLNode writes
' an element named after the runtime type, turns public properties and fields into attributes, and
' asks each stored value to add its own child element. Loading runs LoadXMLFile or LoadXMLString,
' then LoadXMLDoc, then LoadXMLNode. LoadXMLNode sets writable members from the attributes and
' builds one object per child element, keyed by its TagName, FieldName or type name. The lookup
' and "Supported" methods scan the stored values case-insensitively, and most errors only go to
' debug output.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Reflection

''' <summary>
''' The three GUID constants below give this class its COM identity, and Serializable allows binary
''' serialization of the table.
''' </summary>
<Serializable(), ComClass(UniqueIDs.ClassId, UniqueIDs.InterfaceId, UniqueIDs.EventsId)> _
Public Class UniqueIDs
    Inherits Hashtable

#Region "COM GUIDs"
    ''' <summary>
    ''' COM clients bind to these GUIDs, so changing any of them breaks clients that are already
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "b0032d88-0b34-4e66-aa91-667051acd428"
    Public Const InterfaceId As String = "e9f4792f-8040-47de-91d0-f91f66e64b0c"
    Public Const EventsId As String = "ade78a9e-afe0-41bb-b349-269272245d6f"
#End Region


#Region "內部變數"

    ''' <summary>
    ''' Method names looked up on child objects by reflection. The lookup is case-sensitive, so
    ''' child classes must declare exactly LoadXMLNode and ToXMLNode to take part in loading or
    ''' saving.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"

    ''' <summary>
    ''' Property names read from a loaded child to pick its table key. TagName is tried first and
    ''' FieldName second.
    ''' </summary>
    Private Const _Name As String = "FieldName"     'Unique名稱 值為Schema FieldName
    Private Const _TagName As String = "TagName"   'XML Node

#End Region

#Region "XML方法(公用方法)"

    ''' <summary>
    ''' Uidx取得字串化xml資料字串
    ''' </summary>
    ''' <returns>xml資料字串</returns>
    ''' <remarks></remarks>
    Public Function ToXMLString() As String

        ' The new document has no root, so ToXMLDoc makes this collection's element the document
        ' root.
        Dim pDoc As New XmlDocument

        pDoc = ToXMLDoc(pDoc)
        Return pDoc.OuterXml

    End Function

    ''' <summary>
    ''' Uidx取得Xml文件
    ''' </summary>
    ''' <param name="pDoc"></param>
    ''' <returns>Xml文件</returns>
    ''' <remarks></remarks>
    Public Function ToXMLDoc(Optional ByVal pDoc As XmlDocument = Nothing) As XmlDocument
        ' Any exception is only printed, so the caller may get back a document that is partly
        ' built.
        Try

            If pDoc Is Nothing Then
                pDoc = New XmlDocument
            End If

            If Not pDoc Is Nothing Then

                ' With no root in the document, the element becomes the document root. If the
                ' document passed in already has a root, the element is appended under it.
                ToXMLNode(pDoc, pDoc.DocumentElement)
            End If

        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        Return pDoc
    End Function

    ''' <summary>
    ''' Uidx取得Xml節點
    ''' </summary>
    ''' <param name="pDoc"></param>
    ''' <param name="pNodeParent"></param>
    ''' <returns>Xml節點</returns>
    ''' <remarks></remarks>
    Public Function ToXMLNode(ByVal pDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As XmlNode
        Dim pNode As System.Xml.XmlNode = Nothing
        Dim pElement As System.Xml.XmlElement
        Dim sName As String
        Dim pAttr As System.Xml.XmlAttribute
        Dim pMember As System.Reflection.MemberInfo
        Dim sPropertyValue As String = ""
        Dim pValue As Object = Nothing


        ' With no document given, a new one is created. The element is then built for that
        ' document and returned, and nothing else holds on to it.
        If pDoc Is Nothing Then pDoc = New XmlDocument

        If Not pDoc Is Nothing Then

            '建立節點
            sName = Me.GetType.Name
            ' The element is named after the runtime type, for example "UniqueIDs", which is the
            ' root name LoadXMLDoc later looks for.
            pElement = pDoc.CreateElement(sName)
            pNode = pElement

            'Look at each property
            For Each pMember In Me.GetType.GetMembers
                sName = pMember.Name

                If Not (pMember.MemberType = System.Reflection.MemberTypes.Property _
                   Or pMember.MemberType = System.Reflection.MemberTypes.Field) Then
                    Continue For
                End If

                Try
                    If pMember.MemberType = System.Reflection.MemberTypes.Property Then
                        pValue = Me.GetType().GetProperty(sName).GetValue(Me, Nothing)
                    ElseIf pMember.MemberType = System.Reflection.MemberTypes.Field Then
                        pValue = Me.GetType().GetField(sName).GetValue(Me)
                    End If

                    ' An attribute is written only when ApConfigBasic.IsTypeObject returns False,
                    ' and sPropertyValue is used as the attribute text.
                    If Not ApConfigBasic.IsTypeObject(pValue, sPropertyValue) Then
                        pAttr = pDoc.CreateAttribute(sName)
                        pAttr.Value = sPropertyValue
                        pElement.Attributes.Append(pAttr)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try

            Next 'property

            ' With no parent the element becomes the document root. ToXMLDoc passes the existing
            ' root as parent whenever the document already has one.
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pDoc.AppendChild(pNode)
            End If

            'Output 資料
            Dim args(1) As Object

            ' Each stored value receives this document and this element, so its output nests under
            ' this element. Values with no public ToXMLNode method are left out. Invoke is outside
            ' any Try, so an exception from one child stops the loop and reaches the caller.
            For Each pObject As Object In Values
                Dim pMethod = pObject.GetType.GetMethod(_ToXMLNode)
                If Not pMethod Is Nothing Then
                    args(0) = pDoc
                    args(1) = pNode

                    pMethod.Invoke(pObject, BindingFlags.Instance, Nothing, args, Nothing)

                End If
            Next pObject

        End If 'pDoc Is Nothing

        Return pNode
    End Function

    ''' <summary>
    ''' Existing entries are never cleared first, so loading into a filled collection adds to it.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean
        Dim bResult As Boolean = True
        Dim pNodeLayer As XmlNode, pObject As Object
        Dim pObjectAttr As XmlAttribute
        Dim pPropertyInfo As PropertyInfo
        Dim pFieldInfo As FieldInfo
        ' This one-element argument array is reused for InvokeMember when the member is typed
        ' Object, which passes the raw attribute string.
        Dim Types(0) As String
        Dim fType As Type, IDName As String

        Try
            fType = Me.GetType
            'Read attributes
            For Each pObjectAttr In pNode.Attributes
                Try

                    'Is this a property
                    pPropertyInfo = Me.GetType.GetProperty(pObjectAttr.Name)
                    Types(0) = pObjectAttr.Value
                    If Not pPropertyInfo Is Nothing Then
                        ' Read-only properties, such as Hashtable's Count, are skipped and never
                        ' reach the field lookup.
                        If pPropertyInfo.CanWrite = False Then Continue For

                        Try
                            ' The branch is chosen by the CLR type name. Member types not listed
                            ' here are silently left unchanged. CInt rounds half to even, so "2.5"
                            ' sets an integer member to 2.
                            Select Case pPropertyInfo.PropertyType.Name
                                Case "Object" : fType.InvokeMember(pObjectAttr.Name, _
                                            BindingFlags.SetProperty, Nothing, Me, Types)
                                Case "String" : pPropertyInfo.SetValue(Me, pObjectAttr.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64" : pPropertyInfo.SetValue(Me, CInt(pObjectAttr.Value), Nothing)
                                Case "Single" : pPropertyInfo.SetValue(Me, CSng(pObjectAttr.Value), Nothing)
                                Case "Double", "Decimal" : pPropertyInfo.SetValue(Me, CDbl(pObjectAttr.Value), Nothing)
                                Case "DateTime" : pPropertyInfo.SetValue(Me, CDate(pObjectAttr.Value), Nothing)
                                Case "Boolean" : pPropertyInfo.SetValue(Me, CBool(pObjectAttr.Value), Nothing)
                            End Select
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try

                        ' A name that matched a property is never also tried as a field.
                        Continue For
                    End If

                    'Is this a field (public variable)
                    pFieldInfo = Me.GetType.GetField(pObjectAttr.Name)
                    If Not pFieldInfo Is Nothing Then
                        Try
                            Select Case pFieldInfo.FieldType.Name
                                Case "Object" : fType.InvokeMember(pObjectAttr.Name, _
                                            BindingFlags.SetField, Nothing, Me, Types)
                                Case "String" : pFieldInfo.SetValue(Me, pObjectAttr.Value)
                                Case "Int32", "Int16", "Integer", "Int64" : pFieldInfo.SetValue(Me, CInt(pObjectAttr.Value))
                                Case "Single" : pFieldInfo.SetValue(Me, CSng(pObjectAttr.Value))
                                Case "Double", "Decimal" : pFieldInfo.SetValue(Me, CDbl(pObjectAttr.Value))
                                Case "DateTime" : pFieldInfo.SetValue(Me, CDate(pObjectAttr.Value))
                                Case "Boolean" : pFieldInfo.SetValue(Me, CBool(pObjectAttr.Value))
                            End Select
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                        End Try
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString())
                End Try

            Next pObjectAttr


            'Read each of the child objects
            Dim Parameters(0) As Object

            ' The element name of each child is used as the name of the type to create.
            For Each pNodeLayer In pNode.ChildNodes
                Try
                    pObject = System.Activator.CreateInstance(System.Type.GetType(pNodeLayer.Name))
                Catch ex As Exception
                    ' Type.GetType returns Nothing for a bare name, so CreateInstance throws and
                    ' this retries with the assembly base name as namespace. If this second lookup
                    ' also fails, this child node is skipped and the remaining ones are loaded.
                    Try
                        ' The assembly base name comes from the file name, so "Lib.Ext.dll" turns
                        ' a child element "UniqueID" into the type name "Lib.UniqueID".
                        pObject = System.Activator.CreateInstance(System.Type.GetType(getAppNameBase() & "." & pNodeLayer.Name))
                    Catch ex2 As Exception
                        Debug.Print(ex2.ToString)
                        pObject = Nothing
                    End Try
                End Try

                Try
                    If Not pObject Is Nothing Then

                        ' A created object with no public LoadXMLNode method is dropped and is not
                        ' added to the table.
                        Dim pMethod = pObject.GetType.GetMethod(_LoadXMLNode)
                        If Not pMethod Is Nothing Then
                            Parameters(0) = pNodeLayer
                            pMethod.Invoke(pObject, BindingFlags.Instance, Nothing, Parameters, Nothing)

                            'Get the key from the property
                            pPropertyInfo = pObject.GetType.GetProperty(_TagName)
                            If pPropertyInfo Is Nothing Then
                                pPropertyInfo = pObject.GetType.GetProperty(_Name)
                            End If
                            IDName = ""
                            If Not pPropertyInfo Is Nothing Then
                                ' GetValue returns Object, which is converted to String here. A
                                ' Nothing value compares equal to "" on the next line, so it also
                                ' falls back to the type name.
                                IDName = pPropertyInfo.GetValue(pObject, Nothing)
                            End If

                            If IDName = "" Then IDName = pObject.GetType.Name

                            'Add the object to the parent collection
                            Me.Add(IDName, pObject)
                        End If 'Not pMethod Is Nothing

                    End If 'pObject Is Nothing

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try

            Next pNodeLayer

        Catch ex As Exception
            Debug.Print(ex.ToString())
            ' False is returned only when the whole pass fails. For example, a Nothing pNode
            ' throws at pNode.Attributes.
            bResult = False
        End Try

        ' Failures while reading individual attributes or children only reach debug output.
        Return bResult
    End Function

    ''' <summary>
    ''' Uidx取得Xml Node.
    ''' </summary>
    ''' <param name="pDoc"></param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function LoadXMLDoc(ByVal pDoc As XmlDocument) As Boolean
        'Ensure that you have a valid node
        Dim pNode As XmlNode
        ' SelectSingleNode with a bare name is evaluated from the document node, so it matches
        ' only a root element with exactly this type's name.
        Dim sName As String = Me.GetType.Name

        ' If the root element is not named after this type, pNode is Nothing. LoadXMLNode then
        ' fails inside its outer Try and returns False with nothing loaded.
        pNode = pDoc.SelectSingleNode(sName)

        Return LoadXMLNode(pNode)

    End Function

    ''' <summary>
    ''' Uidx設定xml檔案的檔(全路徑).
    ''' </summary>
    ''' <param name="FileName">xml檔案的檔(全路徑)</param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function LoadXMLFile(ByVal FileName As String) As Boolean
        Dim pDoc As New XmlDocument

        ' Errors from Load, such as a missing file or malformed XML, reach the caller instead of
        ' returning False as LoadXMLString does.
        pDoc.Load(FileName)
        Return LoadXMLDoc(pDoc)

    End Function


    ''' <summary>
    ''' Uidx設定xml字串.
    ''' </summary>
    ''' <param name="strXML">xml字串</param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function LoadXMLString(ByVal strXML As String) As Boolean
        Try
            Dim pDoc As New XmlDocument
            ' A parse error from LoadXml is caught below and returned as False.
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
    ''' Hashtable implements ISerializable, so this constructor is what binary deserialization calls
    ''' to rebuild the table.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Function getAppName() As String
        Dim AppName As String
        ' Location is the file of the assembly that contains this class, which need not be the
        ' host executable.
        AppName = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Keeps the text after the last backslash, so "...\Lib.Ext.dll" gives "Lib.Ext.dll". With
        ' no backslash, InStrRev returns 0 and the whole string is kept.
        AppName = Microsoft.VisualBasic.Right(AppName, Len(AppName) - InStrRev(AppName, "\"))
        Return AppName
    End Function

    Public Function getAppNameBase() As String
        Dim str As String = getAppName()
        Try
            ' The check is "> 0" rather than ">= 0", so a name that starts with a dot is kept
            ' whole. "Lib.Ext.dll" becomes "Lib".
            If str.IndexOf(".") > 0 Then
                str = str.Substring(0, str.IndexOf("."))
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        getAppNameBase = str
    End Function

    ''' <summary>
    ''' Uidx根據field名稱取得上下文屬性.
    ''' </summary>
    ''' <param name="sFieldName">field名稱</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUniqueIDByFieldName(ByVal sFieldName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String, pTmpUniqueID As UniqueID

        Try
            ' Only the argument is trimmed, and stored values are only uppercased. So "  objectid
            ' " matches a FieldName of "ObjectID", but a stored value with spaces never matches.
            sFieldName = sFieldName.Trim.ToUpper
            For Each sKey In Keys
                ' A stored value that is not a UniqueID fails this cast. The Catch then ends the
                ' whole search and returns Nothing, as it also does for a Nothing argument.
                pTmpUniqueID = Me.Item(sKey)
                If UCase(pTmpUniqueID.FieldName) = sFieldName Then
                    pUniqueID = pTmpUniqueID
                    Exit For
                End If
            Next sKey
        Catch ex As Exception
            pUniqueID = Nothing
        End Try
        Return pUniqueID

    End Function

    ''' <summary>
    ''' Uidx根據Uniquename的名稱取得上下文屬性.
    ''' </summary>
    ''' <param name="sName">UniqueName的名稱</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUniqueIDByName(ByVal sName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String, pTmpUniqueID As UniqueID

        Try
            ' Matching follows the same trim and uppercase rule as the field-name search, applied
            ' to Name instead.
            sName = sName.Trim.ToUpper
            For Each sKey In Keys
                pTmpUniqueID = Me.Item(sKey)
                If UCase(pTmpUniqueID.Name) = sName Then
                    pUniqueID = pTmpUniqueID
                    Exit For
                End If
            Next sKey
        Catch ex As Exception
            pUniqueID = Nothing
        End Try
        Return pUniqueID

    End Function

    ''' <summary>
    ''' Uidx根據taname名稱取得上下文屬性.
    ''' </summary>
    ''' <param name="sIDName">taname名稱</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUniqueIDByIDName(ByVal sIDName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String, pTmpUniqueID As UniqueID


        Try
            ' Matching follows the same trim and uppercase rule, applied to IDName.
            sIDName = sIDName.Trim.ToUpper
            For Each sKey In Keys
                pTmpUniqueID = Me.Item(sKey)
                If UCase(pTmpUniqueID.IDName) = sIDName Then
                    pUniqueID = pTmpUniqueID
                    Exit For
                End If
            Next sKey
        Catch ex As Exception
            pUniqueID = Nothing
        End Try
        Return pUniqueID

    End Function

    ''' <summary>
    ''' Uidx取得上下文資料數.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCount() As Integer
        Return Me.Count
    End Function

    ''' <summary>
    ''' Uidx取得Unique名稱字串陣列
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNames() As String()
        ' The array is sized from Count, and an empty table gives a zero-length array. Entries
        ' that fail the cast leave Nothing slots at the end, because n advances only on success.
        ' For example, three entries with one non-UniqueID fill two slots and leave the last one
        ' Nothing.
        Dim sResult(GetCount() - 1) As String

        Dim n As Integer = 0
        Try
            For Each aDic As DictionaryEntry In Me
                Try
                    Dim pUidF As UniqueID
                    pUidF = CType(aDic.Value, UniqueID)
                    sResult(n) = pUidF.Name
                    n = n + 1
                Catch ex As Exception
                End Try

            Next aDic
        Catch ex As Exception
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Uidx取得Unique欄位名稱字串陣列(FieldName Property)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFieldNames() As String()
        ' Filled the same way as GetNames, but with FieldName values.
        Dim sResult(GetCount() - 1) As String

        Dim n As Integer = 0
        Try
            For Each aDic As DictionaryEntry In Me
                Try
                    Dim pUidF As UniqueID
                    pUidF = CType(aDic.Value, UniqueID)
                    sResult(n) = pUidF.FieldName
                    n = n + 1
                Catch ex As Exception
                End Try

            Next aDic
        Catch ex As Exception
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Uidx取得Unique編號名稱字串陣列
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIDNames() As String()
        ' Filled the same way as GetNames, but with IDName values.
        Dim sResult(GetCount() - 1) As String

        Dim n As Integer = 0
        Try
            For Each aDic As DictionaryEntry In Me
                Try
                    Dim pUidF As UniqueID
                    pUidF = CType(aDic.Value, UniqueID)
                    sResult(n) = pUidF.IDName
                    n = n + 1
                Catch ex As Exception
                End Try

            Next aDic
        Catch ex As Exception
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' UidxIDName是否支援.
    ''' </summary>
    ''' <param name="IDName">IDName</param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function IDNameSupported(ByVal IDName As String) As Boolean
        Dim bSupported As Boolean = False

        Try
            ' The argument is uppercased but, unlike GetUniqueIDByIDName, not trimmed. A
            ' non-UniqueID value or a Nothing IDName met during the scan throws, and the result is
            ' False even if a later entry would match.
            IDName = IDName.ToUpper
            For Each pObject As UniqueID In Values
                If pObject.IDName.ToUpper = IDName Then
                    bSupported = True
                    Exit For
                End If
            Next pObject
        Catch ex As Exception
            bSupported = False
        End Try

        Return bSupported
    End Function

    ''' <summary>
    ''' Uidx名稱是否支援.
    ''' </summary>
    ''' <param name="Name">Name</param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function NameSupported(ByVal Name As String) As Boolean
        Dim bSupported As Boolean = False

        Try
            ' Follows the same rules as IDNameSupported, compared against Name.
            Name = Name.ToUpper
            For Each pObject As UniqueID In Values
                If pObject.Name.ToUpper = Name Then
                    bSupported = True
                    Exit For
                End If
            Next pObject
        Catch ex As Exception
            bSupported = False
        End Try

        Return bSupported
    End Function

    ''' <summary>
    ''' Uidx欄位名是否支援.
    ''' </summary>
    ''' <param name="FieldName">FieldName</param>
    ''' <returns>成功傳回true;失敗傳回false.</returns>
    ''' <remarks></remarks>
    Public Function FieldNameSupported(ByVal FieldName As String) As Boolean
        Dim bSupported As Boolean = False

        Try
            ' Follows the same rules as IDNameSupported, compared against FieldName.
            FieldName = FieldName.ToUpper
            For Each pObject As UniqueID In Values
                If pObject.FieldName.ToUpper = FieldName Then
                    bSupported = True
                    Exit For
                End If
            Next pObject
        Catch ex As Exception
            bSupported = False
        End Try

        Return bSupported
    End Function

#Region "Overrides"
    ''' <summary>
    ''' Hides Hashtable.Add with a String key. A duplicate or Nothing key throws inside MyBase.Add,
    ''' the error is discarded, and the existing entry stays.
    ''' </summary>
    Public Overloads Sub Add(ByVal Key As String, ByVal Value As Object)
        Try
            MyBase.Add(Key, Value)

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
