' Defines XML-serializable data classes for WaterML 1.0 time-series content, plus the completion
' arguments for asynchronous web-service calls. XmlSerializer maps every property not marked
' XmlIgnore to an attribute, a child element or the element's text, according to its attribute;
' properties with no mapping attribute become child elements named after the property. An optional
' value-typed item is paired with a Specified flag marked XmlIgnore: the serializer sets the flag
' when it reads the item and checks it before writing, so a caller must set both.
' TsValuesSingleVariableType holds the repeated elements of one series, and each data point in it
' is a ValueSingleVariable. The event-argument classes keep the result array of a finished call
' and return its first element only after rethrowing any error or cancellation.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace edu.sdsc.water
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class TsValuesSingleVariableType
        
        ''' <summary>
        ''' Holds the series' data points. The property is mapped with XmlElement rather than
        ''' XmlArray, so each entry is written as a sibling value element directly inside the series
        ''' element, with no wrapping element. Nothing writes no value elements, and reading builds
        ''' the array from the value children in the order they appear.
        ''' </summary>
        Private valueField() As ValueSingleVariable
        
        ''' <summary>
        ''' The qualifier, qualityControlLevel, method, source and offset arrays follow the same
        ''' rule of repeated elements with no wrapper. Nothing in these classes links an entry here
        ''' to a value's methodID, sourceID or offsetTypeID attribute, so whoever fills both sides
        ''' must keep them consistent.
        ''' </summary>
        Private qualifierField() As qualifier
        
        Private qualityControlLevelField() As qualityControlLevel
        
        Private methodField() As MethodType
        
        ''' <summary>
        ''' Entries are written in array order, so reordering the array reorders the source elements
        ''' in the output document.
        ''' </summary>
        Private sourceField() As SourceType
        
        Private offsetField() As OffsetType
        
        ''' <summary>
        ''' A Boolean starts as False, so the value alone cannot separate an explicit false from a
        ''' missing attribute; the Specified flag below carries that difference.
        ''' </summary>
        Private timeZoneShiftAppliedField As Boolean
        
        ''' <summary>
        ''' XmlSerializer sets this to True when the attribute is present on input. A caller who
        ''' assigns timeZoneShiftApplied must also set this to True, or the attribute is dropped on
        ''' output, even when the value is True.
        ''' </summary>
        Private timeZoneShiftAppliedFieldSpecified As Boolean
        
        ''' <summary>
        ''' The schema type is normalizedString, which by XML Schema rules has no carriage returns,
        ''' line feeds or tabs. The field stores whatever string it is given, and Nothing leaves the
        ''' attribute off.
        ''' </summary>
        Private unitsAbbreviationField As String
        
        ''' <summary>
        ''' The schema type is token: no leading or trailing spaces, no runs of spaces, and no line
        ''' breaks or tabs. The class does not enforce any of this.
        ''' </summary>
        Private unitsCodeField As String
        
        ''' <summary>
        ''' An enum field starts at its zero value, so unitsTypeSpecified, not the value, decides
        ''' whether the attribute appears at all.
        ''' </summary>
        Private unitsTypeField As UnitsTypeEnum
        
        Private unitsTypeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Kept as text although the schema type is nonNegativeInteger. Nothing here parses the
        ''' count or compares it with the length of the value array, so a caller must convert it,
        ''' and Nothing leaves the attribute off.
        ''' </summary>
        Private countField As String
        
        ''' <summary>
        ''' The initializer matches the DefaultValue(false) on the property. XmlSerializer therefore
        ''' omits the attribute while it is False, and a document without the attribute reads back
        ''' as False. Changing the initializer without the attribute, or the other way round, would
        ''' make a round trip change the value.
        ''' </summary>
        Private unitsAreConvertedField As Boolean = False
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("value")>  _
        Public Property value() As ValueSingleVariable()
            Get
                ' Returns the array itself, not a copy, so a caller who changes its elements
                ' changes what is later serialized.
                Return Me.valueField
            End Get
            Set
                ' Inside Set, the implicit parameter is also named value and shadows this
                ' property, so this line stores the incoming array rather than reading the
                ' property.
                Me.valueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("qualifier")>  _
        Public Property qualifier() As qualifier()
            Get
                Return Me.qualifierField
            End Get
            Set
                Me.qualifierField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("qualityControlLevel")>  _
        Public Property qualityControlLevel() As qualityControlLevel()
            Get
                ' Returns the array of qualityControlLevel objects, a class type, unlike the
                ' same-named attribute on ValueSingleVariable, which holds a
                ' QualityControlLevelEnum.
                Return Me.qualityControlLevelField
            End Get
            Set
                Me.qualityControlLevelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("method")>  _
        Public Property method() As MethodType()
            Get
                Return Me.methodField
            End Get
            Set
                Me.methodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("source")>  _
        Public Property source() As SourceType()
            Get
                Return Me.sourceField
            End Get
            Set
                Me.sourceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("offset")>  _
        Public Property offset() As OffsetType()
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property timeZoneShiftApplied() As Boolean
            Get
                ' Returns the stored flag even when timeZoneShiftAppliedSpecified is False, in
                ' which case the False it returns is only the default.
                Return Me.timeZoneShiftAppliedField
            End Get
            Set
                Me.timeZoneShiftAppliedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property timeZoneShiftAppliedSpecified() As Boolean
            Get
                Return Me.timeZoneShiftAppliedFieldSpecified
            End Get
            Set
                Me.timeZoneShiftAppliedFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
        Public Property unitsAbbreviation() As String
            Get
                Return Me.unitsAbbreviationField
            End Get
            Set
                Me.unitsAbbreviationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="token")>  _
        Public Property unitsCode() As String
            Get
                Return Me.unitsCodeField
            End Get
            Set
                Me.unitsCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property unitsType() As UnitsTypeEnum
            Get
                ' Returns the stored member even when unitsTypeSpecified is False, so readers
                ' should check the flag before relying on this value.
                Return Me.unitsTypeField
            End Get
            Set
                Me.unitsTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property unitsTypeSpecified() As Boolean
            Get
                ' XmlIgnore keeps this flag out of the document; it only steers whether unitsType
                ' is written and records whether unitsType was read.
                Return Me.unitsTypeFieldSpecified
            End Get
            Set
                Me.unitsTypeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="nonNegativeInteger")>  _
        Public Property count() As String
            Get
                ' Returns the raw attribute text, for example "12". A caller must parse it, and an
                ' empty or non-numeric string passes through unchanged.
                Return Me.countField
            End Get
            Set
                Me.countField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(),  _
         System.ComponentModel.DefaultValueAttribute(false)>  _
        Public Property unitsAreConverted() As Boolean
            Get
                Return Me.unitsAreConvertedField
            End Get
            Set
                Me.unitsAreConvertedField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class ValueSingleVariable
        
        ''' <summary>
        ''' Stored as one attribute string rather than as qualifier objects. Nothing here ties it to
        ''' the qualifier entries of the enclosing series.
        ''' </summary>
        Private qualifiersField As String
        
        ''' <summary>
        ''' Used only when censorCodeSpecified is True. Otherwise the enum's zero value sits here
        ''' and is not written.
        ''' </summary>
        Private censorCodeField As CensorCodeEnum
        
        Private censorCodeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Has no Specified companion, so it is always written. A Date that was never assigned goes
        ''' out as the minimum Date value rather than being left off.
        ''' </summary>
        Private dateTimeField As Date
        
        ''' <summary>
        ''' An enum-valued attribute. The class-typed qualityControlLevel array on the series is a
        ''' separate structure that shares only the name.
        ''' </summary>
        Private qualityControlLevelField As QualityControlLevelEnum
        
        Private qualityControlLevelFieldSpecified As Boolean
        
        ''' <summary>
        ''' Example: methodID set to 5 while methodIDSpecified stays False writes no methodID
        ''' attribute. Reading methodID="5" sets this to 5 and methodIDSpecified to True.
        ''' </summary>
        Private methodIDField As Integer
        
        Private methodIDFieldSpecified As Boolean
        
        ''' <summary>
        ''' Like methodID, an unset sourceID reads as 0, so check sourceIDSpecified before treating
        ''' 0 as a real identifier.
        ''' </summary>
        Private sourceIDField As Integer
        
        Private sourceIDFieldSpecified As Boolean
        
        ''' <summary>
        ''' Used only when accuracyStdDevSpecified is True. A real deviation of 0.0 also needs the
        ''' flag set to be written.
        ''' </summary>
        Private accuracyStdDevField As Double
        
        Private accuracyStdDevFieldSpecified As Boolean
        
        ''' <summary>
        ''' Paired with codedVocabularySpecified, so three states can be told apart: True, False,
        ''' and absent.
        ''' </summary>
        Private codedVocabularyField As Boolean
        
        Private codedVocabularyFieldSpecified As Boolean
        
        ''' <summary>
        ''' A plain string attribute with no Specified flag; Nothing leaves it off the element.
        ''' </summary>
        Private codedVocabularyTermField As String
        
        ''' <summary>
        ''' Follows the same value-plus-flag rule as methodID and sourceID.
        ''' </summary>
        Private sampleIDField As Integer
        
        Private sampleIDFieldSpecified As Boolean
        
        ''' <summary>
        ''' Double here, while OffsetType.offsetValue is a Single, so copying between the two loses
        ''' precision in one direction.
        ''' </summary>
        Private offsetValueField As Double
        
        Private offsetValueFieldSpecified As Boolean
        
        ''' <summary>
        ''' Written only when offsetTypeIDSpecified is True.
        ''' </summary>
        Private offsetTypeIDField As Integer
        
        Private offsetTypeIDFieldSpecified As Boolean
        
        ''' <summary>
        ''' The offsetDescription and offset unit strings on this element have no Specified flags;
        ''' each is written only when it is not Nothing.
        ''' </summary>
        Private offsetDescriptionField As String
        
        Private offsetUnitsAbbreviationField As String
        
        Private offsetUnitsCodeField As String
        
        ''' <summary>
        ''' The schema type is normalizedString, like oid on qualifier and qualityControlLevel.
        ''' </summary>
        Private oidField As String
        
        ''' <summary>
        ''' Written only when metadataDateTimeSpecified is True, unlike dateTime, which is always
        ''' written.
        ''' </summary>
        Private metadataDateTimeField As Date
        
        Private metadataDateTimeFieldSpecified As Boolean
        
        ''' <summary>
        ''' The numeric reading is the element's text, not an attribute. It is held as a Decimal, so
        ''' text such as 0.035 is stored exactly, which a Double could not do.
        ''' </summary>
        Private valueField As Decimal
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property qualifiers() As String
            Get
                Return Me.qualifiersField
            End Get
            Set
                Me.qualifiersField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property censorCode() As CensorCodeEnum
            Get
                ' Returns the zero enum value when the attribute was absent; censorCodeSpecified
                ' is the only way to tell.
                Return Me.censorCodeField
            End Get
            Set
                Me.censorCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property censorCodeSpecified() As Boolean
            Get
                Return Me.censorCodeFieldSpecified
            End Get
            Set
                Me.censorCodeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dateTime() As Date
            Get
                ' Returns the minimum Date value when no dateTime was read or assigned.
                Return Me.dateTimeField
            End Get
            Set
                Me.dateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property qualityControlLevel() As QualityControlLevelEnum
            Get
                Return Me.qualityControlLevelField
            End Get
            Set
                Me.qualityControlLevelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property qualityControlLevelSpecified() As Boolean
            Get
                Return Me.qualityControlLevelFieldSpecified
            End Get
            Set
                Me.qualityControlLevelFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property methodID() As Integer
            Get
                ' Returns 0 for an absent attribute, the same as an explicit methodID of 0; only
                ' methodIDSpecified distinguishes the two.
                Return Me.methodIDField
            End Get
            Set
                Me.methodIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property methodIDSpecified() As Boolean
            Get
                Return Me.methodIDFieldSpecified
            End Get
            Set
                Me.methodIDFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property sourceID() As Integer
            Get
                Return Me.sourceIDField
            End Get
            Set
                Me.sourceIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property sourceIDSpecified() As Boolean
            Get
                Return Me.sourceIDFieldSpecified
            End Get
            Set
                Me.sourceIDFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property accuracyStdDev() As Double
            Get
                Return Me.accuracyStdDevField
            End Get
            Set
                Me.accuracyStdDevField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property accuracyStdDevSpecified() As Boolean
            Get
                Return Me.accuracyStdDevFieldSpecified
            End Get
            Set
                Me.accuracyStdDevFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property codedVocabulary() As Boolean
            Get
                Return Me.codedVocabularyField
            End Get
            Set
                Me.codedVocabularyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property codedVocabularySpecified() As Boolean
            Get
                Return Me.codedVocabularyFieldSpecified
            End Get
            Set
                Me.codedVocabularyFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property codedVocabularyTerm() As String
            Get
                Return Me.codedVocabularyTermField
            End Get
            Set
                Me.codedVocabularyTermField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property sampleID() As Integer
            Get
                Return Me.sampleIDField
            End Get
            Set
                Me.sampleIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property sampleIDSpecified() As Boolean
            Get
                Return Me.sampleIDFieldSpecified
            End Get
            Set
                Me.sampleIDFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetValue() As Double
            Get
                ' The Double offset as read. A missing attribute gives 0.0 with
                ' offsetValueSpecified False.
                Return Me.offsetValueField
            End Get
            Set
                Me.offsetValueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property offsetValueSpecified() As Boolean
            Get
                Return Me.offsetValueFieldSpecified
            End Get
            Set
                Me.offsetValueFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetTypeID() As Integer
            Get
                Return Me.offsetTypeIDField
            End Get
            Set
                Me.offsetTypeIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property offsetTypeIDSpecified() As Boolean
            Get
                Return Me.offsetTypeIDFieldSpecified
            End Get
            Set
                Me.offsetTypeIDFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetDescription() As String
            Get
                Return Me.offsetDescriptionField
            End Get
            Set
                Me.offsetDescriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetUnitsAbbreviation() As String
            Get
                Return Me.offsetUnitsAbbreviationField
            End Get
            Set
                Me.offsetUnitsAbbreviationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetUnitsCode() As String
            Get
                Return Me.offsetUnitsCodeField
            End Get
            Set
                Me.offsetUnitsCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
        Public Property oid() As String
            Get
                Return Me.oidField
            End Get
            Set
                Me.oidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property metadataDateTime() As Date
            Get
                Return Me.metadataDateTimeField
            End Get
            Set
                Me.metadataDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property metadataDateTimeSpecified() As Boolean
            Get
                Return Me.metadataDateTimeFieldSpecified
            End Get
            Set
                Me.metadataDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Value() As Decimal
            Get
                ' Returns 0 when nothing was assigned, because a Decimal cannot be Nothing, and no
                ' Specified flag separates a real zero from an unset one.
                Return Me.valueField
            End Get
            Set
                ' VB names ignore case, so value here is the setter's implicit parameter, which
                ' shadows the property Value, and the incoming Decimal is stored.
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class qualifier
        
        ''' <summary>
        ''' The schema type is token. The code is an attribute here, but it is a child element in
        ''' QualifiersTypeQualifier.
        ''' </summary>
        Private qualifierCodeField As String
        
        ''' <summary>
        ''' A String with schema type integer, so the text is kept as written, for example "7". In
        ''' QualifiersTypeQualifier the same name is an Integer with a Specified flag.
        ''' </summary>
        Private qualifierIDField As String
        
        Private oidField As String
        
        Private metadataDateTimeField As Date
        
        Private metadataDateTimeFieldSpecified As Boolean
        
        Private networkField As String
        
        Private vocabularyField As String
        
        ''' <summary>
        ''' Written only when defaultSpecified is True. The property is named [default] in brackets
        ''' because Default is a VB keyword, and the attribute name stays default.
        ''' </summary>
        Private defaultField As Boolean
        
        Private defaultFieldSpecified As Boolean
        
        ''' <summary>
        ''' The element's text content, read and written as a string, so whitespace and empty text
        ''' are kept as given.
        ''' </summary>
        Private valueField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="token")>  _
        Public Property qualifierCode() As String
            Get
                Return Me.qualifierCodeField
            End Get
            Set
                Me.qualifierCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>  _
        Public Property qualifierID() As String
            Get
                Return Me.qualifierIDField
            End Get
            Set
                Me.qualifierIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
        Public Property oid() As String
            Get
                Return Me.oidField
            End Get
            Set
                Me.oidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property metadataDateTime() As Date
            Get
                Return Me.metadataDateTimeField
            End Get
            Set
                Me.metadataDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property metadataDateTimeSpecified() As Boolean
            Get
                Return Me.metadataDateTimeFieldSpecified
            End Get
            Set
                Me.metadataDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property network() As String
            Get
                Return Me.networkField
            End Get
            Set
                Me.networkField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property vocabulary() As String
            Get
                Return Me.vocabularyField
            End Get
            Set
                Me.vocabularyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property [default]() As Boolean
            Get
                ' The brackets escape the keyword. Callers write obj.default or obj.[default], and
                ' the XML attribute is still named default.
                Return Me.defaultField
            End Get
            Set
                Me.defaultField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property defaultSpecified() As Boolean
            Get
                Return Me.defaultFieldSpecified
            End Get
            Set
                Me.defaultFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class qualityControlLevel
        
        ''' <summary>
        ''' Mapped with XmlElement, so it travels as a child element holding normalizedString text,
        ''' while the other members of this class are attributes.
        ''' </summary>
        Private qualityControlLevelIDField As String
        
        ''' <summary>
        ''' A plain attribute string, not typed as token or integer, so any text round-trips
        ''' unchanged.
        ''' </summary>
        Private qualityControlLevelCodeField As String
        
        Private oidField As String
        
        Private metadataDateTimeField As Date
        
        Private metadataDateTimeFieldSpecified As Boolean
        
        Private networkField As String
        
        Private vocabularyField As String
        
        ''' <summary>
        ''' Same three-state rule as qualifier.default: True, False, or absent when defaultSpecified
        ''' is False.
        ''' </summary>
        Private defaultField As Boolean
        
        Private defaultFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")>  _
        Public Property qualityControlLevelID() As String
            Get
                ' Returns the child element's text. Nothing means no child element was present or
                ' none will be written.
                Return Me.qualityControlLevelIDField
            End Get
            Set
                Me.qualityControlLevelIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property qualityControlLevelCode() As String
            Get
                Return Me.qualityControlLevelCodeField
            End Get
            Set
                Me.qualityControlLevelCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
        Public Property oid() As String
            Get
                Return Me.oidField
            End Get
            Set
                Me.oidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property metadataDateTime() As Date
            Get
                Return Me.metadataDateTimeField
            End Get
            Set
                Me.metadataDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property metadataDateTimeSpecified() As Boolean
            Get
                Return Me.metadataDateTimeFieldSpecified
            End Get
            Set
                Me.metadataDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property network() As String
            Get
                Return Me.networkField
            End Get
            Set
                Me.networkField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property vocabulary() As String
            Get
                Return Me.vocabularyField
            End Get
            Set
                Me.vocabularyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property [default]() As Boolean
            Get
                Return Me.defaultField
            End Get
            Set
                Me.defaultField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property defaultSpecified() As Boolean
            Get
                Return Me.defaultFieldSpecified
            End Get
            Set
                Me.defaultFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class OffsetType
        
        ''' <summary>
        ''' Single precision. A value such as 0.1 is stored only to about seven significant digits.
        ''' </summary>
        Private offsetValueField As Single
        
        Private offsetDescriptionField As String
        
        ''' <summary>
        ''' A child element of type units. Nothing means no units element is written.
        ''' </summary>
        Private unitsField As units
        
        ''' <summary>
        ''' Starts as True to match DefaultValue(true). The element is omitted while the value is
        ''' True, and a document without it reads back True, so only False ever appears in the
        ''' output.
        ''' </summary>
        Private offsetIsVerticalField As Boolean = True
        
        ''' <summary>
        ''' Written as a child element only when offsetHorizDirectionDegreesSpecified is True. No
        ''' range is enforced, so values outside 0 to 359 pass through.
        ''' </summary>
        Private offsetHorizDirectionDegreesField As Integer
        
        Private offsetHorizDirectionDegreesFieldSpecified As Boolean
        
        ''' <summary>
        ''' The only attribute on this type, because the other properties have no mapping attribute
        ''' and become child elements.
        ''' </summary>
        Private offsetTypeIDField As Integer
        
        Private offsetTypeIDFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property offsetValue() As Single
            Get
                ' No mapping attribute, so XmlSerializer reads and writes this as a child element
                ' named offsetValue.
                Return Me.offsetValueField
            End Get
            Set
                Me.offsetValueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property offsetDescription() As String
            Get
                Return Me.offsetDescriptionField
            End Get
            Set
                Me.offsetDescriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property units() As units
            Get
                Return Me.unitsField
            End Get
            Set
                Me.unitsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(true)>  _
        Public Property offsetIsVertical() As Boolean
            Get
                ' Returns True for a new instance, or when the input omitted the element, because
                ' of the field initializer.
                Return Me.offsetIsVerticalField
            End Get
            Set
                Me.offsetIsVerticalField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property offsetHorizDirectionDegrees() As Integer
            Get
                Return Me.offsetHorizDirectionDegreesField
            End Get
            Set
                Me.offsetHorizDirectionDegreesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property offsetHorizDirectionDegreesSpecified() As Boolean
            Get
                Return Me.offsetHorizDirectionDegreesFieldSpecified
            End Get
            Set
                Me.offsetHorizDirectionDegreesFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property offsetTypeID() As Integer
            Get
                Return Me.offsetTypeIDField
            End Get
            Set
                Me.offsetTypeIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property offsetTypeIDSpecified() As Boolean
            Get
                Return Me.offsetTypeIDFieldSpecified
            End Get
            Set
                Me.offsetTypeIDFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class QualifiersType
        
        ''' <summary>
        ''' Holds a single qualifier, not an array, so at most one qualifier element is written for
        ''' this type.
        ''' </summary>
        Private qualifierField As QualifiersTypeQualifier
        
        '''<remarks/>
        Public Property qualifier() As QualifiersTypeQualifier
            Get
                Return Me.qualifierField
            End Get
            Set
                Me.qualifierField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class QualifiersTypeQualifier
        
        ''' <summary>
        ''' Mapped as a child element of token type, while the remaining members are attributes.
        ''' </summary>
        Private qualifierCodeField As String
        
        ''' <summary>
        ''' An Integer, unlike the string qualifierID on qualifier. It is written only when
        ''' qualifierIDSpecified is True, and an absent attribute reads as 0.
        ''' </summary>
        Private qualifierIDField As Integer
        
        Private qualifierIDFieldSpecified As Boolean
        
        Private networkField As String
        
        Private vocabularyField As String
        
        ''' <summary>
        ''' Same three-state pattern as the other default properties: defaultSpecified decides
        ''' whether this is written.
        ''' </summary>
        Private defaultField As Boolean
        
        Private defaultFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="token")>  _
        Public Property qualifierCode() As String
            Get
                Return Me.qualifierCodeField
            End Get
            Set
                Me.qualifierCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property qualifierID() As Integer
            Get
                Return Me.qualifierIDField
            End Get
            Set
                Me.qualifierIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property qualifierIDSpecified() As Boolean
            Get
                Return Me.qualifierIDFieldSpecified
            End Get
            Set
                Me.qualifierIDFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property network() As String
            Get
                Return Me.networkField
            End Get
            Set
                Me.networkField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property vocabulary() As String
            Get
                Return Me.vocabularyField
            End Get
            Set
                Me.vocabularyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property [default]() As Boolean
            Get
                Return Me.defaultField
            End Get
            Set
                Me.defaultField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property defaultSpecified() As Boolean
            Get
                Return Me.defaultFieldSpecified
            End Get
            Set
                Me.defaultFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Partial Public Class DocumentationType
        
        ''' <summary>
        ''' The type, href, title and show attributes are free strings. None is checked, and each
        ''' Nothing value is left off.
        ''' </summary>
        Private typeField As String
        
        Private hrefField As String
        
        Private titleField As String
        
        Private showField As String
        
        ''' <summary>
        ''' The element's text content, collected as an array of strings rather than one string. A
        ''' caller wanting the whole text must join the entries, and Nothing writes no text.
        ''' </summary>
        Private textField() As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property href() As String
            Get
                Return Me.hrefField
            End Get
            Set
                Me.hrefField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property title() As String
            Get
                Return Me.titleField
            End Get
            Set
                Me.titleField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property show() As String
            Get
                Return Me.showField
            End Get
            Set
                Me.showField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Text() As String()
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetValuesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Receives the object array from the finished call. Only the reference is kept, so Result
        ''' reads whatever the array holds when it is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly can create these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passes the error, cancel flag and user state to AsyncCompletedEventArgs, which
            ' RaiseExceptionIfNecessary consults later.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled, so Result never returns a value
                ' from a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' Reads only element 0. Nothing there yields Nothing, a non-string raises
                ' InvalidCastException, and an empty array raises IndexOutOfRangeException.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetValuesObjectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same storage as the other argument classes; here element 0 is expected to be a
        ''' TimeSeriesResponseType.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As TimeSeriesResponseType
            Get
                ' The check runs on every read, so reading Result twice after a failure throws
                ' twice.
                Me.RaiseExceptionIfNecessary
                ' Returns the TimeSeriesResponseType object, whereas GetValuesCompletedEventArgs
                ' returns a String from its element 0.
                Return CType(Me.results(0),TimeSeriesResponseType)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetSitesXmlCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Built once per finished call and then handed to the completion handler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Handlers may check Error and Cancelled first to avoid the exception this line
                ' raises.
                Me.RaiseExceptionIfNecessary
                ' The reply comes back as a String, so any parsing of its content is left to the
                ' caller.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetSiteInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState from the base class lets a handler tell apart several overlapping calls of
            ' the same operation.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Same cast rules as GetValuesCompletedEventArgs.Result: Nothing passes through,
                ' and a wrong type throws.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetVariableInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error, Cancelled and UserState are set here once and cannot be changed afterwards.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns a String; the typed variant is GetVariableInfoObjectCompletedEventArgs.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetSitesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the array for Result; the constructor itself neither checks nor reads it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SiteInfoResponseType
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns a SiteInfoResponseType, the same type that
                ' GetSiteInfoObjectCompletedEventArgs returns.
                Return CType(Me.results(0),SiteInfoResponseType)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetSiteInfoObjectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array reference, so later writes to that array show up in Result.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SiteInfoResponseType
            Get
                Me.RaiseExceptionIfNecessary
                ' An element 0 that is not a SiteInfoResponseType raises InvalidCastException
                ' here, after the error and cancel checks.
                Return CType(Me.results(0),SiteInfoResponseType)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetVariableInfoObjectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error and cancel details go to the base class; only the result array stays in this
            ' class.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As VariablesResponseType
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the VariablesResponseType in element 0, or Nothing if that element is
                ' Nothing.
                Return CType(Me.results(0),VariablesResponseType)
            End Get
        End Property
    End Class
    
End Namespace
