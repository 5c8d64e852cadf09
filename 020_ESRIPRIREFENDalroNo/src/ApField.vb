' Holds the settings of one geodatabase field (name, alias, tag, type, width, decimals, null and
' existence flags, domain and two parameter strings) as a COM-visible class that can write itself
' to XML and read itself back by reflection. ToXMLNode turns each public property or field into an
' attribute, or into a nested child element when ApConfigBasic.IsTypeObject reports an object that
' has its own ToXMLNode. LoadXMLNode reverses this: it sets writable members from attributes and
' rebuilds child objects by type name. ExtraParams is parsed into a Hashtable on every call, while
' AdditionalParams is parsed into a dCollection cached in mdParams. Several getters fill a blank
' value from another name field and keep it, so the order of reads and writes matters.
Imports System.Xml
Imports System.Reflection
Imports ESRI.ArcGIS.Geodatabase
<ComClass(ApField.ClassId, ApField.InterfaceId, ApField.EventsId), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.DalroNo.ApField")> _
Public Class ApField
    Implements ICloneable
#Region "XML"
    ''' <summary>
    ''' Method names looked up by reflection on nested objects; they must match the public method
    ''' names exactly.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"
    Private mExtraParams As String
    Private Const _CLSNAME As String = "CLSName"
    Private mCLSName As String = ""
    ''' <summary>
    ''' Resolved once from the runtime type, so a derived class reports its own name; LoadXMLNode
    ''' uses this name to choose the parent property that receives a rebuilt child object.
    ''' </summary>
    Public ReadOnly Property CLSName() As String
        Get
            If mCLSName = "" Then
                mCLSName = Me.GetType.Name
            End If
            Return mCLSName
        End Get
    End Property
    ''' <summary>
    ''' Separate from AdditionalParams; only GetExtraParam, GetExtraParams and GetExtraParamsVals
    ''' parse it.
    ''' </summary>
    Public Property ExtraParams As String
        Get
            Return mExtraParams
        End Get
        Set(ByVal value As String)
            mExtraParams = value
        End Set
    End Property
    ''' <summary>
    ''' Serialises into a new document with this object as its root element and returns the markup;
    ''' if the element cannot be built, the document stays empty and the result is an empty string.
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pDoc2 As New XmlDocument
        pDoc2 = ToXMLDoc(pDoc2)
        Return pDoc2.OuterXml
    End Function
    ''' <summary>
    ''' Builds into the given document, or into a new one when none is passed. The element is
    ''' appended at document level, so a document that already has a root element gets nothing
    ''' added: XmlDocument rejects a second root, and ToXMLNode swallows that error.
    ''' </summary>
    Public Function ToXMLDoc(Optional pDoc As System.Xml.XmlDocument = Nothing) As XmlDocument
        Dim tick0 As Long
        tick0 = DateTime.Now.Ticks
        Try
            If (pDoc Is Nothing) Then
                pDoc = New System.Xml.XmlDocument
            End If
            If (Not pDoc Is Nothing) Then
                ToXMLNode(pDoc, Nothing)
            End If
        Catch ex As System.Exception
        End Try
        Return pDoc
    End Function
    Public Function ToXMLNode(ByRef pXMLDoc As XmlDocument, pNodeParent As XmlNode) As XmlNode
        Dim pNode As XmlNode
        Try
            Dim pNewNode As XmlElement
            ' The element is named after the runtime type, not the "ApField" name used by the
            ' XMLNode property; LoadXMLNode relies on this name to recreate a child object.
            pNewNode = pXMLDoc.CreateElement(Me.GetType().Name)
            Dim sGDBCnn As String = ""
            Dim oGDBcnn As Object = Nothing
            Try
                Dim pMembers As System.Reflection.MemberInfo()
                Dim pMember As System.Reflection.MemberInfo
                ' GetMembers with no flags returns public members only, both instance and shared;
                ' public constants such as ClassId are shared fields and so reach the same check,
                ' while private backing fields are never written.
                pMembers = Me.GetType.GetMembers
                Dim strMemberName As String
                Dim mType As MemberTypes
                For Each pMember In pMembers
                    strMemberName = pMember.Name
                    mType = pMember.MemberType
                    If pMember.MemberType = Reflection.MemberTypes.Property Or pMember.MemberType = Reflection.MemberTypes.Field Then
                        sGDBCnn = ""
                        oGDBcnn = Nothing
                        ' Each member is read in its own Try so one failure drops only that
                        ' member; the indexed XMLNode property cannot be read with no arguments
                        ' and is therefore never written.
                        Try
                            If pMember.MemberType = MemberTypes.Property Then
                                oGDBcnn = Me.GetType().GetProperty(strMemberName).GetValue(Me, Nothing)
                            ElseIf pMember.MemberType = MemberTypes.Field Then
                                oGDBcnn = Me.GetType().GetField(strMemberName).GetValue(Me)
                            End If
                            ' When IsTypeObject returns False, the text left in sGDBCnn becomes
                            ' the attribute value; when it returns True, the value is treated as a
                            ' nested object.
                            If Not ApConfigBasic.IsTypeObject(oGDBcnn, sGDBCnn) Then
                                Dim pAttr As XmlAttribute
                                pAttr = pXMLDoc.CreateAttribute(strMemberName)
                                pAttr.Value = sGDBCnn
                                pNewNode.Attributes.Append(pAttr)
                            Else
                                If Not oGDBcnn Is Nothing Then
                                    Dim args(1) As Object
                                    Dim pNodeParentX As XmlNode = pNewNode
                                    Dim pDocX As XmlDocument = pXMLDoc
                                    Dim oMi As MethodInfo
                                    ' A nested object is written only if its type has a public
                                    ' ToXMLNode; the current element is passed as its parent, so
                                    ' its element ends up as a child of this one.
                                    oMi = oGDBcnn.GetType.GetMethod(_ToXMLNode)
                                    If Not oMi Is Nothing Then
                                        args(0) = pDocX
                                        args(1) = pNodeParentX
                                        oMi.Invoke(oGDBcnn, Reflection.BindingFlags.Instance, Nothing, args, Nothing)
                                    End If
                                End If
                            End If
                        Catch ex1 As Exception
                        End Try
                    End If
                Next
            Catch ex2 As Exception
            End Try
            pNode = pNewNode
            ' With no parent, the element becomes the document root; this is the path ToXMLDoc
            ' takes.
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pXMLDoc.AppendChild(pNode)
            End If
        Catch ex As Exception
            pNode = Nothing
        End Try
        Return pNode
    End Function
    ''' <summary>
    ''' Returns False only when the outer block fails, for example when pNode is Nothing; errors on
    ''' single attributes or children are swallowed and True is still returned.
    ''' </summary>
    Public Function LoadXMLNode(pNode As XmlNode) As Boolean
        Dim pAttribute As XmlAttribute
        Dim pProp As PropertyInfo
        Dim ptype As Type
        ' args is shared by the property, field and child-object steps; each step writes args(0)
        ' before it is used.
        Dim args(0) As Object
        Dim indexes(0) As Integer
        Dim pField As FieldInfo
        Try
            ptype = Me.GetType
            For Each pAttribute In pNode.Attributes
                Try
                    pProp = Me.GetType.GetProperty(pAttribute.Name)
                    args(0) = pAttribute.Value
                    If (Not pProp Is Nothing) Then
                        ' Read-only members such as CLSName are skipped, so an attribute written
                        ' from them is ignored on load.
                        If Not pProp.CanWrite() Then Continue For
                        Try
                            ' Dispatch is on the CLR type name; an enum such as esriFieldType is
                            ' parsed from its saved number or name. Any other type not listed
                            ' matches no case and the member keeps its value. A failed conversion
                            ' is swallowed for that attribute only.
                            Select Case pProp.PropertyType.Name
                                Case "Object" : ptype.InvokeMember(pAttribute.Name, BindingFlags.SetProperty, Nothing, Me, args, Nothing)
                                Case "String" : pProp.SetValue(Me, pAttribute.Value, Nothing)
                                ' Worked example: attribute FieldWidth="12" is read by CInt as 12,
                                ' and ChangeType turns it into a Short to fit the property; text
                                ' outside the Int32 range makes CInt throw and the property keeps
                                ' its value.
                                Case "Int32", "Int16", "Integer", "Int64" : pProp.SetValue(Me, Convert.ChangeType(CInt(pAttribute.Value), pProp.PropertyType), Nothing)
                                Case "Single" : pProp.SetValue(Me, CSng(pAttribute.Value), Nothing)
                                Case "Double", "Decimal" : pProp.SetValue(Me, CDbl(pAttribute.Value), Nothing)
                                Case "DateTime" : pProp.SetValue(Me, CDate(pAttribute.Value), Nothing)
                                Case "Boolean" : pProp.SetValue(Me, CBool(pAttribute.Value), Nothing)
                                Case Else : If pProp.PropertyType.IsEnum Then pProp.SetValue(Me, [Enum].Parse(pProp.PropertyType, pAttribute.Value), Nothing)
                            End Select
                        Catch ex1 As Exception
                        End Try
                    Else
                        ' Attributes matching no property are tried as public fields such as index
                        ' and Value; unlike the property path, there is no enum case here and
                        ' integers are stored as Integer without conversion to the field type.
                        pField = Me.GetType.GetField(pAttribute.Name)
                        If Not pField Is Nothing Then
                            Try
                                Select Case pField.FieldType.Name
                                    Case "Object" : ptype.InvokeMember(pAttribute.Name, BindingFlags.SetField, Nothing, Me, args, Nothing)
                                    Case "String" : pField.SetValue(Me, pAttribute.Value)
                                    Case "Int32", "Int16", "Integer", "Int64" : pField.SetValue(Me, CInt(pAttribute.Value))
                                    Case "Single" : pField.SetValue(Me, CSng(pAttribute.Value))
                                    Case "Double", "Decimal" : pField.SetValue(Me, CDbl(pAttribute.Value))
                                    Case "DateTime" : pField.SetValue(Me, CDate(pAttribute.Value))
                                    Case "Boolean" : pField.SetValue(Me, CBool(pAttribute.Value))
                                End Select
                            Catch ex2 As Exception
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If pNode.HasChildNodes Then
                Dim pNodeKid As XmlNode
                For Each pNodeKid In pNode.ChildNodes
                    Dim pObjKid As Object
                    Try
                        ' Type.GetType with a bare type name, as ToXMLNode writes it, finds
                        ' nothing unless the type has no namespace, which makes CreateInstance
                        ' throw; the retry below prefixes the name from
                        ' ApConfigBasic.GetAppNameBase. Text and whitespace nodes fail both tries.
                        pObjKid = System.Activator.CreateInstance(Type.GetType(pNodeKid.Name))
                    Catch ex As Exception
                        ' If this retry also fails, this child is skipped and later children
                        ' are still read.
                        Try
                            pObjKid = System.Activator.CreateInstance(Type.GetType(ApConfigBasic.GetAppNameBase() & "." & pNodeKid.Name))
                        Catch ex2 As Exception
                            pObjKid = Nothing
                        End Try
                    End Try
                    If Not pObjKid Is Nothing Then
                        Dim sub1 As MethodInfo
                        sub1 = pObjKid.GetType.GetMethod(_LoadXMLNode)
                        If Not sub1 Is Nothing Then
                            args(0) = pNodeKid
                            sub1.Invoke(pObjKid, Reflection.BindingFlags.Instance, Nothing, args, Nothing)
                            Dim pClsNamePrprop As PropertyInfo
                            ' The child is assigned to the property named by its CLSName, which
                            ' defaults to its type name; a child whose type name matches no
                            ' property of this object is built and then dropped.
                            pClsNamePrprop = pObjKid.GetType.GetProperty(_CLSNAME)
                            If Not pClsNamePrprop Is Nothing Then
                                Dim ClsName As String
                                ClsName = CStr(pClsNamePrprop.GetValue(pObjKid, Nothing))
                                pProp = Me.GetType.GetProperty(ClsName)
                                If Not pProp Is Nothing Then
                                    args(0) = pObjKid
                                    ptype.InvokeMember(ClsName, BindingFlags.SetProperty, Nothing, Me, args, Nothing)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex1 As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one key with the default separators; a missing key yields Nothing from the
    ''' Hashtable, which CStr turns into an empty string. Keys match case-sensitively, with any
    ''' surrounding spaces kept.
    ''' </summary>
    Public Function GetExtraParam(sKey As String) As String
        Try
            Return CStr(Me.GetExtraParams(";", "=").Item(sKey))
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Parses ExtraParams anew on every call. Worked example: "w=10; h=20;w=5;x" gives w -&gt; "10"
    ''' and " h" -&gt; "20". The space stays in the key; the second w is dropped because
    ''' Hashtable.Add throws on a duplicate and the error is ignored; x is skipped because it does
    ''' not split into exactly two parts.
    ''' </summary>
    Public Function GetExtraParams(Optional ParamSep As String = ";", Optional KeyValSep As String = "=") As Hashtable
        Dim tick0 As Long
        tick0 = DateTime.Now.Ticks
        Dim pHashTable As New Hashtable
        Dim ssplitEq() As String
        Dim sKey As String
        Dim sVal As String
        Try
            ' Blank separators fall back to the defaults; a Nothing separator throws on Trim, and
            ' the method then returns an empty table.
            If ParamSep.Trim() = "" Then ParamSep = ";"
            If KeyValSep.Trim() = "" Then KeyValSep = "="
            Dim ssplit() As String = Me.GetExtraParamsVals(ParamSep)

            If Not ssplit Is Nothing Then
                For Each str As String In ssplit
                    ssplitEq = str.Split(KeyValSep)
                    If ssplitEq.Length = 2 Then
                        sKey = ssplitEq(0)
                        sVal = ssplitEq(1)
                        Try
                            pHashTable.Add(sKey, sVal)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return pHashTable
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty array when ExtraParams is unset or only spaces, which
    ''' GetExtraParams checks for.
    ''' </summary>
    Public Function GetExtraParamsVals(Optional sSep As String = ";") As String()
        Dim str As String
        Dim ssplit() As String = Nothing
        Try
            str = Me.ExtraParams
            If Trim(str) = "" Then Return Nothing
            If (sSep = "") Then sSep = ";"
            ssplit = str.Split(sSep)
            Return ssplit
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' These three GUIDs are the COM identities named in the ComClass attribute; changing any of
    ''' them gives COM clients a different class or interface.
    ''' </summary>
    Public Const ClassId As String = "49c0db31-dd26-43ff-bd00-6e288d126029"
    Public Const InterfaceId As String = "c90fbda7-47af-4936-9801-17227d76bdb7"
    Public Const EventsId As String = "7ebe49a9-6354-428e-8205-5e525f102c56"

    ''' <summary>
    ''' Values for the MustExist setting; MustExist itself is stored as Short, so these are assigned
    ''' by number and any other Short value is accepted too.
    ''' </summary>
    Public Enum ApFieldMustExist
        E_NOT = 0
        E_Yes = 1
        E_Check = 2
        E_CheckOrCreate = 3
    End Enum
    Private sName As String
    Private sAlias As String
    Private sDesc As String
    Private sTagName As String
    ''' <summary>
    ''' Holds the esriFieldType exposed by FieldType, kept as a Short.
    ''' </summary>
    Private iType As Short
    Private intFieldWidth As Short
    Private intDecimals As Short
    Private iMustExist As Short
    Private bRequired As Boolean
    Private iAllowNull As Short


    Private sDomainName As String
    ' Variables for the XMLNode
    Private oXMLNode As XmlNode

    ''' <summary>
    ''' index and Value are public fields, so ToXMLNode writes them and LoadXMLNode reads them back
    ''' through the field path; index starts at -1.
    ''' </summary>
    Public index As Integer
    Public Value As String
    Private bFieldExist As Boolean

    ' Added 07/15/2008 to support extra parameters defined in the config file
    Private mAdditionalParams As String
    ''' <summary>
    ''' Cache filled by GetAdditionalParams; it is not cleared when AdditionalParams changes.
    ''' </summary>
    Private mdParams As dCollection
    Private mParamSep As String
    Private mKeyValueSep As String

    ' Properties
    Public Property AllowNull() As Short
        Get
            Return iAllowNull
        End Get
        Set(ByVal value As Short)
            iAllowNull = value
        End Set
    End Property

    Public Property Required() As Boolean
        Get
            Return bRequired
        End Get
        Set(ByVal value As Boolean)
            bRequired = value
        End Set
    End Property

    ''' <summary>
    ''' A blank name takes the tag name and keeps it: after Name is read with sName empty and
    ''' sTagName "ROAD", a later change to TagName does not change Name.
    ''' </summary>
    Public Property Name() As String
        Get
            If sName = "" Then
                sName = sTagName
            End If
            Return sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to sName, then to sTagName, and keeps the result. Worked example: with sName "A",
    ''' reading AliasName stores "A"; setting Name to "B" afterwards still leaves AliasName at "A".
    ''' </summary>
    Public Property AliasName() As String
        Get
            On Error Resume Next
            If sAlias = "" Then
                sAlias = sName
            End If
            If sAlias = "" Then
                sAlias = sTagName
            End If
            Return sAlias
        End Get
        Set(ByVal value As String)
            sAlias = value
        End Set
    End Property

    ''' <summary>
    ''' The enum is kept in a Short field, relying on implicit conversion in both directions.
    ''' </summary>
    Public Property FieldType() As esriFieldType
        Get
            Return iType
        End Get
        Set(ByVal value As esriFieldType)
            iType = value
        End Set
    End Property

    Public Property FieldWidth() As Short
        Get
            Return intFieldWidth
        End Get
        Set(ByVal value As Short)
            intFieldWidth = value
        End Set
    End Property

    Public Property Decimals() As Short
        Get
            Return intDecimals
        End Get
        Set(ByVal value As Short)
            intDecimals = value
        End Set
    End Property

    Public Property MustExist() As Short
        Get
            Return iMustExist
        End Get
        Set(ByVal value As Short)
            iMustExist = value
        End Set
    End Property

    ''' <summary>
    ''' Uses Trim, unlike Name, so a tag of only spaces is also replaced; Name and TagName each fill
    ''' from the other, and when both are blank both stay blank.
    ''' </summary>
    Public Property TagName() As String
        Get
            On Error Resume Next
            If Trim(sTagName) = "" Then
                sTagName = sName
            End If
            Return sTagName
        End Get
        Set(ByVal value As String)
            sTagName = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back through the Name property, so a field with only a tag gets that tag as its
    ''' description, and the value is kept.
    ''' </summary>
    Public Property Desc() As String
        Get
            On Error Resume Next
            If Trim(sDesc) = "" Then
                sDesc = Name
            End If
            Return sDesc
        End Get
        Set(ByVal value As String)
            sDesc = value
        End Set
    End Property

    ''' <summary>
    ''' The node is built from pDoc on first read and kept; later reads return it even when another
    ''' document is passed. UpdateNode returns the element as it is, so no attributes are added
    ''' here.
    ''' </summary>
    Public Property XMLNode(ByVal pDoc As XmlDocument) As XmlNode
        Get
            Try
                If oXMLNode Is Nothing Then
                    Dim pElem As XmlElement = pDoc.CreateElement("ApField")
                    oXMLNode = pElem
                    oXMLNode = UpdateNode()
                End If
            Catch ex As Exception
            End Try
            Return oXMLNode
        End Get
        Set(ByVal value As XmlNode)
            oXMLNode = value
        End Set
    End Property

    Public Property FieldExist() As Boolean
        Get
            Return bFieldExist
        End Get
        Set(ByVal value As Boolean)
            bFieldExist = value
        End Set
    End Property

    Public Property DomainName() As String
        Get
            Return sDomainName
        End Get
        Set(ByVal value As String)
            sDomainName = value
        End Set
    End Property

    Public Property AdditionalParams() As String
        Get
            Return mAdditionalParams
        End Get
        Set(ByVal value As String)
            mAdditionalParams = value
        End Set
    End Property

    ''' <summary>
    ''' ParamSep and KeyValueSep hold separators set by callers; GetAdditionalParams and
    ''' GetExtraParams take their separators from their own arguments instead.
    ''' </summary>
    Public Property ParamSep() As String
        Get
            Return mParamSep
        End Get
        Set(ByVal value As String)
            mParamSep = value
        End Set
    End Property

    Public Property KeyValueSep() As String
        Get
            Return mKeyValueSep
        End Get
        Set(ByVal value As String)
            mKeyValueSep = value
        End Set
    End Property

    ''' <summary>
    ''' Dumps the raw backing fields, so fallback values from Name, AliasName, TagName and Desc
    ''' appear only if a getter has already stored them; ExtraParams is not included and the last
    ''' line has no trailing line break.
    ''' </summary>
    Public Function toString_Renamed(Optional ByRef LeadingSpaces As String = "") As String
        Dim sResult As String = ""
        Try
            sResult = LeadingSpaces & "TagName=" & sTagName & vbCrLf
            sResult = sResult & LeadingSpaces & "Name=" & sName & vbCrLf
            sResult = sResult & LeadingSpaces & "AliasName=" & sAlias & vbCrLf
            sResult = sResult & LeadingSpaces & "Desc=" & sDesc & vbCrLf
            sResult = sResult & LeadingSpaces & "Type=" & CStr(iType) & vbCrLf
            sResult = sResult & LeadingSpaces & "Width=" & CStr(intFieldWidth) & vbCrLf
            sResult = sResult & LeadingSpaces & "Decimals=" & CStr(intDecimals) & vbCrLf
            sResult = sResult & LeadingSpaces & "MustExist=" & CStr(iMustExist) & vbCrLf
            sResult = sResult & LeadingSpaces & "Domain=" & sDomainName & vbCrLf
            sResult = sResult & LeadingSpaces & "Required=" & CStr(bRequired) & vbCrLf
            sResult = sResult & LeadingSpaces & "FieldExist=" & CStr(bFieldExist) & vbCrLf
            sResult = sResult & LeadingSpaces & "Index=" & CStr(index) & vbCrLf
            sResult = sResult & LeadingSpaces & "AllowNull=" & CStr(iAllowNull) & vbCrLf
            sResult = sResult & LeadingSpaces & "Value=" & Value & vbCrLf
            sResult = sResult & LeadingSpaces & "AdditionalParams=" & AdditionalParams
        Catch ex As Exception
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Returns the cached node cast to XmlElement without changing it.
    ''' </summary>
    Public Function UpdateNode() As XmlNode
        Dim pElem As XmlElement = CType(oXMLNode, XmlElement)
        Try
        Catch ex As Exception
        End Try
        Return pElem
    End Function

    ''' <summary>
    ''' Sets an existing attribute in place and creates it otherwise; a failure is logged with the
    ''' method name and reported as False.
    ''' </summary>
    Private Function UpdateAttribute(ByRef pHostingNode As XmlNode, ByRef AttributeName As String, ByRef AttributeValue As String) As Boolean
        Dim pAttr As XmlNode
        Dim bOk As Boolean = True
        Try
            pAttr = pHostingNode.Attributes.GetNamedItem(AttributeName)
            If pAttr Is Nothing Then
                CType(pHostingNode, XmlElement).SetAttribute(AttributeName, AttributeValue)
            Else
                pAttr.Value = AttributeValue
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("UpdateAttribute,-667 " & ex.Message)
            bOk = False
        End Try
        Return bOk
    End Function

    ' Class Events
    Private Sub Class_Initialize_Renamed()
        ' Defaults applied by New: AllowNull 1, Required True, index -1, and ";" and "=" as
        ' separators.
        bFieldExist = False
        iAllowNull = 1
        sDomainName = ""
        Required = True
        index = -1
        mParamSep = ";"
        mKeyValueSep = "="
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Parses sParams, or AdditionalParams when sParams is blank, into mdParams, and returns the
    ''' cached collection on later calls unless bRecalculate is True; a call with different sParams
    ''' and no bRecalculate still returns the first result. Because the arguments are ByRef, a blank
    ''' sParams or separator passed in a variable is overwritten with the value used.
    ''' </summary>
    Public Function GetAdditionalParams(Optional ByRef sParams As String = "", Optional ByRef ParameterSep As String = ";", Optional ByRef KeyValueSep As String = "=", Optional ByRef bRecalculate As Boolean = False) As dCollection
        ' Any failing statement, such as an Add the collection rejects, is skipped and the loop
        ' goes on with the remaining pairs.
        On Error Resume Next
        If mdParams Is Nothing Or bRecalculate Then
            mdParams = New dCollection
            If sParams = "" Then
                sParams = Me.AdditionalParams
            End If
            If Trim(sParams) <> "" Then
                If ParameterSep = "" Then ParameterSep = ";"
                If KeyValueSep = "" Then KeyValueSep = "="
                ' ToCharArray makes every character of the separator a split point: with
                ' ParameterSep ";," the text "a=1,b=2;c=3" gives three pairs.
                Dim sparams1() As String = sParams.Split(ParameterSep.ToCharArray)
                If Not sparams1 Is Nothing AndAlso sparams1.Length > 0 Then
                    Dim iEnd As Int16
                    iEnd = sparams1.Length
                    Dim i As Int16
                    Dim sKeyValue As String
                    Dim ssplit() As String
                    For i = 0 To iEnd - 1
                        sKeyValue = sparams1(i)
                        If Trim(sKeyValue) <> "" Then
                            ssplit = sKeyValue.Split(KeyValueSep.ToCharArray)
                            If Not ssplit Is Nothing Then
                                If ssplit.Length = 2 Then
                                    ' Worked example: "w=10" splits into "w" and "10" and is added
                                    ' with the value "10" passed first and the key "w" second; "x"
                                    ' and "a=b=c" are skipped because they do not give exactly two
                                    ' parts.
                                    mdParams.Add(ssplit(1), ssplit(0))
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return mdParams
    End Function

    Private Sub Class_Terminate_Renamed()

    End Sub

#Region "ICLoneable"
    ' Official cloning functions.
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Copies through the public getters, so fallback values become explicit values in the
        ' clone and are also stored in this object as a side effect. The mdParams cache and the
        ' cached XML node are not copied, so the clone parses AdditionalParams again on first use.
        Return New ApField With {.AliasName = Me.AliasName, _
                                 .AdditionalParams = Me.AdditionalParams, _
                                 .ExtraParams = Me.ExtraParams, _
                                 .AllowNull = Me.AllowNull, _
                                 .bFieldExist = bFieldExist, _
                                 .Decimals = Me.Decimals, _
                                 .Desc = Me.Desc, _
                                 .DomainName = Me.DomainName, _
                                 .FieldExist = Me.FieldExist, _
                                 .FieldType = Me.FieldType, _
                                 .FieldWidth = Me.FieldWidth, _
                                 .index = Me.index, _
                                 .KeyValueSep = Me.KeyValueSep, _
                                 .MustExist = Me.MustExist, _
                                 .Name = Me.Name, _
                                 .ParamSep = Me.ParamSep, _
                                 .Required = Me.Required, _
                                 .TagName = Me.TagName, _
                                 .Value = Me.Value _
                                 }
    End Function

#End Region


End Class
