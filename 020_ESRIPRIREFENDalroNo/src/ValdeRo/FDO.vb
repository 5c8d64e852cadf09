' Describes table fields and their attached value rules as XML-serializable data. A Field carries
' a name, a type and size settings, and may also hold a GeometryDef, a RasterDef and a Domain.
' Domain is abstract, and the serializer picks the concrete class from the xsi:type on the
' element, limited to the types listed on Domain. Several optional value-type settings are paired
' with a Specified flag: the flag decides whether the value is written at all, and the serializer
' sets it to True when the element is read. No member validates its value or links it to another
' member, so consistency is up to whoever fills these objects.
Namespace ValdeRo
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class Field

    ''' <summary>
    ''' Name is a reference type, so Nothing omits the element on write and an absent element reads
    ''' back as Nothing.
    ''' </summary>
    Private nameField As String

    ''' <summary>
    ''' Type is always written because it has no Specified companion. No member ties it to the size
    ''' settings or to which definition objects are set.
    ''' </summary>
    Private typeField As esriFieldType

    ''' <summary>
    ''' IsNullable has no Specified flag, so False is written explicitly rather than omitted, unlike
    ''' Required, Editable and DomainFixed below.
    ''' </summary>
    Private isNullableField As Boolean

    ''' <summary>
    ''' Length, Precision and Scale are always written, even when zero, so a reader cannot tell an
    ''' unset size from a real zero.
    ''' </summary>
    Private lengthField As Integer

    Private precisionField As Integer

    Private scaleField As Integer

    ''' <summary>
    ''' Each of the three flags from here on has a Specified partner, and a flag is written only
    ''' while its partner is True. Setting Required = True on its own produces no element until
    ''' RequiredSpecified is also set.
    ''' </summary>
    Private requiredField As Boolean

    ''' <summary>
    ''' The serializer finds this partner by the Required name plus the word Specified, so renaming
    ''' either member breaks the link between them.
    ''' </summary>
    Private requiredFieldSpecified As Boolean

    Private editableField As Boolean

    Private editableFieldSpecified As Boolean

    Private domainFixedField As Boolean

    Private domainFixedFieldSpecified As Boolean

    Private geometryDefField As GeometryDef

    Private aliasNameField As String

    Private modelNameField As String

    ''' <summary>
    ''' This default is typed as Object. A primitive value such as an Integer or a String is written
    ''' with an xsi:type attribute naming its XML type, so it reads back as the same .NET type. A
    ''' type the serializer does not know cannot be written at all.
    ''' </summary>
    Private defaultValueField As Object

    ''' <summary>
    ''' Domain is declared as the abstract type, so when it is set it holds one of the subclasses,
    ''' and the element carries an xsi:type naming which one.
    ''' </summary>
    Private domainField As Domain

    Private rasterDefField As RasterDef

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Type() As esriFieldType
        Get
            Return Me.typeField
        End Get
        Set(ByVal value As esriFieldType)
            Me.typeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property IsNullable() As Boolean
        Get
            Return Me.isNullableField
        End Get
        Set(ByVal value As Boolean)
            Me.isNullableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Length() As Integer
        Get
            Return Me.lengthField
        End Get
        Set(ByVal value As Integer)
            Me.lengthField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Precision() As Integer
        Get
            Return Me.precisionField
        End Get
        Set(ByVal value As Integer)
            Me.precisionField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Scale() As Integer
        Get
            Return Me.scaleField
        End Get
        Set(ByVal value As Integer)
            Me.scaleField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Required() As Boolean
        Get
            Return Me.requiredField
        End Get
        Set(ByVal value As Boolean)
            Me.requiredField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property RequiredSpecified() As Boolean
        Get
            ' This flag is marked XmlIgnore, so it never appears as an element itself. It only
            ' controls whether Required is written, and the serializer sets it True when it reads
            ' a Required element.
            Return Me.requiredFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.requiredFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Editable() As Boolean
        Get
            ' Read without its Specified flag, this value says nothing about presence: a missing
            ' element and an explicit False both yield False here. Check EditableSpecified to tell
            ' the two apart.
            Return Me.editableField
        End Get
        Set(ByVal value As Boolean)
            Me.editableField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property EditableSpecified() As Boolean
        Get
            Return Me.editableFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.editableFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property DomainFixed() As Boolean
        Get
            Return Me.domainFixedField
        End Get
        Set(ByVal value As Boolean)
            Me.domainFixedField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property DomainFixedSpecified() As Boolean
        Get
            Return Me.domainFixedFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.domainFixedFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GeometryDef() As GeometryDef
        Get
            ' GeometryDef and RasterDef are independent of each other. Both may be set at once,
            ' and neither setter clears the other.
            Return Me.geometryDefField
        End Get
        Set(ByVal value As GeometryDef)
            Me.geometryDefField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property AliasName() As String
        Get
            Return Me.aliasNameField
        End Get
        Set(ByVal value As String)
            Me.aliasNameField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property ModelName() As String
        Get
            Return Me.modelNameField
        End Get
        Set(ByVal value As String)
            Me.modelNameField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property DefaultValue() As Object
        Get
            ' The value comes back exactly as stored. After reading XML it holds whatever .NET
            ' type the xsi:type mapped to, so test its type before casting it.
            Return Me.defaultValueField
        End Get
        Set(ByVal value As Object)
            Me.defaultValueField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Domain() As Domain
        Get
            Return Me.domainField
        End Get
        Set(ByVal value As Domain)
            Me.domainField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property RasterDef() As RasterDef
        Get
            Return Me.rasterDefField
        End Get
        Set(ByVal value As RasterDef)
            Me.rasterDefField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class GeometryDef

    ''' <summary>
    ''' AvgNumPoints, GeometryType, HasM and HasZ are always written, while the three grid sizes are
    ''' optional through their Specified flags.
    ''' </summary>
    Private avgNumPointsField As Integer

    Private geometryTypeField As esriGeometryType

    Private hasMField As Boolean

    Private hasZField As Boolean

    ''' <summary>
    ''' When this is Nothing, the element is omitted.
    ''' </summary>
    Private spatialReferenceField As SpatialReference

    ''' <summary>
    ''' Each of the three grid sizes has its own Specified flag, so any subset can be sent. With
    ''' GridSize0Specified True and the other two flags False, only GridSize0 is written, even if
    ''' GridSize1 holds 2.5.
    ''' </summary>
    Private gridSize0Field As Double

    Private gridSize0FieldSpecified As Boolean

    Private gridSize1Field As Double

    Private gridSize1FieldSpecified As Boolean

    Private gridSize2Field As Double

    Private gridSize2FieldSpecified As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property AvgNumPoints() As Integer
        Get
            Return Me.avgNumPointsField
        End Get
        Set(ByVal value As Integer)
            Me.avgNumPointsField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GeometryType() As esriGeometryType
        Get
            Return Me.geometryTypeField
        End Get
        Set(ByVal value As esriGeometryType)
            Me.geometryTypeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property HasM() As Boolean
        Get
            Return Me.hasMField
        End Get
        Set(ByVal value As Boolean)
            Me.hasMField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property HasZ() As Boolean
        Get
            Return Me.hasZField
        End Get
        Set(ByVal value As Boolean)
            Me.hasZField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property SpatialReference() As SpatialReference
        Get
            Return Me.spatialReferenceField
        End Get
        Set(ByVal value As SpatialReference)
            Me.spatialReferenceField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GridSize0() As Double
        Get
            Return Me.gridSize0Field
        End Get
        Set(ByVal value As Double)
            ' Setting a grid size does not set its Specified flag. A caller who assigns GridSize1
            ' = 10 without also setting GridSize1Specified = True sends nothing for it.
            Me.gridSize0Field = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property GridSize0Specified() As Boolean
        Get
            Return Me.gridSize0FieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.gridSize0FieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GridSize1() As Double
        Get
            Return Me.gridSize1Field
        End Get
        Set(ByVal value As Double)
            Me.gridSize1Field = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property GridSize1Specified() As Boolean
        Get
            Return Me.gridSize1FieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.gridSize1FieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GridSize2() As Double
        Get
            Return Me.gridSize2Field
        End Get
        Set(ByVal value As Double)
            Me.gridSize2Field = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property GridSize2Specified() As Boolean
        Get
            Return Me.gridSize2FieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.gridSize2FieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Abstract base for value rules, holding the settings its subclasses share: a name, the field type
