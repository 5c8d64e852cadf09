' Holds two unrelated pieces: splitter records that link a feature to the feature just downstream
' of it, and a web field descriptor that saves itself to XML and loads itself back by reflection.
' ApSplitters keeps its records in a list that is created on first read and answers upstream and
' downstream queries by filtering on NextDownID or FeatureID. ApWebField.ToXMLNode writes each
' public property and field as an attribute. Object-valued members are handed to their own
' ToXMLNode. LoadXMLNode reverses this, converting attribute text by the target's type name and
' building child objects from element names. The Name, TagName, Desc, FieldAlias and Text getters
' fill empty backing fields from one another, so reading them changes state.
Imports System.Xml
Imports System.Reflection
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApHydroConfig
    Inherits ApConfig

#Region " Public Enumerations"

    ''' <summary>
    ''' Only the value 1 has a name, so a variable of this enum that is never assigned holds 0,
    ''' which has no name.
    ''' </summary>
    Public Enum RegionFlowExclusion
        DoNotDelineate = 1
    End Enum

    Public Enum SrcType
        Outlet = 0
        Inlet = 1
    End Enum

#End Region

End Class
''' <summary>
''' One record of a flow split: FeatureID sends Percent of its flow to NextDownID, and one FeatureID
''' may appear in several records.
''' </summary>
Public Class ApSplitter

    Dim mFeatureID As Integer
    Public Property FeatureID() As Integer
        Get
            Return mFeatureID
        End Get
        Set(ByVal Value As Integer)
            mFeatureID = Value
        End Set
    End Property

    Dim mNextDownID As Integer
    Public Property NextDownID() As Integer
        Get
            Return mNextDownID
        End Get
        Set(ByVal Value As Integer)
            mNextDownID = Value
        End Set
    End Property

    ''' <summary>
    ''' Add never sets this, so records made through Add keep 0.
    ''' </summary>
    Dim mPercent As Double
    Public Property Percent() As Double
        Get
            Return mPercent
        End Get
        Set(ByVal Value As Double)
            mPercent = Value
        End Set
    End Property

End Class
''' <summary>
''' A list of split records with lookups in both directions, where the same pair may be added more
''' than once and nothing checks that percents add up.
''' </summary>
Public Class ApSplitters

    Dim lSplitters As List(Of ApSplitter)
    ''' <summary>
    ''' A new list is made on the first read, so assigning Nothing is allowed and the next read
    ''' starts from an empty list.
    ''' </summary>
    Public Property Splitters() As List(Of ApSplitter)
        Get
            If lSplitters Is Nothing Then
                lSplitters = New List(Of ApSplitter)
            End If
            Return lSplitters
        End Get
        Set(ByVal value As List(Of ApSplitter))
            lSplitters = value
        End Set
    End Property

    ''' <summary>
    ''' The new record gets no Percent, and a duplicate FeatureID/NextDownID pair is appended again
    ''' rather than merged.
    ''' </summary>
    Public Sub Add(ByVal FeatureID As Integer, ByVal NextDownID As Integer)
        Dim oItem As New ApSplitter
        oItem.FeatureID = FeatureID
        oItem.NextDownID = NextDownID

        Splitters.Add(oItem)
    End Sub

    ''' <summary>
    ''' These lookups read through the Splitters property, so a new collection gives empty
    ''' results. Returns every record whose NextDownID is NID, possibly none.
    ''' </summary>
    Public Function GetUpStreams(ByVal NID As Integer) As List(Of ApSplitter)
        Return (Splitters.Where(Function(o) o.NextDownID = NID).ToList)
    End Function

    ''' <summary>
    ''' Returns every record whose FeatureID is FID; the list is new on each call but holds the same
    ''' ApSplitter objects, so editing an item edits the collection.
    ''' </summary>
    Public Function GetDownStreams(ByVal FID As Integer) As List(Of ApSplitter)
        Return (Splitters.Where(Function(o) o.FeatureID = FID).ToList)
    End Function

    ''' <summary>
    ''' Gives the same answer as GetDownStreams(FID).Count &gt; 0, for example False on an empty
    ''' collection.
    ''' </summary>
    Public Function HasDownStreamSplits(ByVal FID As Integer) As Boolean
        Dim lShads As List(Of ApSplitter)
        lShads = Splitters.Where(Function(o) o.FeatureID = FID).ToList
        Return lShads.Count > 0
    End Function


End Class
''' <summary>
''' Describes one field: its names, lookup table, edit flag, value and ordering. ToXMLNode and
''' LoadXMLNode save and restore it through reflection over its public members.
''' </summary>
<Serializable()> Public Class ApWebField
    Implements ICloneable

    ''' <summary>
    ''' Method and property names looked up by reflection on nested objects; renaming those members
    ''' elsewhere silently stops nested save and load.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "Name"
    Private Const _TagName As String = "TagName"

    ''' <summary>
    ''' These start as "" so the getters' fallbacks can test for emptiness, while the fields below
    ''' start as Nothing; ToXMLNode omits a member whose value is Nothing.
    ''' </summary>
    Private mName As String = ""
    Private mTagName As String = ""
    Private mDesc As String = ""
    Private mAlias As String = ""

    Private mType As Integer
    Private mIndex As Integer
    Private mToIndex As Integer

    Private mMenuType As Integer
    Private mExtraParams As String
    ''' <summary>
    ''' Defaults to 1 and FieldOrder to -1, so a field loaded from XML without those attributes
    ''' keeps these values.
    ''' </summary>
    Private mAllowEdit As Integer = 1
    Private mLUTable As String
    Private mLUKeyField As String
    Private mLUDispField As String
    Private mValue As String
    Private mApWebFields As ApWebFields
    Private mFieldOrder As Integer = -1
    Private bConstValue As Boolean = False

    Public Property ConstValue() As Boolean
        Get
            Return bConstValue
        End Get
        Set(ByVal Value As Boolean)
            bConstValue = Value
        End Set
    End Property


    Public Property FieldOrder() As Integer
        Get
            Return mFieldOrder
        End Get
        Set(ByVal Value As Integer)
            mFieldOrder = Value
        End Set
    End Property


    Public Property Value() As String
        Get
            Return mValue
        End Get
        Set(ByVal Value As String)
            mValue = Value
        End Set
    End Property
    Public Property AllowEdit() As Integer
        Get
            Return mAllowEdit
        End Get
        Set(ByVal Value As Integer)
            mAllowEdit = Value
        End Set
    End Property
    Public Property LUTable() As String
        Get
            Return mLUTable
        End Get
        Set(ByVal Value As String)
            mLUTable = Value
        End Set
    End Property

    Public Property LUKeyField() As String
        Get
            Return mLUKeyField
        End Get
        Set(ByVal Value As String)
            mLUKeyField = Value
        End Set
    End Property

    Public Property LUDispField() As String
        Get
            Return mLUDispField
        End Get
        Set(ByVal Value As String)
            mLUDispField = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal Value As Integer)
            mIndex = Value
        End Set
    End Property

    Public Property ToIndex() As Integer
        Get
            Return mToIndex
        End Get
        Set(ByVal Value As Integer)
            mToIndex = Value
        End Set
    End Property


    Public Property ApWebFields() As ApWebFields
        Get
            Return Me.mApWebFields
        End Get
        Set(ByVal Value As ApWebFields)
            Me.mApWebFields = Value
        End Set
    End Property

    Public Property ExtraParams() As String
        Get
            Return mExtraParams
        End Get
        Set(ByVal Value As String)
            mExtraParams = Value
        End Set
    End Property
    ''' <summary>
    ''' When empty, Desc copies Name into the backing field at the first read. A later change to
    ''' Name does not reach Desc.
    ''' </summary>
    Public Property Desc() As String
        Get
            If mDesc = "" Then
                mDesc = Name
            End If
            Return mDesc
        End Get
        Set(ByVal Value As String)
            mDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' Same one-time fallback to Name as Desc, so FieldAlias, Desc and Name can all end up holding
    ''' TagName's text.
    ''' </summary>
    Public Property FieldAlias() As String
        Get
            If mAlias = "" Then
                mAlias = Name
            End If
            Return mAlias
        End Get
        Set(ByVal Value As String)
            mAlias = Value
        End Set
    End Property


    ''' <summary>
    ''' Name and TagName fall back to each other: with TagName "FLOW" and Name empty, reading Name
    ''' stores "FLOW" in mName. If both are empty, both stay "".
    ''' </summary>
    Public Property Name() As String
        Get
            If mName = "" Then
                mName = mTagName
            End If
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property TagName() As String
        Get
            If mTagName = "" Then
                mTagName = mName
            End If
            Return mTagName
        End Get
        Set(ByVal Value As String)
            mTagName = Value
        End Set
    End Property

    ''' <summary>
    ''' Packs Type and MenuType into one sort key, which keeps types apart only while MenuType stays
    ''' in 0..9. Type 2 with MenuType 3 gives 23, but MenuType 12 gives 32, equal to Type 3 with
    ''' MenuType 2.
    ''' </summary>
    Public ReadOnly Property Order() As Integer
        Get
            Return mType * 10 + mMenuType
        End Get
    End Property

    Public Property Type() As Integer
        Get
            Return mType
        End Get
        Set(ByVal Value As Integer)
            mType = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds an element named after the runtime type and fills it from every public property and
    ''' field. It attaches the element under pNodeParent, or as the document root when pNodeParent
    ''' is Nothing, and returns it, or Nothing if any step outside the per-member catches throws.
    ''' </summary>
    Public Function ToXMLNode(ByRef pXMLDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As System.Xml.XmlNode
        Dim pNode As XmlNode
        Dim pElement As XmlElement
        Dim pAttribute As XmlAttribute
        Dim pMember As MemberInfo
        Dim memberName As String
        Dim PropValue As String = ""
        Dim o As Object = Nothing

        Try
            ' A subclass writes its own type name, which LoadXMLNode later turns back into a type
            ' through Type.GetType.
            pElement = pXMLDoc.CreateElement(Me.GetType.Name)

            Try

                ' layer properties
                For Each pMember In Me.GetType.GetMembers()

                    ' Read-only members such as Order are written too; LoadXMLNode later skips
                    ' them because they cannot be written.
                    memberName = pMember.Name
                    ' if property then save the value.
                    If (pMember.MemberType = MemberTypes.Property) Or (pMember.MemberType = MemberTypes.Field) Then
                        ' A member whose getter or conversion throws is skipped, and the element
                        ' is still returned without that attribute.
                        Try
                            If pMember.MemberType = MemberTypes.Property Then
                                o = Me.GetType.GetProperty(memberName).GetValue(Me, Nothing)
                            ElseIf pMember.MemberType = MemberTypes.Field Then
                                o = Me.GetType.GetField(memberName).GetValue(Me)
                            End If
                            ' Reading Name, Desc, FieldAlias or Text here runs their fallbacks, so
                            ' the saved attributes hold the filled values, and the object itself
                            ' keeps them afterwards.
                            If Not ApConfigBasic.IsTypeObject(o, PropValue) Then
                                pAttribute = pXMLDoc.CreateAttribute(memberName)
                                pAttribute.Value = PropValue
                                pElement.Attributes.Append(pAttribute)
                            ElseIf o IsNot Nothing Then '== object
                                ' A nested object writes its element as a child of this element,
                                ' not of pNodeParent.
                                Dim oParams(1) As Object
                                pNode = pElement
                                Dim oMethodInfo As MethodInfo = o.GetType.GetMethod(_ToXMLNode)
                                If Not oMethodInfo Is Nothing Then
                                    oParams(0) = pXMLDoc
                                    oParams(1) = pNode
                                    oMethodInfo.Invoke(o, BindingFlags.Instance, Nothing, oParams, Nothing)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If


                Next 'pMember

            Catch ex As Exception

            End Try

            pNode = pElement

            ' XmlDocument accepts only one root element, so with pNodeParent Nothing this works
            ' only on a document that has no root yet; otherwise the outer catch returns Nothing.
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pXMLDoc.AppendChild(pNode)
            End If

            Return pNode

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Applies each attribute to the public property, or failing that the public field, of the same
    ''' name, then rebuilds each child element as an object. It returns False only when the whole
    ''' pass fails, and values already set stay set.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean

        Dim pAttribute As XmlAttribute
        Dim pPropInfo As PropertyInfo
        Dim pType As Type = Me.GetType
        Dim Params(0) As Object
        Dim DispIDs(0) As Integer
        Dim ChildNode As XmlNode

        Try

            pType = Me.GetType

            'process attributes (properties and fields)
            Dim pFieldInfo1 As FieldInfo
            ' Each attribute is handled in its own Try, so one bad value, such as "abc" for an
            ' Integer, skips only that attribute.
            For Each pAttribute In pNode.Attributes

                Try


                    ' check to see if it is a field or a property
                    pPropInfo = Me.GetType.GetProperty(pAttribute.Name)
                    Params(0) = pAttribute.Value
                    Dim vTypeName As String

                    If Not pPropInfo Is Nothing Then
                        ' It is property. Break Loop. Dont check for field
                        If Not pPropInfo.CanWrite Then Continue For
                        Try
                            ' Conversion is chosen by the CLR type name, so properties of other
                            ' types, ApWebFields among them, are not set from attributes.
                            vTypeName = pPropInfo.PropertyType.Name
                            Select Case vTypeName

                                Case "Object"
                                    pType.InvokeMember(pAttribute.Name, BindingFlags.SetProperty, Nothing, Me, Params, Nothing)
                                Case "String"
                                    pPropInfo.SetValue(Me, pAttribute.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pPropInfo.SetValue(Me, CInt(pAttribute.Value), Nothing)
                                Case "Single"
                                    pPropInfo.SetValue(Me, CSng(pAttribute.Value), Nothing)
                                Case "Double", "Decimal"
                                    pPropInfo.SetValue(Me, CDbl(pAttribute.Value), Nothing)
                                Case "DateTime"
                                    pPropInfo.SetValue(Me, CDate(pAttribute.Value), Nothing)
                                Case "Boolean"
                                    pPropInfo.SetValue(Me, CBool(pAttribute.Value), Nothing)
                            End Select

                        Catch ex As Exception

                        End Try

                        ' A writable property with this name wins even when its conversion failed,
                        ' so a same-named field is never tried.
                        Continue For 'in the for loop

                    End If

                    ' Reached only when no public property matches; ApWebField itself declares no
                    ' public fields, so this serves classes that do.
                    pFieldInfo1 = Me.GetType.GetField(pAttribute.Name)
                    If Not pFieldInfo1 Is Nothing Then
                        Try
                            Select Case pFieldInfo1.FieldType.Name
                                Case "Object"
                                    pType.InvokeMember(pAttribute.Name, BindingFlags.SetField, Nothing, Me, Params, Nothing)
                                Case "String"
                                    pFieldInfo1.SetValue(Me, pAttribute.Value)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pFieldInfo1.SetValue(Me, CInt(pAttribute.Value))
                                Case "Single"
                                    pFieldInfo1.SetValue(Me, CSng(pAttribute.Value))
                                Case "Double", "Decimal"
                                    pFieldInfo1.SetValue(Me, CDbl(pAttribute.Value))
                                Case "DateTime"
                                    pFieldInfo1.SetValue(Me, CDate(pAttribute.Value))
                                Case "Boolean"
                                    pFieldInfo1.SetValue(Me, CBool(pAttribute.Value))
                            End Select

                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            Next

            'process child nodes
            If pNode.HasChildNodes Then
                Dim pMethodInfo As MethodInfo
                Dim pClassObj As Object

                For Each ChildNode In pNode.ChildNodes
                    Try
                        ' Type.GetType with a bare name usually returns Nothing, and
                        ' CreateInstance then throws, which leads to the retry with the
                        ' application prefix.
                        pClassObj = Activator.CreateInstance(System.Type.GetType(ChildNode.Name))
                    Catch ex As Exception
                        ' If the prefixed name also fails, the exception leaves this Catch and the
                        ' outer handler returns False. This happens, for example, for a child that
                        ' is not an element, whose Name is "#text".
                        pClassObj = Activator.CreateInstance(System.Type.GetType(ApConfigBasic.GetAppNameBase() & "." & ChildNode.Name))
                    End Try
                    If Not pClassObj Is Nothing Then
                        pMethodInfo = pClassObj.GetType.GetMethod(_LoadXMLNode)
                        If Not pMethodInfo Is Nothing Then
                            'invoke the method
                            Params(0) = ChildNode
                            pMethodInfo.Invoke(pClassObj, BindingFlags.Instance, Nothing, Params, Nothing)
                            'get property name
                            pPropInfo = pClassObj.GetType.GetProperty(_Name)
                            If Not pPropInfo Is Nothing Then
                                Dim sPropName As String
                                ' The child is stored in the property named by its own Name value,
                                ' not by its element name, so the two may differ.
                                sPropName = CStr(pPropInfo.GetValue(pClassObj, Nothing))

                                pPropInfo = Me.GetType.GetProperty(sPropName)
                                If Not pPropInfo Is Nothing Then
                                    Params(0) = pClassObj
                                    pType.InvokeMember(sPropName, BindingFlags.SetProperty, Nothing, Me, Params, Nothing)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Declared with Overloads rather than Overrides, so this runs only when called through an
    ''' ApWebField-typed reference.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return Desc
    End Function

    ''' <summary>
    ''' Reading Text can set Desc: with Name, TagName and Desc all empty and Value "5", Text returns
    ''' "5" and keeps it as Desc.
    ''' </summary>
    Public Property Text() As String
        Get
            If Desc = "" Then
                Desc = Value
            End If
            Return Desc
        End Get
        Set(ByVal Value As String)
            Desc = Value
        End Set
    End Property
    ''' <summary>
    ''' Copies only the members listed, ConstValue, FieldOrder, ToIndex, ExtraParams and MenuType
    ''' included; the ApWebFields value is assigned, not cloned.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Copies through the public getters, so the source's empty Name, Desc, FieldAlias and Text
        ' get filled by their fallbacks as a side effect. Assigning Text last sets Desc again to
        ' the value just copied.
        Dim pWebField As New ApWebField
        pWebField.Name = Me.Name
        pWebField.TagName = Me.TagName
        pWebField.FieldAlias = Me.FieldAlias
        pWebField.Desc = Me.Desc
        pWebField.Index = Me.Index
        pWebField.Value = Me.Value
        pWebField.ApWebFields = Me.ApWebFields
        pWebField.AllowEdit = Me.AllowEdit
        pWebField.Type = Me.Type
        pWebField.LUKeyField = Me.LUKeyField
        pWebField.LUTable = Me.LUTable
        pWebField.LUDispField = Me.LUDispField
        pWebField.ToIndex = Me.ToIndex
        pWebField.ExtraParams = Me.ExtraParams
        pWebField.FieldOrder = Me.FieldOrder
        pWebField.ConstValue = Me.ConstValue
        ' MenuType has no public property, so neither ToXMLNode nor LoadXMLNode carries it; Clone
        ' reaches the private field directly.
        pWebField.mMenuType = Me.mMenuType
        pWebField.Text = Me.Text
        pWebField.Value = Me.Value
        Return pWebField
    End Function

    ''' <summary>
    ''' Returns True with s = "" when o is Nothing or CStr cannot convert o, for example a class
    ''' instance. It also returns True when o is a plain System.Object. Otherwise it puts the text
    ''' in s and returns False: 5 gives "5" and False.
    ''' </summary>
    Public Shared Function IsTypeObject(ByVal o As Object, ByRef s As String) As Boolean
        Try
            If o.GetType.Name = "Object" Then
                Return True
            Else
                s = CStr(o)
                Return False
            End If
        Catch ex As Exception
            s = ""
            Return True
        End Try
    End Function

End Class
