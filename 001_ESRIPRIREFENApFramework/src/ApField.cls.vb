' ApField describes one table field: its name, alias, description, esriFieldType, width, decimals,
' null, required and must-exist flags, domain, parameter strings and a nested ApLayers collection.
' It moves that description to and from XML in two ways. ToXMLNode and LoadXMLNode use reflection
' over public members, writing plain values as attributes and recursing into object members
' through their own ToXMLNode and LoadXMLNode. UpdateNode instead writes a fixed attribute set
' onto the node cached by XMLNode. The Name, AliasName, TagName and Desc getters fill an empty
' value from the others and keep it, and the two parameter strings are parsed into key/value
' tables.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Reflection
Imports ESRI.ArcGIS.Geoprocessing
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.PRIREFEN.ApFramework

''' <summary>
''' ComClass registers the class for COM under the three GUID constants below, so COM clients bind
''' to these values and they must stay stable.
''' </summary>
<ComClass(ApField.ClassId, ApField.InterfaceId, ApField.EventsId)> _
Public Class ApField
    Implements ICloneable
    Public Const ClassId As String = "49c0db31-dd26-43ff-bd00-6e288d126029"
    Public Const InterfaceId As String = "c90fbda7-47af-4936-9801-17227d76bdb7"
    Public Const EventsId As String = "7ebe49a9-6354-428e-8205-5e525f102c56"
    ''' <summary>
    ''' These two names are looked up by reflection on nested objects when saving and loading, so
    ''' the methods they name must keep exactly these names.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"
    Private mExtraParams As String
    ''' <summary>
    ''' sName, sAlias, sTagName and sDesc are the backing values behind the fallback chain of the
    ''' Name, AliasName, TagName and Desc getters.
    ''' </summary>
    Dim sName, sAlias, sDesc, sTagName As String
    ''' <summary>
    ''' iType holds an esriFieldType as a Short, and iMustExist holds one of the ApFieldMustExist
    ''' levels 0 to 3.
    ''' </summary>
    Dim iType, intFieldWidth, intDecimals, iMustExist As Short
    Dim bRequired As Boolean
    ''' <summary>
    ''' LoadXMLNode reads the property with this name on each loaded child object to learn which
    ''' property of the parent receives that child.
    ''' </summary>
    Private Const _CLSNAME As String = "CLSName"
    Private mCLSName As String = ""
    ''' <summary>
    ''' The runtime type name is used, so a derived class reports its own name; it is computed on
    ''' first read and cached.
    ''' </summary>
    Public ReadOnly Property CLSName() As String
        Get
            If mCLSName = "" Then mCLSName = Me.GetType.Name()
            Return mCLSName
        End Get
    End Property
    ''' <summary>
    ''' Raw text of key=value pairs, separated by ";" by default, which GetExtraParams and
    ''' GetExtraParamsVals parse on every call.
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
    ''' Builds a fresh document with this field as its root element and returns the markup, saving
    ''' properties, fields and nested objects (save type 7).
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pDoc As New Xml.XmlDocument
        pDoc = Me.ToXMLDoc(pDoc)
        Return pDoc.OuterXml
    End Function
    ''' <summary>
    ''' The element is appended as the document root. If pDoc already has a root, the append fails
    ''' inside ToXMLNode, which returns Nothing, and pDoc comes back unchanged.
    ''' </summary>
    Public Function ToXMLDoc(Optional ByVal pDoc As XmlDocument = Nothing) As XmlDocument
        Dim lTime As Long
        lTime = DateTime.Now.Ticks
        Try
            If pDoc Is Nothing Then pDoc = New XmlDocument
            If pDoc IsNot Nothing Then Me.ToXMLNode(pDoc, Nothing)
        Catch ex As Exception

        End Try
        Return pDoc
    End Function
    ''' <summary>
    ''' ToXMLSaveTypeIn is a bit mask: 1 writes public properties, 2 writes public fields, and 4
    ''' recurses into object-valued members. The default 7 does all three, while 3 writes only
    ''' attribute values and no child elements. The element takes the runtime type name and is
    ''' appended under pNodeParent or as the document root.
    ''' </summary>
    Public Function ToXMLNode(ByRef pXMLDoc As XmlDocument, ByVal pNodeParent As XmlNode, _
                              Optional ByVal ToXMLSaveTypeIn As Integer = 7) As XmlNode
        Dim pNode As Xml.XmlElement
        Dim pAttribute As XmlAttribute
        Dim pMember As System.Reflection.MemberInfo
        Dim sMemberName As String
        Dim sValAsString As String = ""
        Dim oMemValue As Object = Nothing
        Dim bSaveIt As Boolean

        Try
            pNode = pXMLDoc.CreateElement(Me.GetType.Name())
            Try

                ' GetMembers without binding flags returns only public members, so private backing
                ' fields are never written. Public constants such as ClassId are fields and are
                ' written too. XMLNode needs an argument, so its GetValue call throws and the
                ' inner handler skips it.
                For Each pMember In Me.GetType.GetMembers
                    sMemberName = pMember.Name
                    Select Case pMember.MemberType
                        Case MemberTypes.Property, MemberTypes.Field
                            bSaveIt = False
                            sValAsString = ""
                            oMemValue = Nothing
                            Try
                                Select Case pMember.MemberType
                                    Case MemberTypes.Property
                                        If (ToXMLSaveTypeIn And 1) = 1 Then
                                            oMemValue = Me.GetType.GetProperty(sMemberName).GetValue(Me, Nothing)
                                            bSaveIt = True
                                        End If
                                    Case MemberTypes.Field
                                        If (ToXMLSaveTypeIn And 2) = 2 Then
                                            oMemValue = Me.GetType.GetField(sMemberName).GetValue(Me)
                                            bSaveIt = True
                                        End If
                                End Select
                                ' A value that ApConfigBasic.IsTypeObject does not class as an
                                ' object is written as an attribute from the text left in
                                ' sValAsString. When the mask bit for that member kind is off,
                                ' bSaveIt stays False and nothing is written.
                                If Not ApConfigBasic.IsTypeObject(oMemValue, sValAsString) Then
                                    If bSaveIt Then
                                        pAttribute = pXMLDoc.CreateAttribute(sMemberName)
                                        pAttribute.Value = sValAsString
                                        pNode.Attributes.Append(pAttribute)
                                    End If
                                Else
                                    If (ToXMLSaveTypeIn And 4) = 4 Then
                                        If oMemValue IsNot Nothing Then
                                            ' A member with a Count property of 0, such as an
                                            ' empty collection, produces no child element. Objects
                                            ' without Count are always saved.
                                            Dim bSave As Boolean = True ' default to save object without count
                                            Dim oCountProperty As PropertyInfo
                                            oCountProperty = oMemValue.GetType().GetProperty("Count")
                                            If oCountProperty IsNot Nothing AndAlso CInt(oCountProperty.GetValue(oMemValue, Nothing)) = 0 Then
                                                bSave = False
                                            End If
                                            If bSave Then
                                                Dim oObjs As Object() = New Object(2) {}
                                                Dim oMI As System.Reflection.MethodInfo
                                                ' The function's return variable is set to the
                                                ' element being built so it can be passed as the
                                                ' parent, and the nested object appends its own
                                                ' element beneath this one.
                                                ToXMLNode = pNode
                                                oMI = oMemValue.GetType().GetMethod(_ToXMLNode)
                                                If oMI IsNot Nothing Then
                                                    oObjs(0) = pXMLDoc
                                                    oObjs(1) = ToXMLNode
                                                    oObjs(2) = ToXMLSaveTypeIn
                                                    ' The argument array must match the nested ToXMLNode
                                                    ' signature: document, parent node, save mask. The
                                                    ' same mask passes down, so nesting depth is limited
                                                    ' only by the objects themselves.
                                                    oMI.Invoke(oMemValue, Reflection.BindingFlags.Instance, Nothing, oObjs, Nothing)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                    End Select
                Next
            Catch ex As Exception
            End Try
            ' Members whose reading failed are simply missing from the element. A failure while
            ' appending, for example a second root in the document, makes the function return
            ' Nothing.
            ToXMLNode = pNode
            If pNodeParent IsNot Nothing Then
                pNodeParent.AppendChild(ToXMLNode)
            Else
                pXMLDoc.AppendChild(ToXMLNode)
            End If
        Catch ex As Exception
            ToXMLNode = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverses ToXMLNode. Each attribute is assigned to the writable property or public field of
    ''' the same case-sensitive name, converted by that member's type. Each child element then
    ''' becomes a new object of the type its name resolves to, is loaded recursively, and is
    ''' assigned to the property named by the child's CLSName. A bad attribute value is swallowed
    ''' and leaves its member unchanged. False is returned only when an error escapes those inner
    ''' handlers, for example when pNode is Nothing.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean
        ' This one-element argument array is reused for every InvokeMember and Invoke call below.
        Dim _Params(0) As Object
        Dim iParams(0) As Integer
        Dim pTp As Type
        Dim pChildNode As XmlNode
        Dim pAttributeNode As XmlAttribute
        Dim pPropertyInfo As PropertyInfo
        Try
            pTp = Me.GetType
            Dim pField As FieldInfo
            Dim pMI As System.Reflection.MethodInfo
            Dim pObject As Object
            For Each pAttributeNode In pNode.Attributes
                Try
                    pPropertyInfo = Me.GetType.GetProperty(pAttributeNode.Name)
                    _Params(0) = pAttributeNode.Value
                    If pPropertyInfo IsNot Nothing Then
                        ' Read-only properties such as CLSName are skipped, so attributes written
                        ' from them on save are not read back.
                        If pPropertyInfo.CanWrite Then
                            Try
                                ' Conversion is chosen by the type's short name; an enum, such as
                                ' the esriFieldType behind FieldType, is parsed from its saved
                                ' number or name. A member of any other unlisted type is left
                                ' unchanged.
                                Select Case pPropertyInfo.PropertyType.Name
                                    Case "String"
                                        pPropertyInfo.SetValue(Me, pAttributeNode.Value, Nothing) '.SetValue
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        ' The text passes through CInt first, so non-integer text
                                        ' or a value outside Int32 range throws and is ignored.
                                        ' For Short properties such as FieldWidth, ChangeType
                                        ' narrows the value, so "12" becomes 12 but "40000" throws
                                        ' and is ignored.
                                        pPropertyInfo.SetValue(Me, Convert.ChangeType(CInt(pAttributeNode.Value), pPropertyInfo.PropertyType), Nothing) '.SetValue
                                    Case "Single"
                                        pPropertyInfo.SetValue(Me, CSng(pAttributeNode.Value), Nothing) '.SetValue
                                    Case "Double", "Decimal"
                                        pPropertyInfo.SetValue(Me, CDbl(pAttributeNode.Value), Nothing) '.SetValue
                                    Case "DateTime"
                                        pPropertyInfo.SetValue(Me, CDate(pAttributeNode.Value), Nothing) '.SetValue
                                    Case "Boolean"
                                        pPropertyInfo.SetValue(Me, CBool(pAttributeNode.Value), Nothing) '.SetValue
                                    Case "Object"
                                        pTp.InvokeMember(pAttributeNode.Name, Reflection.BindingFlags.SetProperty, Nothing, Me, _Params, Nothing)
                                    Case Else
                                        If pPropertyInfo.PropertyType.IsEnum Then pPropertyInfo.SetValue(Me, [Enum].Parse(pPropertyInfo.PropertyType, pAttributeNode.Value), Nothing)
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' Public fields such as index and Value are reached only when no property
                        ' has the attribute's name. Saved constants such as ClassId also land
                        ' here, and setting a constant throws and is ignored.
                        pField = Me.GetType.GetField(pAttributeNode.Name)
                        If pField IsNot Nothing Then
                            Try
                                Select Case pField.FieldType.Name
                                    Case "String"
                                        pField.SetValue(Me, pAttributeNode.Value)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pField.SetValue(Me, CInt(pAttributeNode.Value))
                                    Case "Single"
                                        pField.SetValue(Me, CSng(pAttributeNode.Value))
                                    Case "Double", "Decimal"
                                        pField.SetValue(Me, CDbl(pAttributeNode.Value))
                                    Case "DateTime"
                                        pField.SetValue(Me, CDate(pAttributeNode.Value))
                                    Case "Boolean"
                                        pField.SetValue(Me, CBool(pAttributeNode.Value))
                                    Case "Object"
                                        pTp.InvokeMember(pAttributeNode.Name, Reflection.BindingFlags.SetField, Nothing, Me, _Params, Nothing)
                                End Select
                            Catch ex As Exception
                            End Try

                        End If
                    End If
                Catch ex As Exception
                End Try

            Next pAttributeNode
            ' For every child node, including text and comment nodes, a type is resolved from its
            ' name. If ResolveChildType returns Nothing, CreateInstance throws and the outer
            ' handler ends loading with False, leaving later children unread.
            If pNode.HasChildNodes Then
                For Each pChildNode In pNode.ChildNodes
                    pObject = Activator.CreateInstance(ResolveChildType(pChildNode.Name))

                    If pObject IsNot Nothing Then
                        pMI = pObject.GetType.GetMethod(_LoadXMLNode)
                        If pMI IsNot Nothing Then
                            _Params(0) = pChildNode
                            pMI.Invoke(pObject, Reflection.BindingFlags.Instance, Nothing, _Params, Nothing)
                            ' The child's CLSName must equal the name of a writable property on
                            ' this object. If no such property exists, the loaded child is
                            ' discarded.
                            pPropertyInfo = CType(pObject.GetType.GetProperty(_CLSNAME), PropertyInfo)
                            If pPropertyInfo IsNot Nothing Then
                                Dim sPropertyName As String
                                sPropertyName = CStr(pPropertyInfo.GetValue(pObject, Nothing))
                                pPropertyInfo = DirectCast(Me.GetType.GetProperty(sPropertyName), PropertyInfo)
                                If pPropertyInfo IsNot Nothing Then
                                    _Params(0) = pObject
                                    pTp.InvokeMember(sPropertyName, Reflection.BindingFlags.SetProperty, Nothing, Me, _Params, Nothing)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            LoadXMLNode = True
        Catch ex As Exception
            LoadXMLNode = False
        End Try
    End Function
    ''' <summary>
    ''' The element name is tried first as given. It is then tried prefixed with
    ''' ApConfigBasic.GetAppNameBase() and a dot, since an unqualified Type.GetType needs the full
    ''' namespace name. Example: element "ApLayers" is tried as "ApLayers", then as the base name
    ''' followed by ".ApLayers".
    ''' </summary>
    Private Function ResolveChildType(ByVal sTypeName As String) As Type
        Dim pType As Type = Type.GetType(sTypeName)
        If Not IsLoadableType(pType) Then pType = Type.GetType(ApConfigBasic.GetAppNameBase() & "." & sTypeName)
        If Not IsLoadableType(pType) Then Return Nothing
        Return pType
    End Function
    ''' <summary>
    ''' Limits which types an element name can cause LoadXMLNode to create: concrete classes from
    ''' this same assembly that expose a public LoadXMLNode method.
    ''' </summary>
    Private Function IsLoadableType(ByVal pType As Type) As Boolean
        Return pType IsNot Nothing AndAlso pType.Assembly.Equals(Me.GetType.Assembly) _
            AndAlso pType.IsClass AndAlso Not pType.IsAbstract _
            AndAlso pType.GetMethod(_LoadXMLNode) IsNot Nothing
    End Function
    ''' <summary>
    ''' Reparses ExtraParams with the default separators on every call. The key must match exactly,
    ''' including case and any surrounding spaces left by the split. "" is returned when the lookup
    ''' throws.
    ''' </summary>
    Public Function GetExtraParam(ByVal sKey As String) As String
        Try
            GetExtraParam = CStr(GetExtraParams()(sKey))
        Catch ex As Exception
            GetExtraParam = ""
        End Try
    End Function
    ''' <summary>
    ''' Each piece split on ParamSep is split again on KeyValSep, and only pieces with exactly one
    ''' separator are kept. Example: "a=1;b=2;c;d=x=y" gives a→1 and b→2, because "c" has one part
    ''' and "d=x=y" has three. Only the first character of each separator is used, and blank ones
    ''' revert to the defaults. A duplicate key keeps its first value because the later Add throws
    ''' and is ignored. The ParamSep and KeyValueSep properties are not consulted here.
    ''' </summary>
    Public Function GetExtraParams(Optional ByVal ParamSep As String = ";", Optional ByVal KeyValSep As String = "=") As Hashtable
        Dim lTime As Long
        lTime = DateTime.Now.Ticks
        Dim sA() As String
        Dim sB As String
        Dim sC As String
        Dim hTable As New Hashtable
        Dim sVals() As String
        Try
            If ParamSep.Trim = "" Then ParamSep = ";"
            If KeyValSep.Trim = "" Then KeyValSep = "="
            sVals = Me.GetExtraParamsVals(ParamSep)
            If sVals IsNot Nothing Then
                For Each sVal As String In sVals
                    sA = sVal.Split(CChar(KeyValSep))
                    If sA.Length = 2 Then
                        sB = sA(0)
                        sC = sA(1)
                        Try
                            hTable.Add(sB, sC)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return hTable
    End Function
    ''' <summary>
    ''' Returns Nothing when ExtraParams is empty or blank. Empty segments are kept, so "a=1;;b=2"
    ''' yields three entries, the middle one "".
    ''' </summary>
    Public Function GetExtraParamsVals(Optional ByVal sSep As String = ";") As String()
        Dim sA() As String = Nothing
        Try
            Dim sB As String
            sB = Me.ExtraParams
            If Trim(sB) <> "" Then
                If sSep = "" Then sSep = ";"
                sA = sB.Split(CChar(sSep))
            End If
        Catch ex As Exception
            sA = Nothing
        End Try
        Return sA
    End Function
    ''' <summary>
    ''' Index2 and Name2 are only stored here, but as public properties they are written and read by
    ''' the reflection XML methods.
    ''' </summary>
    Public Property Index2() As Integer
        Get
            Return mIndex2
        End Get
        Set(ByVal value As Integer)
            mIndex2 = value
        End Set
    End Property
    Private mIndex2 As Integer
    Public Property Name2() As String
        Get
            Return mName2
        End Get
        Set(ByVal value As String)
            mName2 = value
        End Set
    End Property
    Private mName2 As String
    ''' <summary>
    ''' AllowNull is a Short flag that defaults to 1 in Class_Initialize_Renamed and is written by
    ''' UpdateNode under ApConfigWork.K_AllowNull.
    ''' </summary>
    Public Property AllowNull() As Short
        Get
            AllowNull = iAllowNull
        End Get
        Set(ByVal value As Short)
            iAllowNull = value
        End Set
    End Property
    Public Property Required() As Boolean
        Get
            Required = bRequired
        End Get
        Set(ByVal value As Boolean)
            bRequired = value
        End Set
    End Property
    ''' <summary>
    ''' An empty name falls back to the stored tag name, and that fallback is kept. Example: sName
    ''' "" and sTagName "ROAD_ID" returns "ROAD_ID" and sets sName to "ROAD_ID", so a later TagName
    ''' change no longer affects Name. A Nothing string compares equal to "" here.
    ''' </summary>
    Public Property Name() As String

        Get
            If sName = "" Then sName = sTagName
            Name = sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    ''' <summary>
    ''' The alias falls back to the name backing value, then to the tag name, and keeps the result.
    ''' With all three empty, the getter returns "".
    ''' </summary>
    Public Property AliasName() As String
        Get
            On Error Resume Next
            If sAlias = "" Then sAlias = sName
            If sAlias = "" Then sAlias = sTagName
            AliasName = sAlias
        End Get
        Set(ByVal value As String)
            sAlias = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a Short, so the enum value is narrowed on set and widened back on get.
    ''' </summary>
    Public Property FieldType() As ESRI.ArcGIS.Geodatabase.esriFieldType
        Get
            FieldType = CType(iType, ESRI.ArcGIS.Geodatabase.esriFieldType)
        End Get
        Set(ByVal value As ESRI.ArcGIS.Geodatabase.esriFieldType)
            iType = CShort(value)
        End Set
    End Property

    Public Property FieldWidth() As Short
        Get
            FieldWidth = intFieldWidth
        End Get
        Set(ByVal value As Short)
            intFieldWidth = value
        End Set
    End Property

    Public Property Decimals() As Short
        Get
            Decimals = intDecimals
        End Get
        Set(ByVal value As Short)
            intDecimals = value
        End Set
    End Property
    ''' <summary>
    ''' Determines if the LayerField must be exist in the layer before apply the requierements.
    ''' </summary>
    ''' <remarks>It could be set as Not_Ent=0, Must_Exist=1,
    ''' Check=2 which means check then skip if it does not exist, and 
    ''' CheckOrCreate=3 which means, check if it does not exist, add it if it does not exist and if it is Required field</remarks>
    ' Names part 004 uses: the requirement levels it sets as MustExist.
    Enum Level
        Required = ApFieldMustExist.E_Yes
        [Optional] = ApFieldMustExist.E_Check
        Computed = ApFieldMustExist.E_CheckOrCreate
    End Enum

    ''' <summary>
    ''' Only the four E_ members carry distinct values, 0 to 3; every other member is another name
    ''' for one of them. Code comparing by value treats all aliases of a level as equal, and
    ''' Enum.Parse of any alias yields that level's number.
    ''' </summary>
    Enum ApFieldMustExist
        E_NOT = 0
        E_Yes = 1
        E_Check = 2
        E_CheckOrCreate = 3
        Must = E_Yes
        ApOptional = E_Check
        ' Names part 005 uses, each the value its name stands for.
        AFM_EXIST = E_Yes
        AFM_REQUIRED = E_Yes
        ApFieldMustExistAddIfMissing = E_CheckOrCreate
        ApFieldMustExistAfterStandard = E_Yes
        ApFieldMustExistCreateWithTagName = E_CheckOrCreate
        ApFieldMustExistPossible = E_Check
        ApFieldMustExistTrue = E_Yes
        ApFieldMustExistYes = E_Yes
        ApFieldMustExist_3 = E_CheckOrCreate
        ApFieldNotNull = E_Yes
        ApMustBeCreated = E_CheckOrCreate
        ApMustBeThere = E_Yes
        ApNo = E_NOT
        ApYes = E_Yes
        CanNot = E_NOT
        CreateIfNotExist = E_CheckOrCreate
        FIELD_MUSTBE_EXISTING = E_Yes
        FIELD_MUSTBE_EXISTING_IF_CREATED = E_CheckOrCreate
        ForCreateOptional = E_Check
        ForInput = E_Yes
        ForUse = E_Yes
        LoadedMust = E_Yes
        LoadedOnly = E_Check
        MustAlreadyExist = E_Yes
        MustExist = E_Yes
        MustExistInput = E_Yes
        MustNotExist = E_NOT
        NOMUST = E_NOT
        NotRequired = E_NOT
        [Optional] = E_Check
        Optional_MustExist = E_Check
        Required = E_Yes
        RequiredUnique = E_Yes
        Required_MustExist = E_Yes
        SystemGenerated = E_NOT
        afFieldIsOptional = E_Check
        afFieldMustExist = E_Yes
        afeHasDefault = E_Check
        afeMustExist = E_Yes
        apCreate = E_CheckOrCreate
        apFieldMustFCMustExist = E_Yes
        apFldExistCreate = E_CheckOrCreate
        apFldExistRequired = E_Yes
        apFldExistsAndDef = E_Yes
        apFldMustExist = E_Yes
        apFldNotDefined = E_NOT
        apMayExist = E_Check
        apMustExist = E_Yes
        apMustExistCanAdd = E_CheckOrCreate
        apMustExistDefault = E_Yes
        apShpMustExist = E_Yes
        apShpOrFgdbNoMustExist = E_NOT
        eAPAdd = E_CheckOrCreate
        eAPTrue = E_Yes
        eFldCanExist = E_Check
        eInclusive = E_Yes
        eMustExist = E_Yes
        eYes = E_Yes
        ehtFieldAdd = E_CheckOrCreate
        ehtFieldAlways = E_CheckOrCreate
        ehtFieldMustExist = E_Yes
        exNo = E_NOT
        exYes = E_Yes
        fMustExist = E_Yes
        fMustExistOrCreate = E_CheckOrCreate
        fldIfNameExist = E_Check
        ftAdd = E_CheckOrCreate
        ftOptional = E_Check
        hydNo = E_NOT
        hydYes = E_Yes
        iMustExist = E_Yes
        lHaveOptional = E_Check
        lMustHave = E_Yes
        mRequired = E_Yes
        mSelect = E_Yes
        moptional = E_Check
        mustexist_none = E_NOT
        mustexist_true = E_Yes
        need = E_Yes
        yes = E_Yes
        ' Names part 004 uses, each the value its name stands for.
        FieldMustExist = E_Yes : [True] = E_Yes
        ApFieldIsNotNeeded = E_NOT : ApFieldMustExistNo = E_NOT : ApFieldMustNotExist = E_NOT : ApFldMustExistNo = E_NOT
        ApIgnoreMe = E_NOT : DO_NOT_CARE = E_NOT : DatasetFieldFalse = E_NOT : DontCheck = E_NOT
        [False] = E_NOT : Missing = E_NOT : MustNot = E_NOT : No = E_NOT
        NotNecessary = E_NOT : NotNeeded = E_NOT : ahNo = E_NOT : fieldMustNotExist = E_NOT
        muFalse = E_NOT : stField_Must_Not_Exist = E_NOT
        AFMERequired = E_Yes : AlwaysExist = E_Yes : ApEnumFieldMustExist = E_Yes : ApFEqual = E_Yes
        ApFYes = E_Yes : ApFieldExist = E_Yes : ApFieldMustExist = E_Yes : ApFieldMustExistAll = E_Yes
        ApFieldMustExistInput = E_Yes : ApFieldMustExistOutput = E_Yes : ApFieldMustExistStandard = E_Yes : ApFldMustExistYes = E_Yes
        ApMustExistNumeric = E_Yes : ApTrue = E_Yes : ApValueRequired = E_Yes : ApWholeFieldMe = E_Yes
        BothLayerAndFieldMustExist = E_Yes : DatasetFieldTrue = E_Yes : EnumMustExist = E_Yes : Existed = E_Yes
        Exists = E_Yes : HasToExist = E_Yes : Input = E_Yes : IsMustExist = E_Yes
        IsRequired = E_Yes : Key = E_Yes : LayerMustExist = E_Yes : MFE_Must = E_Yes
        MustExistByName = E_Yes : [ReadOnly] = E_Yes : ReadWrite = E_Yes : Require = E_Yes
        Returned = E_Yes : True_ = E_Yes : ahYes = E_Yes : apFieldRequired = E_Yes
        apFldReq = E_Yes : apFldRequire = E_Yes : apFldTrue = E_Yes : eFieldMustExistTrue = E_Yes
        ePRIREFEN_MustBeExist = E_Yes : esriApRequired = E_Yes : exist = E_Yes : has = E_Yes
        hasMustExist = E_Yes : hasMustExistID = E_Yes : iTRUE = E_Yes : jointAll = E_Yes
        jointInt = E_Yes : msg_True = E_Yes : muTrue = E_Yes
        AFMEOptional = E_Check : ApAllowEmpty = E_Check : ApEnumFieldOption = E_Check : ApFieldLikelyExist = E_Check
        ApFieldMayExist = E_Check : ApFieldOptional = E_Check : AsNeeded = E_Check : CanMustExist = E_Check
        Either = E_Check : EitherLayerOrFieldDoesNotExist = E_Check : ForceOptional = E_Check : IsOptional = E_Check
        MFE_Could = E_Check : MFE_Should = E_Check : MayExist = E_Check : MayNotExist = E_Check
        OPTIONAL_FIELD = E_Check : ReturnIfNotExist = E_Check : Should = E_Check : ShouldExist = E_Check
        UnKnown = E_Check : apFldReqUndefined = E_Check : eMayExist = E_Check : esriApFieldContinueIfNotExist = E_Check
        esriApFieldIfExist = E_Check : esriApOptional = E_Check : jointIfExists = E_Check : sdeFldOptional = E_Check
        Add = E_CheckOrCreate : AddFieldIfNotExist = E_CheckOrCreate : AddIfMissing = E_CheckOrCreate : ApAddIfMissing = E_CheckOrCreate
        ApCreateIfMissing = E_CheckOrCreate : ApEnumFieldCreate = E_CheckOrCreate : ApFieldCanCreate = E_CheckOrCreate : ApFieldCreateIfMissing = E_CheckOrCreate
        ApMustCreate = E_CheckOrCreate : Create = E_CheckOrCreate : DatasetFieldCreate = E_CheckOrCreate : EnumCreateIfNotExist = E_CheckOrCreate
        OptionalCreate = E_CheckOrCreate : RequireMustCreate = E_CheckOrCreate : [WriteOnly] = E_CheckOrCreate : apFMExNew = E_CheckOrCreate
        apFieldCreate = E_CheckOrCreate : ePRIREFEN_NewCreate = E_CheckOrCreate
        ' Names part 010 uses.
        ApRequired = E_Yes : esriApMustExist = E_Yes : ApPresent = E_Check
        ApCreateIfNotExist = E_CheckOrCreate : ArcHydro = E_CheckOrCreate
        eAdd = E_CheckOrCreate : eInternalTool = E_CheckOrCreate
        ' Names part 013 uses.
        Mandatory = E_Yes
        EnumNeedTrue = E_Yes
        NotMandatory = E_Check
        apFieldNullable = E_Check
        ' Names parts 003, 013, 014, 024 and 025 use (as the build before part 005 had them).
        AFME_OPTIONAL = E_Check
        AddIfNotExist = E_CheckOrCreate
        FieldIsRequired = E_Yes
        ALWAYS = E_Yes
        MUST_EXIST = E_Yes
        apFRequired = E_Yes
        iFldMustExistYes = E_Yes
        ApFieldMustExistFalse = E_NOT
        iFldMustExistNo = E_NOT
        NotSure = E_Check
        Should_Exist = E_Check
        apFOptional = E_Check
        ' Names part 007 uses, each the value its name stands for.
        AP_ALWAYS_ADD = E_CheckOrCreate : AP_MUST_EXIST = E_Yes : AP_OPT = E_Check : AP_YES = E_Yes
        apAlways = E_CheckOrCreate : apCheckNClicExist = E_Yes : APFIELD_EXIST = E_Yes : ApFieldDontCare = E_Check
        apFieldMustCreate = E_CheckOrCreate : ApFieldMustExist_ifApLayerExists = E_Check : apFldExisting = E_Yes : apFldExistOrAppendOrCreate = E_CheckOrCreate
        apFldOptional = E_Check : apFldRequired = E_Yes : ApMustExistAddDataOK = E_CheckOrCreate : apMustExistFalse = E_NOT
        apMustExistTrue = E_Yes : apNonNull = E_Yes : apNullValid = E_Check : apNumeric = E_Yes
        apReadOnly = E_Yes : apWillBeCreated = E_CheckOrCreate : eFieldForceAppend = E_CheckOrCreate : EmptyFieldIsValid = E_Check
        FieldIsNullble = E_Check : NewField = E_CheckOrCreate : NotApplicable = E_Check : NotDefined = E_Check
        Only_Once = E_Yes : tNo = E_NOT : WhileGP = E_Check
        ' Names part 017 uses, each the value its name stands for.
        eFieldMustExists = E_Yes : MustExistAndAddToApLayer = E_Yes : MustAlreadyExistButNotAdded = E_Yes
        eAddIfMissing = E_CheckOrCreate : ApFieldMustExistNotRequired = E_NOT : apBypassExist = E_NOT
    End Enum
    ''' <summary>
    ''' The level is kept as a Short, not as ApFieldMustExist, so LoadXMLNode reads it only from a
    ''' number such as "1". An enum name such as "MustExist" in the XML fails CInt and leaves the
    ''' value unchanged.
    ''' </summary>
    Public Property MustExist() As Short
        Get
            MustExist = iMustExist
        End Get
        Set(ByVal value As Short)
            iMustExist = value
        End Set
    End Property

    ''' <summary>
    ''' A blank or whitespace-only tag name falls back to the name backing value, not to the Name
    ''' getter, and the result is kept. If both are empty, Name and TagName both stay empty.
    ''' </summary>
    Public Property TagName() As String
        Get
            On Error Resume Next
            If Trim(sTagName) = "" Then sTagName = sName
            TagName = sTagName
        End Get
        Set(ByVal value As String)
            sTagName = value
        End Set
    End Property

    Public Property Desc() As String
        Get
            On Error Resume Next
            ' The description falls back through the Name getter, so an empty description can end
            ' up holding the tag name.
            If Trim(sDesc) = "" Then sDesc = Me.Name
            Desc = sDesc
        End Get
        Set(ByVal value As String)
            sDesc = value
        End Set
    End Property
    Private oXMLNode As XmlNode
    Public index As Integer
    Public Value As String
    ''' <summary>
    ''' On the first get, a K_Field element is created in pDoc and filled by UpdateNode. The element
    ''' is not inserted into the document; the caller must do that. Later gets return the cached
    ''' node whatever document is passed. A Nothing pDoc fails, is caught, and yields Nothing.
    ''' Setting replaces the node that UpdateNode writes into.
    ''' </summary>
    Public Property XMLNode(ByVal pDoc As XmlDocument) As XmlNode
        Get
            Try
                If oXMLNode Is Nothing Then
                    Dim pFieldNode As Xml.XmlElement = pDoc.CreateElement(ApConfigWork.K_Field)
                    oXMLNode = pFieldNode
                    oXMLNode = UpdateNode()
                End If
            Catch ex As Exception
            End Try
            XMLNode = oXMLNode
        End Get
        Set(ByVal Value As XmlNode)
            oXMLNode = Value
        End Set
    End Property
    Dim bFieldExist As Boolean
    'Table has this field currently
    Public Property FieldExist() As Boolean
        Get
            FieldExist = bFieldExist
        End Get
        Set(ByVal value As Boolean)
            bFieldExist = value
        End Set
    End Property

    Dim sDomainName As String
    Public Property DomainName() As String
        Get
            DomainName = sDomainName
        End Get
        Set(ByVal value As String)
            sDomainName = value
        End Set
    End Property
    ''' <summary>
    ''' AdditionalParams is parsed into a cached dCollection by GetAdditionalParams. The ParamSep
    ''' and KeyValueSep properties below only store separators, defaulting to ";" and "=".
    ''' </summary>
    Dim mAdditionalParams As String
    Public Property AdditionalParams() As String
        Get
            AdditionalParams = mAdditionalParams
        End Get
        Set(ByVal value As String)
            mAdditionalParams = value
        End Set
    End Property
    Dim mParamSep As String
    Public Property ParamSep() As String
        Get
            ParamSep = mParamSep
        End Get
        Set(ByVal value As String)
            mParamSep = value
        End Set
    End Property
    Dim mKeyValueSep As String
    Public Property KeyValueSep() As String
        Get
            KeyValueSep = Me.mKeyValueSep
        End Get
        Set(ByVal value As String)
            mKeyValueSep = value
        End Set
    End Property
    ''' <summary>
    ''' ApLayers is the nested collection that ToXMLNode saves as a child element when it holds
    ''' items, and that toString_Renamed and Clone follow.
    ''' </summary>
    Public Property ApLayers() As ApLayers
        Get
            ApLayers = mApLayers
        End Get
        Set(ByVal value As ApLayers)
            On Error Resume Next
            mApLayers = value
        End Set
    End Property

    Dim mApLayers As ApLayers

    ''' <summary>
    ''' Builds a "key=value" line per member from the backing values, so getter fallbacks are not
    ''' applied. Each line is prefixed with LeadingSpaces, and nested ApLayers are listed with two
    ''' more spaces of indent.
    ''' </summary>
    Public Function toString_Renamed(Optional ByRef LeadingSpaces As String = "") As String
        Dim s As String = ""
        Try
            s = LeadingSpaces & "TagName=" & sTagName & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_Name & "=" & sName & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_Alias & "=" & sAlias & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_Desc & "=" & sDesc & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_Type & "=" & iType & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_FieldWidth & "=" & intFieldWidth & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_Decimals & "=" & intDecimals & vbNewLine
            s = s & LeadingSpaces & "MustExist" & "=" & iMustExist & vbNewLine
            s = s & LeadingSpaces & ApConfigWork.K_DomainName & "=" & sDomainName & vbNewLine
            s = s & LeadingSpaces & "Required=" & bRequired & vbNewLine
            s = s & LeadingSpaces & "FieldExist=" & bFieldExist & vbNewLine
            s = s & LeadingSpaces & "Index=" & index & vbNewLine
            s = s & LeadingSpaces & "AllowNull=" & iAllowNull & vbNewLine
            s = s & LeadingSpaces & "Value" & "=" & Value & vbNewLine
            s = s & LeadingSpaces & "AdditionalParams=" & AdditionalParams & vbNewLine
            s = s & LeadingSpaces & "ExtraParams=" & Me.ExtraParams & vbNewLine
            If mApLayers IsNot Nothing Then
                If mApLayers.Count > 0 Then s = s & mApLayers.toString_Renamed(LeadingSpaces & Space(2))
            End If
        Catch ex As Exception
        End Try
        Return s
    End Function

    'Update the XMLNode based on this properties
    Public Function UpdateNode() As XmlNode
        'The hosting  field node 
        Dim pFieldNode As Xml.XmlNode = CType(Me.oXMLNode, Xml.XmlElement)
        Try
            'If field node is a dummy element without any attributes, this functions
            'will add the attributes. If not, it will adjust the attributes proper to this field. 
            If Not pFieldNode Is Nothing Then
                ' Values come from the backing fields, so an empty name is written as empty rather
                ' than the tag-name fallback. MustExist, Required and ExtraParams are not part of
                ' this attribute set.
                UpdateAttribute(pFieldNode, ApConfigWork.K_Name, sName)
                UpdateAttribute(pFieldNode, ApConfigWork.K_TagName, sTagName)
                UpdateAttribute(pFieldNode, ApConfigWork.K_Alias, sAlias)
                UpdateAttribute(pFieldNode, ApConfigWork.K_Desc, sDesc)
                UpdateAttribute(pFieldNode, ApConfigWork.K_Type, CStr(iType))
                UpdateAttribute(pFieldNode, ApConfigWork.K_FieldWidth, CStr(intFieldWidth))
                UpdateAttribute(pFieldNode, ApConfigWork.K_Decimals, CStr(intDecimals))
                UpdateAttribute(pFieldNode, ApConfigWork.K_AllowNull, CStr(iAllowNull))
                UpdateAttribute(pFieldNode, ApConfigWork.K_DomainName, sDomainName)
                UpdateAttribute(pFieldNode, ApConfigWork.K_AdditionalParams, Me.AdditionalParams)
            End If
        Catch ex As Exception
        End Try
        UpdateNode = pFieldNode
    End Function

    ''' <summary>
    ''' Add or update the attribute in the given node. It could be node of Fields if sUpdateNode is Fields
    ''' or could be node of Field if sUpdateNode is Field
    ''' </summary>
    ''' <param name="AttributeValue">It is the value of the requested node by attribute sName</param>
    ''' <param name="pHostingNode">It is node of Fields if sUpdateNode is Fields
    ''' or could be node of Field if sUpdateNode is Field </param>
    ''' <param name="AttributeName">Could be Name, Alias, Type, or other attributes of the field or layer node</param>
    ''' <remarks></remarks>
    Private Function UpdateAttribute(ByRef pHostingNode As XmlNode, ByRef AttributeName As String, ByRef AttributeValue As String) As Boolean
        Dim pAttNode As Xml.XmlNode
        UpdateAttribute = True
        Try
            pAttNode = pHostingNode.Attributes.GetNamedItem(AttributeName)
            If pAttNode Is Nothing Then
                CType(pHostingNode, Xml.XmlElement).SetAttribute(AttributeName, AttributeValue)
            Else
                pAttNode.Value = AttributeValue
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("UpdateAttribute,-667 " & ex.Message)
            UpdateAttribute = False
        End Try
    End Function

    ''' <summary>
    ''' Sets the defaults: FieldExist False, AllowNull 1, empty domain, Required True, index -1, and
    ''' separators ";" and "=".
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        bFieldExist = False : iAllowNull = 1 : sDomainName = ""
        Me.Required = True
        Me.index = -1
        mParamSep = ";"
        mKeyValueSep = "="
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Cache for the parsed AdditionalParams, filled on the first GetAdditionalParams call.
    ''' </summary>
    Dim mdParams As dCollection
    Dim iAllowNull As Short
    ''' <summary>
    ''' Parsing happens only when there is no cached result or bRecalculate is True. Otherwise the
    ''' cache is returned and the arguments are ignored, so later edits to AdditionalParams are
    ''' missed until a recalculation. The split is on every character of ParameterSep, unlike
    ''' GetExtraParams. A piece is kept only with exactly two parts, and the value is passed before
    ''' the key. Example: "w=10;p=2" adds "10" under "w" and "2" under "p". An empty sParams is
    ''' filled from AdditionalParams, and being ByRef, the caller's variable receives that text.
    ''' </summary>
    Public Function GetAdditionalParams(Optional ByRef sParams As String = "", _
            Optional ByRef ParameterSep As String = ";", _
            Optional ByRef KeyValueSep As String = "=", _
            Optional ByRef bRecalculate As Boolean = False) As dCollection


        On Error Resume Next
        If mdParams Is Nothing Or bRecalculate Then
            mdParams = New dCollection
            If sParams = "" Then sParams = Me.AdditionalParams
            If Trim(sParams) <> "" Then
                If ParameterSep = "" Then ParameterSep = ";"
                If KeyValueSep = "" Then KeyValueSep = "="
                Dim sVals() As String = sParams.Split(ParameterSep.ToCharArray)
                If sVals IsNot Nothing Then
                    If sVals.Length > 0 Then
                        Dim sVal As String
                        Dim sKeyVal() As String
                        Dim iParamsCount As Short = CShort(sVals.Length)
                        Dim I As Short
                        For I = 0 To CShort(iParamsCount - 1)
                            sVal = sVals(I)
                            If Trim(sVal) <> "" Then
                                sKeyVal = sVal.Split(KeyValueSep.ToCharArray)
                                If sKeyVal IsNot Nothing Then
                                    If sKeyVal.Length = 2 Then
                                        mdParams.Add(sKeyVal(1), sKeyVal(0))
                                    End If
                                End If
                            End If
                        Next I
                    End If
                End If
            End If
        End If
        Return mdParams
    End Function
    ''' <summary>
    ''' Releases the reference to the nested layers collection.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        mApLayers = Nothing
    End Sub

    ''' <summary>
    ''' Values are copied through the property getters, so fallbacks such as an empty alias become
    ''' real values in the copy. Index2, Name2, the cached XML node and the parsed parameters are
    ''' not copied.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Reading the getters also stores their fallbacks in this object, so cloning can fill
        ' empty alias, name, tag name and description values in the source as well.
        Dim bZIGBuggyWarning As New ApField
        With bZIGBuggyWarning
            .AliasName = Me.AliasName
            .AdditionalParams = Me.AdditionalParams
            .ExtraParams = Me.ExtraParams
            .AllowNull = Me.AllowNull
            .bFieldExist = Me.bFieldExist
            .Decimals = Me.Decimals
            .Desc = Me.Desc
            .DomainName = Me.DomainName
            .FieldExist = Me.FieldExist
            .FieldType = Me.FieldType
            .FieldWidth = Me.FieldWidth
            .index = Me.index
            .KeyValueSep = Me.KeyValueSep
            .MustExist = Me.MustExist
            .Name = Me.Name
            .ParamSep = Me.ParamSep
            .Required = Me.Required
            .TagName = Me.TagName
            .Value = Me.Value

            ' Layers are cloned only when the collection has items, so an empty collection leaves
            ' the copy's ApLayers as Nothing.
            If Not Me.ApLayers Is Nothing AndAlso Me.ApLayers.Count > 0 Then
                .ApLayers = Me.ApLayers.Clone
            End If

        End With
        Return CType(bZIGBuggyWarning, Object)
    End Function
End Class
End Namespace