''' the rule applies to, merge and split policies, a description and an owner. The XmlInclude
''' entries let the serializer read and write the listed derived types wherever a Domain is
''' declared. A new subclass must be added here, or writing it through a Domain reference fails.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(Global.ESRI.PRIREFEN.DalroNo.ValdeRo.CodedValueDomain)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(Global.ESRI.PRIREFEN.DalroNo.ValdeRo.BitMaskCodedValueDomain)),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(Global.ESRI.PRIREFEN.DalroNo.ValdeRo.RangeDomain))>  _
Public MustInherit Class Domain

    ''' <summary>
    ''' Subclass data, such as RangeDomain's bounds, lives in the subclasses, and the serializer
    ''' writes it after these base elements.
    ''' </summary>
    Private domainNameField As String

    ''' <summary>
    ''' FieldType is stored apart from any Field that uses the domain, and no member here compares
    ''' it with Field.Type.
    ''' </summary>
    Private fieldTypeField As esriFieldType

    ''' <summary>
    ''' The merge and split policies are enums with no Specified flag, so both are always written
    ''' and default to the enum's zero value when unset.
    ''' </summary>
    Private mergePolicyField As esriMergePolicyType

    Private splitPolicyField As esriSplitPolicyType

    Private descriptionField As String

    Private ownerField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property DomainName() As String
        Get
            Return Me.domainNameField
        End Get
        Set(ByVal value As String)
            Me.domainNameField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property FieldType() As esriFieldType
        Get
            Return Me.fieldTypeField
        End Get
        Set(ByVal value As esriFieldType)
            Me.fieldTypeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property MergePolicy() As esriMergePolicyType
        Get
            Return Me.mergePolicyField
        End Get
        Set(ByVal value As esriMergePolicyType)
            Me.mergePolicyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property SplitPolicy() As esriSplitPolicyType
        Get
            Return Me.splitPolicyField
        End Get
        Set(ByVal value As esriSplitPolicyType)
            Me.splitPolicyField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Owner() As String
        Get
            Return Me.ownerField
        End Get
        Set(ByVal value As String)
            Me.ownerField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class RangeDomain
    Inherits Domain

    ''' <summary>
    ''' The bounds are typed as Object so they can hold whatever type the field uses. Each is
    ''' written with an xsi:type, so a Double stays a Double on read. No order between them is
    ''' enforced, so MinValue may exceed MaxValue. Either bound may be Nothing, which omits its
    ''' element.
    ''' </summary>
    Private maxValueField As Object

    Private minValueField As Object

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property MaxValue() As Object
        Get
            Return Me.maxValueField
        End Get
        Set(ByVal value As Object)
            Me.maxValueField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property MinValue() As Object
        Get
            Return Me.minValueField
        End Get
        Set(ByVal value As Object)
            Me.minValueField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class RasterDef

    ''' <summary>
    ''' Description is omitted when Nothing. IsByRef is optional through IsByRefSpecified, so an
    ''' unset flag sends no element rather than False.
    ''' </summary>
    Private descriptionField As String

    Private isByRefField As Boolean

    Private isByRefFieldSpecified As Boolean

    ''' <summary>
    ''' This SpatialReference is separate from the one a GeometryDef on the same Field may hold.
    ''' </summary>
    Private spatialReferenceField As SpatialReference

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property IsByRef() As Boolean
        Get
            Return Me.isByRefField
        End Get
        Set(ByVal value As Boolean)
            Me.isByRefField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property IsByRefSpecified() As Boolean
        Get
            Return Me.isByRefFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.isByRefFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property SpatialReference() As SpatialReference
        Get
            Return Me.spatialReferenceField
        End Get
        Set(ByVal value As SpatialReference)
            Me.spatialReferenceField = value
        End Set
    End Property
End Class
End Namespace
