' Holds six XML-serializable classes, each deriving from GraphicElement, that carry a drawn
' shape's geometry, symbol, name, type and layout flags in private fields behind pass-through
' properties. XmlSerializer reads and writes them: each public property maps to a child element
' whose name carries no namespace prefix, and each Boolean or Double value has a companion
' XxxSpecified flag, hidden from XML, that decides whether the value is written and records
' whether it was present when read. Members of reference type (strings, Geometry, Symbol, Point)
' have no flag; a Nothing value is left out of the output. No accessor validates its value or
' updates another member, so a caller must set a value and its Specified flag together. Option
' Strict Off lets the file compile implicit narrowing conversions and late-bound calls, while
' Option Explicit On still requires every variable to be declared.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace ValdeRo


    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class RectangleElement
        Inherits GraphicElement

        ''' <summary>
        ''' Reference-typed member with no Specified partner: when it is Nothing the Rectangle
        ''' element is omitted on write, and reading XML that lacks the element leaves it Nothing.
        ''' </summary>
        Private rectangleField As Geometry

        ''' <summary>
        ''' Starts as False, so an unset Locked and an explicit False look the same here; only
        ''' lockedFieldSpecified tells them apart.
        ''' </summary>
        Private lockedField As Boolean

        ''' <summary>
        ''' Linked to Locked by XmlSerializer's naming rule for a property called LockedSpecified:
        ''' False suppresses the Locked element on write, and the reader sets it True when it meets
        ''' that element.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

        ''' <summary>
        ''' Starts as False; written only while fixedAspectRatioFieldSpecified is True, under the
        ''' same rule as the Locked pair.
        ''' </summary>
        Private fixedAspectRatioField As Boolean

        ''' <summary>
        ''' Also a plain private field under the Serializable attribute, so binary serialization
        ''' carries this flag along with the value it guards.
        ''' </summary>
        Private fixedAspectRatioFieldSpecified As Boolean

        ''' <summary>
        ''' No Specified partner: Nothing drops the Name element entirely, while an empty string
        ''' still writes an empty Name element, so the two round-trip differently.
        ''' </summary>
        Private nameField As String

        ''' <summary>
        ''' Free-form text; nothing in this class checks it against the element's actual class, so a
        ''' RectangleElement can hold any Type string.
        ''' </summary>
        Private typeField As String

        ''' <summary>
        ''' Starts as False and is emitted only when autoTransformFieldSpecified is True.
        ''' </summary>
        Private autoTransformField As Boolean

        ''' <summary>
        ''' Must be True for AutoTransform to appear in the output, even when the value is the
        ''' default False.
        ''' </summary>
        Private autoTransformFieldSpecified As Boolean

        ''' <summary>
        ''' Starts at 0.0; the setter accepts any Double, including negative values and NaN, and
        ''' stores it unchanged.
        ''' </summary>
        Private referenceScaleField As Double

        ''' <summary>
        ''' Decides whether ReferenceScale is written: with the scale left at 0.0 and this flag
        ''' True, the output still contains a ReferenceScale element holding 0; with the flag False,
        ''' no element is written whatever the scale.
        ''' </summary>
        Private referenceScaleFieldSpecified As Boolean

        ''' <summary>
        ''' Reference-typed with no flag; a Nothing symbol is omitted on write instead of being
        ''' written as an empty element.
        ''' </summary>
        Private symbolField As Symbol

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rectangle() As Geometry
            Get
                ' Returns the stored reference directly; no default geometry is created, so
                ' callers must handle Nothing.
                Return Me.rectangleField
            End Get
            Set(ByVal value As Geometry)
                ' Accepts Nothing without complaint, which makes the serializer drop the Rectangle
                ' element on the next write.
                Me.rectangleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                ' Reads only the value; whether it will be written depends on LockedSpecified, not
                ' on this getter.
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                ' Setting Locked leaves LockedSpecified untouched: after Locked = True with
                ' LockedSpecified still False, the written XML has no Locked element and a reader
                ' gets back False.
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                ' XmlIgnore keeps this flag out of the XML itself; the serializer consults it only
                ' through the Locked naming convention.
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' After deserialization this is True exactly when the source XML contained a
                ' Locked element, so code can tell an absent value from an explicit False.
                Me.lockedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FixedAspectRatio() As Boolean
            Get
                ' Meaningful only when FixedAspectRatioSpecified is True; otherwise this False
                ' default was never read from or written to XML.
                Return Me.fixedAspectRatioField
            End Get
            Set(ByVal value As Boolean)
                ' Stores the flag alone; pair it with FixedAspectRatioSpecified = True for it to
                ' be persisted.
                Me.fixedAspectRatioField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FixedAspectRatioSpecified() As Boolean
            Get
                Return Me.fixedAspectRatioFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Clearing this flag to False removes FixedAspectRatio from the next write without
                ' resetting the stored value.
                Me.fixedAspectRatioFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                ' No trimming or length check; the string is written exactly as assigned, and
                ' XmlSerializer escapes markup characters.
                Me.nameField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                ' Assigned as-is; the base class is not consulted, so this text can disagree with
                ' the runtime class.
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                ' Independent of AutoTransformSpecified; both must be set for a True value to
                ' survive a write and a read.
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Set True by the reader when the AutoTransform element is present in the input.
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' Stored without range checks; ReferenceScaleSpecified, not the value, decides
                ' whether the element is written.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Turning this flag on with an untouched ReferenceScale writes the default 0,
                ' which a reader cannot tell apart from an explicit zero.
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                ' Nothing is accepted and makes the Symbol element disappear from the output.
                Me.symbolField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class PolygonElement
        Inherits GraphicElement

        ''' <summary>
        ''' Same value members as RectangleElement but in a different order, starting with Name and
        ''' Type; XmlSerializer writes child elements following the order in which the properties
        ''' are declared, so reordering them changes the XML layout.
        ''' </summary>
        Private nameField As String

        Private typeField As String

        ''' <summary>
        ''' Starts as False and is written only when autoTransformFieldSpecified is True.
        ''' </summary>
        Private autoTransformField As Boolean

        Private autoTransformFieldSpecified As Boolean

        ''' <summary>
        ''' Starts at 0.0; that value is written only if its Specified flag is set.
        ''' </summary>
        Private referenceScaleField As Double

        Private referenceScaleFieldSpecified As Boolean

        ''' <summary>
        ''' Reference-typed, no Specified flag: Nothing means no Symbol element.
        ''' </summary>
        Private symbolField As Symbol

        ''' <summary>
        ''' The outline geometry, typed as the base Geometry like Rectangle in RectangleElement; the
        ''' XML element name Polygon comes from the property name.
        ''' </summary>
        Private polygonField As Geometry

        Private lockedField As Boolean

        ''' <summary>
        ''' Guards Locked by the XmlSerializer naming rule, exactly as in RectangleElement.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

        Private fixedAspectRatioField As Boolean

        ''' <summary>
        ''' Guards FixedAspectRatio; its False default makes that element absent unless set.
        ''' </summary>
        Private fixedAspectRatioFieldSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                ' Any string, including Nothing, is stored as given; Nothing removes the Name
                ' element.
                Me.nameField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                ' Does not set AutoTransformSpecified; a True assigned here is lost on write
                ' unless that flag is also set.
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' No validation; NaN or a negative scale is stored and serialized unchanged.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                ' Nothing is accepted and suppresses the Symbol element.
                Me.symbolField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Polygon() As Geometry
            Get
                Return Me.polygonField
            End Get
            Set(ByVal value As Geometry)
                ' No check for Nothing; a polygon element without geometry serializes without a
                ' Polygon child.
                Me.polygonField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                ' Independent of LockedSpecified; set both to persist the lock state.
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Set by the reader when a Locked element is present, and left False when the
                ' element is missing.
                Me.lockedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FixedAspectRatio() As Boolean
            Get
                Return Me.fixedAspectRatioField
            End Get
            Set(ByVal value As Boolean)
                ' Writing True here has no effect on output while FixedAspectRatioSpecified stays
                ' False.
                Me.fixedAspectRatioField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FixedAspectRatioSpecified() As Boolean
            Get
                Return Me.fixedAspectRatioFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' XmlIgnore on the property keeps this control flag itself out of the XML.
                Me.fixedAspectRatioFieldSpecified = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class MarkerElement
        Inherits GraphicElement

        ''' <summary>
        ''' Holds the same name, type, transform, scale, symbol and lock members as the other
        ''' classes, but it is the only one of the six without a FixedAspectRatio pair.
        ''' </summary>
        Private nameField As String

        Private typeField As String

        Private autoTransformField As Boolean

        Private autoTransformFieldSpecified As Boolean

        Private referenceScaleField As Double

        Private referenceScaleFieldSpecified As Boolean

        ''' <summary>
        ''' Reference-typed; Nothing omits the Symbol element.
        ''' </summary>
        Private symbolField As Symbol

        ''' <summary>
        ''' Typed as Point rather than Geometry, unlike the shape members of the other five classes,
        ''' so it serializes under the Point type's own contract.
        ''' </summary>
        Private pointField As Point

        ''' <summary>
        ''' Starts as False; written only while lockedFieldSpecified is True.
        ''' </summary>
        Private lockedField As Boolean

        ''' <summary>
        ''' The only Specified-guarded lock state in this class; there is no aspect-ratio flag to
        ''' keep in step with it.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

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
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                ' Setting the value alone does not mark it for writing; AutoTransformSpecified
                ' must be True as well.
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' Stored without checks; whether it appears in XML is decided by
                ' ReferenceScaleSpecified.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                Me.symbolField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Point() As Point
            Get
                ' Returns the stored point or Nothing; no default location is supplied.
                Return Me.pointField
            End Get
            Set(ByVal value As Point)
                ' Nothing is accepted, and the Point element is then omitted on write.
                Me.pointField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                ' Leaves LockedSpecified as it was; a marker set to Locked = True round-trips only
                ' if that flag is True.
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lockedFieldSpecified = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class EllipseElement
        Inherits GraphicElement

        ''' <summary>
        ''' Declares the same member set in the same order as RectangleElement, so the two write
        ''' identical child layouts and differ only in the XML type name.
        ''' </summary>
        Private rectangleField As Geometry

        Private lockedField As Boolean

        ''' <summary>
        ''' Controls whether Locked is written and records its presence on read.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

        Private fixedAspectRatioField As Boolean

        ''' <summary>
        ''' Same contract as in RectangleElement: False keeps FixedAspectRatio out of the output.
        ''' </summary>
        Private fixedAspectRatioFieldSpecified As Boolean

        Private nameField As String

        Private typeField As String

        Private autoTransformField As Boolean

        Private autoTransformFieldSpecified As Boolean

        ''' <summary>
        ''' Starts at 0.0; the stored value is written only when referenceScaleFieldSpecified is
        ''' True.
        ''' </summary>
        Private referenceScaleField As Double

        Private referenceScaleFieldSpecified As Boolean

        Private symbolField As Symbol

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rectangle() As Geometry
            Get
                Return Me.rectangleField
            End Get
            Set(ByVal value As Geometry)
                ' No check for Nothing; an ellipse without a Rectangle value is written without
                ' that child element.
                Me.rectangleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lockedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FixedAspectRatio() As Boolean
            Get
                Return Me.fixedAspectRatioField
            End Get
            Set(ByVal value As Boolean)
                ' Stores the flag only; FixedAspectRatioSpecified must also be True for it to be
                ' persisted.
                Me.fixedAspectRatioField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FixedAspectRatioSpecified() As Boolean
            Get
                Return Me.fixedAspectRatioFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.fixedAspectRatioFieldSpecified = value
            End Set
        End Property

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
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                ' Free text stored unchanged; nothing here ties it to the ellipse class.
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' Any Double is accepted, including NaN and negative values.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                ' Nothing drops the Symbol element from the output.
                Me.symbolField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class CircleElement
        Inherits GraphicElement

        ''' <summary>
        ''' Same members and order as RectangleElement and EllipseElement; the Rectangle value is a
        ''' Geometry of any shape and nothing here requires it to be square.
        ''' </summary>
        Private rectangleField As Geometry

        Private lockedField As Boolean

        ''' <summary>
        ''' Written-or-not switch for Locked, following the XmlSerializer Specified convention.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

        Private fixedAspectRatioField As Boolean

        Private fixedAspectRatioFieldSpecified As Boolean

        Private nameField As String

        Private typeField As String

        Private autoTransformField As Boolean

        Private autoTransformFieldSpecified As Boolean

        ''' <summary>
        ''' Starts at 0.0 and is written only alongside its Specified flag.
        ''' </summary>
        Private referenceScaleField As Double

        Private referenceScaleFieldSpecified As Boolean

        Private symbolField As Symbol

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rectangle() As Geometry
            Get
                Return Me.rectangleField
            End Get
            Set(ByVal value As Geometry)
                ' Stored without checks, including Nothing, which omits the Rectangle element.
                Me.rectangleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lockedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FixedAspectRatio() As Boolean
            Get
                Return Me.fixedAspectRatioField
            End Get
            Set(ByVal value As Boolean)
                ' Setting True does not mark the value for output; FixedAspectRatioSpecified
                ' controls that.
                Me.fixedAspectRatioField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FixedAspectRatioSpecified() As Boolean
            Get
                Return Me.fixedAspectRatioFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.fixedAspectRatioFieldSpecified = value
            End Set
        End Property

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
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                ' Kept as given; Nothing removes the Type element, while an empty string writes an
                ' empty one.
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' Stored unchanged; ReferenceScaleSpecified decides whether it reaches the XML.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                ' Nothing is accepted and suppresses the Symbol element.
                Me.symbolField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Partial Public Class LineElement
        Inherits GraphicElement

        ''' <summary>
        ''' Members follow the PolygonElement order, with Line in place of Polygon, so both classes
        ''' write their children in the same sequence.
        ''' </summary>
        Private nameField As String

        Private typeField As String

        Private autoTransformField As Boolean

        Private autoTransformFieldSpecified As Boolean

        Private referenceScaleField As Double

        Private referenceScaleFieldSpecified As Boolean

        Private symbolField As Symbol

        ''' <summary>
        ''' The line's geometry, typed as the base Geometry; the element name Line comes from the
        ''' property, not from the stored object's type.
        ''' </summary>
        Private lineField As Geometry

        Private lockedField As Boolean

        ''' <summary>
        ''' Guards Locked: False keeps it out of the output, and the reader sets it True when the
        ''' element appears.
        ''' </summary>
        Private lockedFieldSpecified As Boolean

        Private fixedAspectRatioField As Boolean

        ''' <summary>
        ''' Guards FixedAspectRatio with the same naming rule as the other classes.
        ''' </summary>
        Private fixedAspectRatioFieldSpecified As Boolean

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
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set(ByVal value As String)
                Me.typeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AutoTransform() As Boolean
            Get
                Return Me.autoTransformField
            End Get
            Set(ByVal value As Boolean)
                ' Does not set AutoTransformSpecified; both are needed for the value to
                ' round-trip.
                Me.autoTransformField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AutoTransformSpecified() As Boolean
            Get
                Return Me.autoTransformFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.autoTransformFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceScale() As Double
            Get
                Return Me.referenceScaleField
            End Get
            Set(ByVal value As Double)
                ' No range check; a scale of 0 written with its flag set reads back as an explicit
                ' 0.
                Me.referenceScaleField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ReferenceScaleSpecified() As Boolean
            Get
                Return Me.referenceScaleFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.referenceScaleFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Symbol() As Symbol
            Get
                Return Me.symbolField
            End Get
            Set(ByVal value As Symbol)
                Me.symbolField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Line() As Geometry
            Get
                Return Me.lineField
            End Get
            Set(ByVal value As Geometry)
                ' No check for Nothing; a line element without geometry serializes with no Line
                ' child.
                Me.lineField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Locked() As Boolean
            Get
                Return Me.lockedField
            End Get
            Set(ByVal value As Boolean)
                ' LockedSpecified is unchanged by this setter, so a True lock is lost on write
                ' unless that flag is set too.
                Me.lockedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockedSpecified() As Boolean
            Get
                Return Me.lockedFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lockedFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FixedAspectRatio() As Boolean
            Get
                Return Me.fixedAspectRatioField
            End Get
            Set(ByVal value As Boolean)
                ' Persisted only while FixedAspectRatioSpecified is True; otherwise a reader sees
                ' the default False.
                Me.fixedAspectRatioField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FixedAspectRatioSpecified() As Boolean
            Get
                Return Me.fixedAspectRatioFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                ' Clearing this flag removes FixedAspectRatio from the next write while the stored
                ' value stays as it was.
                Me.fixedAspectRatioFieldSpecified = value
            End Set
        End Property
    End Class

End Namespace
