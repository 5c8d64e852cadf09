' Holds data classes that the .NET XmlSerializer maps to and from elements of an external XML
' schema namespace: scale bar styles, legend patches, map service and layer descriptions, and
' several ways of stating a map area. Each class keeps its data in private fields behind plain
' Get/Set properties with no checks, so whatever a caller or the serializer assigns is kept as
' given. Optional value-type members come in pairs with a Boolean flag, and that flag alone
' decides whether the element is written. The MustInherit MapArea and the Patch base use
' XmlInclude so that derived types can be read back from xsi:type attributes. Arrays go inside
' wrapper elements, and some item names are set explicitly.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace ValdeRo
    
    ''' <summary>
    ''' Scale bar style with one fill symbol plus division and subdivision marks; its own elements
    ''' are serialized after those it inherits from ScaleBar, because XmlSerializer writes
    ''' base-class members first. The Unqualified form on every member puts child elements in no
    ''' namespace, while the type itself sits in the schema namespace named in XmlType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class SingleDivisionScaleBar
        Inherits ScaleBar
        
        ''' <summary>
        ''' Reference-typed symbol fields need no companion flag: when one is Nothing, XmlSerializer
        ''' omits its element, and when the element is absent on read, the field stays Nothing.
        ''' </summary>
        Private fillSymbolField As FillSymbol
        
        Private divisionMarkSymbolField As LineSymbol
        
        Private subdivisionMarkSymbolField As LineSymbol
        
        ''' <summary>
        ''' A Double cannot be Nothing, so the flag in the next field records whether the height is
        ''' present at all; otherwise an unset 0 could not be told apart from a real 0.
        ''' </summary>
        Private divisionMarkHeightField As Double
        
        Private divisionMarkHeightFieldSpecified As Boolean
        
        Private subdivisionMarkHeightField As Double
        
        Private subdivisionMarkHeightFieldSpecified As Boolean
        
        ''' <summary>
        ''' Enum members get a companion flag for the same reason as the heights: the enum's default
        ''' underlying value would otherwise always be written.
        ''' </summary>
        Private markPositionField As esriVertPosEnum
        
        Private markPositionFieldSpecified As Boolean
        
        Private markFrequencyField As esriScaleBarFrequency
        
        Private markFrequencyFieldSpecified As Boolean
        
        ''' <summary>
        ''' Written as an unqualified FillSymbol element; the element name comes from the property
        ''' name, so renaming the property changes the XML it reads and writes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FillSymbol() As FillSymbol
            Get
                Return Me.fillSymbolField
            End Get
            Set
                Me.fillSymbolField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DivisionMarkSymbol() As LineSymbol
            Get
                Return Me.divisionMarkSymbolField
            End Get
            Set
                Me.divisionMarkSymbolField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SubdivisionMarkSymbol() As LineSymbol
            Get
                Return Me.subdivisionMarkSymbolField
            End Get
            Set
                Me.subdivisionMarkSymbolField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set alone, this value is not serialized; with DivisionMarkHeight = 4.5 and
        ''' DivisionMarkHeightSpecified = False, no DivisionMarkHeight element is written. Reading
        ''' an element holding 4.5 sets both the value and the flag to True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DivisionMarkHeight() As Double
            Get
                Return Me.divisionMarkHeightField
            End Get
            Set
                Me.divisionMarkHeightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML, while XmlSerializer still finds it by
        ''' its name pattern, Name plus "Specified", and consults it both when writing and when
        ''' reading.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DivisionMarkHeightSpecified() As Boolean
            Get
                Return Me.divisionMarkHeightFieldSpecified
            End Get
            Set
                Me.divisionMarkHeightFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same rule as DivisionMarkHeight: it is emitted only while
        ''' SubdivisionMarkHeightSpecified is True, and when the element is missing on read, it
        ''' stays 0 and the flag stays False.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SubdivisionMarkHeight() As Double
            Get
                Return Me.subdivisionMarkHeightField
            End Get
            Set
                Me.subdivisionMarkHeightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A caller that sets SubdivisionMarkHeight must also set this flag to True, or the height
        ''' is silently dropped on output.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SubdivisionMarkHeightSpecified() As Boolean
            Get
                Return Me.subdivisionMarkHeightFieldSpecified
            End Get
            Set
                Me.subdivisionMarkHeightFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Enum values are written as the enum member's name, so renaming an esriVertPosEnum member
        ''' changes the text in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MarkPosition() As esriVertPosEnum
            Get
                Return Me.markPositionField
            End Get
            Set
                Me.markPositionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When the MarkPosition element is absent, this stays False and MarkPosition keeps the
        ''' enum's default value.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MarkPositionSpecified() As Boolean
            Get
                Return Me.markPositionFieldSpecified
            End Get
            Set
                Me.markPositionFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized only when MarkFrequencySpecified is True; otherwise the element is left out,
        ''' whatever value this holds.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MarkFrequency() As esriScaleBarFrequency
            Get
                Return Me.markFrequencyField
            End Get
            Set
                Me.markFrequencyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Paired with MarkFrequency through the Specified naming pattern; XmlIgnore keeps the flag
        ''' from appearing as an element of its own.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MarkFrequencySpecified() As Boolean
            Get
                Return Me.markFrequencyFieldSpecified
            End Get
            Set
                Me.markFrequencyFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Same members and flag rules as SingleDivisionScaleBar, except that it has two fill symbols
    ''' instead of one; the two classes share no code beyond ScaleBar, so a change to one must be
    ''' repeated in the other by hand.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class AlternatingScaleBar
        Inherits ScaleBar
        
        ''' <summary>
        ''' Two separate fill symbol elements, FillSymbol1 and FillSymbol2, each omitted when
        ''' Nothing; nothing in this class requires both to be set.
        ''' </summary>
        Private fillSymbol1Field As FillSymbol
        
        Private fillSymbol2Field As FillSymbol
        
        Private divisionMarkSymbolField As LineSymbol
        
        Private subdivisionMarkSymbolField As LineSymbol
        
        ''' <summary>
        ''' Each height, position and frequency value below is written only while its following
        ''' Boolean is True.
        ''' </summary>
        Private divisionMarkHeightField As Double
        
        Private divisionMarkHeightFieldSpecified As Boolean
        
        Private subdivisionMarkHeightField As Double
        
        Private subdivisionMarkHeightFieldSpecified As Boolean
        
        Private markPositionField As esriVertPosEnum
        
        Private markPositionFieldSpecified As Boolean
        
        Private markFrequencyField As esriScaleBarFrequency
        
        Private markFrequencyFieldSpecified As Boolean
        
        ''' <summary>
        ''' Serialized as a FillSymbol1 element, ahead of FillSymbol2, because XmlSerializer emits
        ''' elements in member declaration order; reordering properties changes the element order in
        ''' the output.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FillSymbol1() As FillSymbol
            Get
                Return Me.fillSymbol1Field
            End Get
            Set
                Me.fillSymbol1Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds the second fill; if it is Nothing, the FillSymbol2 element is simply absent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FillSymbol2() As FillSymbol
            Get
                Return Me.fillSymbol2Field
            End Get
            Set
                Me.fillSymbol2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DivisionMarkSymbol() As LineSymbol
            Get
                Return Me.divisionMarkSymbolField
            End Get
            Set
                Me.divisionMarkSymbolField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SubdivisionMarkSymbol() As LineSymbol
            Get
                Return Me.subdivisionMarkSymbolField
            End Get
            Set
                Me.subdivisionMarkSymbolField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like the other flagged values, this is not serialized unless DivisionMarkHeightSpecified
        ''' is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DivisionMarkHeight() As Double
            Get
                Return Me.divisionMarkHeightField
            End Get
            Set
                Me.divisionMarkHeightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set to True by the serializer whenever a DivisionMarkHeight element is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DivisionMarkHeightSpecified() As Boolean
            Get
                Return Me.divisionMarkHeightFieldSpecified
            End Get
            Set
                Me.divisionMarkHeightFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SubdivisionMarkHeight() As Double
            Get
                Return Me.subdivisionMarkHeightField
            End Get
            Set
                Me.subdivisionMarkHeightField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SubdivisionMarkHeightSpecified() As Boolean
            Get
                Return Me.subdivisionMarkHeightFieldSpecified
            End Get
            Set
                Me.subdivisionMarkHeightFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written by enum member name, and only while MarkPositionSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MarkPosition() As esriVertPosEnum
            Get
                Return Me.markPositionField
            End Get
            Set
                Me.markPositionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MarkPositionSpecified() As Boolean
            Get
                Return Me.markPositionFieldSpecified
            End Get
            Set
                Me.markPositionFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The serializer sets MarkFrequencySpecified to True when this element is read, so a round
        ''' trip keeps the element in place.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MarkFrequency() As esriScaleBarFrequency
            Get
                Return Me.markFrequencyField
            End Get
            Set
                Me.markFrequencyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML; the serializer reads and sets it by its name.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property MarkFrequencySpecified() As Boolean
            Get
                Return Me.markFrequencyFieldSpecified
            End Get
            Set
                Me.markFrequencyFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The XmlInclude attributes let XmlSerializer write a LinePatch or AreaPatch held in a
    ''' Patch-typed member with an xsi:type attribute, and read that attribute back into the right
    ''' derived class; a new subclass needs its own XmlInclude here, or serializing it through a
    ''' Patch reference fails.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LinePatch)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AreaPatch)),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class Patch
        
        ''' <summary>
        ''' A Nothing name is omitted from the XML rather than written as an empty element.
        ''' </summary>
        Private nameField As String
        
        ''' <summary>
        ''' Has a Specified companion, so False here and the element missing are told apart: the
        ''' element is written only when the flag is True.
        ''' </summary>
        Private preserveAspectRatioField As Boolean
        
        Private preserveAspectRatioFieldSpecified As Boolean
        
        ''' <summary>
        ''' The geometry element is omitted when Nothing; which Geometry subtype is written depends
        ''' on how Geometry is declared for serialization.
        ''' </summary>
        Private geometryField As Geometry
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property PreserveAspectRatio() As Boolean
            Get
                Return Me.preserveAspectRatioField
            End Get
            Set
                Me.preserveAspectRatioField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for PreserveAspectRatio to be serialized; reading any PreserveAspectRatio
        ''' element sets it.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PreserveAspectRatioSpecified() As Boolean
            Get
                Return Me.preserveAspectRatioFieldSpecified
            End Get
            Set
                Me.preserveAspectRatioFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element name stays Geometry whatever the runtime type of the value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Geometry() As Geometry
            Get
                Return Me.geometryField
            End Get
            Set
                Me.geometryField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds no members; it exists as a distinct type so that XML can name it, and it serializes
    ''' exactly the inherited Name, PreserveAspectRatio and Geometry elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class LinePatch
        Inherits Patch
    End Class
    
    ''' <summary>
    ''' Adds no members of its own; it is told apart from LinePatch only by its type name in the
    ''' XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class AreaPatch
        Inherits Patch
    End Class
    
    ''' <summary>
    ''' Patch settings for legend swatches: size, resolution and one line patch and one area patch;
    ''' none of its members has a Specified flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerLegendPatch
        
        ''' <summary>
        ''' Width, Height and ImageDPI are always written, even when left at 0, because no flag lets
        ''' them be omitted; an absent element on read leaves 0.
        ''' </summary>
        Private widthField As Double
        
        Private heightField As Double
        
        Private imageDPIField As Double
        
        Private linePatchField As LinePatch
        
        Private areaPatchField As AreaPatch
        
        ''' <summary>
        ''' Written as an unqualified Width element in every serialized instance.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Width() As Double
            Get
                Return Me.widthField
            End Get
            Set
                Me.widthField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Height() As Double
            Get
                Return Me.heightField
            End Get
            Set
                Me.heightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written unconditionally, like Width and Height; a missing element reads back as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageDPI() As Double
            Get
                Return Me.imageDPIField
            End Get
            Set
                Me.imageDPIField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declared as LinePatch, so an instance of exactly that type is written without xsi:type;
        ''' Nothing omits the element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LinePatch() As LinePatch
            Get
                Return Me.linePatchField
            End Get
            Set
                Me.linePatchField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declared as AreaPatch; the element name AreaPatch comes from the property, not from the
        ''' type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AreaPatch() As AreaPatch
            Get
                Return Me.areaPatchField
            End Get
            Set
                Me.areaPatchField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Description of a map service as a whole: its name and extents, spatial reference, layer
    ''' list, bookmarks, default map description, units and background; the layer and bookmark lists
    ''' are arrays wrapped in container elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerInfo
        
        Private nameField As String
        
        Private descriptionField As String
        
        ''' <summary>
        ''' FullExtent and Extent are separate Envelope elements with no rule here linking them;
        ''' each is omitted when Nothing.
        ''' </summary>
        Private fullExtentField As Envelope
        
        Private extentField As Envelope
        
        Private spatialReferenceField As SpatialReference
        
        ''' <summary>
        ''' Array field; the property below maps it to a MapLayerInfos wrapper element whose
        ''' children are named after the item type.
        ''' </summary>
        Private mapLayerInfosField() As MapLayerInfo
        
        Private backgroundColorField As Color
        
        ''' <summary>
        ''' Each entry is a MapServerBookmark, which is itself a MapArea and so carries an inherited
        ''' Extent element before its Name.
        ''' </summary>
        Private bookmarksField() As MapServerBookmark
        
        Private defaultMapDescriptionField As MapDescription
        
        ''' <summary>
        ''' Units and SupportedImageReturnTypes are enums without Specified flags, so their values
        ''' are always written, including the default.
        ''' </summary>
        Private unitsField As esriUnits
        
        Private supportedImageReturnTypesField As esriImageReturnType
        
        Private backgroundSymbolField As FillSymbol
        
        Private copyrightTextField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FullExtent() As Envelope
            Get
                Return Me.fullExtentField
            End Get
            Set
                Me.fullExtentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Extent() As Envelope
            Get
                Return Me.extentField
            End Get
            Set
                Me.extentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SpatialReference() As SpatialReference
            Get
                Return Me.spatialReferenceField
            End Get
            Set
                Me.spatialReferenceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With two layers, this writes a MapLayerInfos element holding two MapLayerInfo children;
        ''' an empty array writes an empty wrapper, and Nothing leaves the wrapper out.
        ''' IsNullable:=false means no xsi:nil is written for Nothing items.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property MapLayerInfos() As MapLayerInfo()
            Get
                Return Me.mapLayerInfosField
            End Get
            Set
                Me.mapLayerInfosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Omitted when Nothing; its shape depends on how Color is declared for serialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BackgroundColor() As Color
            Get
                Return Me.backgroundColorField
            End Get
            Set
                Me.backgroundColorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Bookmarks wrapper holding one MapServerBookmark child per array entry; as with
        ''' MapLayerInfos, Nothing omits the wrapper and an empty array gives an empty one.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Bookmarks() As MapServerBookmark()
            Get
                Return Me.bookmarksField
            End Get
            Set
                Me.bookmarksField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Omitted when Nothing; on read, it is filled only when a DefaultMapDescription element is
        ''' present.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DefaultMapDescription() As MapDescription
            Get
                Return Me.defaultMapDescriptionField
            End Get
            Set
                Me.defaultMapDescriptionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as the esriUnits member name in every serialized instance, since there is no
        ''' flag to suppress it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Units() As esriUnits
            Get
                Return Me.unitsField
            End Get
            Set
                Me.unitsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Always emitted; an absent element on read leaves the enum's default value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SupportedImageReturnTypes() As esriImageReturnType
            Get
                Return Me.supportedImageReturnTypesField
            End Get
            Set
                Me.supportedImageReturnTypesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BackgroundSymbol() As FillSymbol
            Get
                Return Me.backgroundSymbolField
            End Get
            Set
                Me.backgroundSymbolField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CopyrightText() As String
            Get
                Return Me.copyrightTextField
            End Get
            Set
                Me.copyrightTextField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Description of one layer in a map service: identity, type, capability flags, scale range,
    ''' extent, fields and parent and sublayer links. No member has a Specified flag, so every
    ''' Integer, Double and Boolean is always written and reads back as 0 or False when absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapLayerInfo
        
        ''' <summary>
        ''' LayerID is always written, so 0 from an unset field looks the same in the XML as a real
        ''' layer ID 0.
        ''' </summary>
        Private layerIDField As Integer
        
        Private nameField As String
        
        Private descriptionField As String
        
        Private layerTypeField As String
        
        Private sourceDescriptionField As String
        
        ''' <summary>
        ''' Capability Booleans such as HasLabels, CanSelect and CanIdentify are written as "true"
        ''' or "false" in declaration order; an unset one goes out as false.
        ''' </summary>
        Private hasLabelsField As Boolean
        
        Private canSelectField As Boolean
        
        Private canScaleSymbolsField As Boolean
        
        ''' <summary>
        ''' MinScale and MaxScale are stored as given, with no check that one is below the other;
        ''' both are always written.
        ''' </summary>
        Private minScaleField As Double
        
        Private maxScaleField As Double
        
        Private extentField As Envelope
        
        Private hasHyperlinksField As Boolean
        
        Private hasAttributesField As Boolean
        
        Private canIdentifyField As Boolean
        
        Private canFindField As Boolean
        
        Private isFeatureLayerField As Boolean
        
        ''' <summary>
        ''' Omitted when Nothing; it is serialized as a single Fields element.
        ''' </summary>
        Private fieldsField As Fields
        
        Private displayFieldField As String
        
        ''' <summary>
        ''' The field is named iDFieldField because the property is IDField; the element name in the
        ''' XML is IDField.
        ''' </summary>
        Private iDFieldField As String
        
        Private isCompositeField As Boolean
        
        ''' <summary>
        ''' Integer array mapped by the property below into a SubLayerIDs wrapper of Int elements.
        ''' </summary>
        Private subLayerIDsField() As Integer
        
        ''' <summary>
        ''' Always written, with no flag, so an unset parent reads as 0.
        ''' </summary>
        Private parentLayerIDField As Integer
        
        Private fieldAliasesField() As String
        
        Private copyrightTextField As String
        
        ''' <summary>
        ''' The first element written for a layer, because members are emitted in declaration order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LayerID() As Integer
            Get
                Return Me.layerIDField
            End Get
            Set
                Me.layerIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LayerType() As String
            Get
                Return Me.layerTypeField
            End Get
            Set
                Me.layerTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SourceDescription() As String
            Get
                Return Me.sourceDescriptionField
            End Get
            Set
                Me.sourceDescriptionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property HasLabels() As Boolean
            Get
                Return Me.hasLabelsField
            End Get
            Set
                Me.hasLabelsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CanSelect() As Boolean
            Get
                Return Me.canSelectField
            End Get
            Set
                Me.canSelectField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CanScaleSymbols() As Boolean
            Get
                Return Me.canScaleSymbolsField
            End Get
            Set
                Me.canScaleSymbolsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MinScale() As Double
            Get
                Return Me.minScaleField
            End Get
            Set
                Me.minScaleField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MaxScale() As Double
            Get
                Return Me.maxScaleField
            End Get
            Set
                Me.maxScaleField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Extent() As Envelope
            Get
                Return Me.extentField
            End Get
            Set
                Me.extentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property HasHyperlinks() As Boolean
            Get
                Return Me.hasHyperlinksField
            End Get
            Set
                Me.hasHyperlinksField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property HasAttributes() As Boolean
            Get
                Return Me.hasAttributesField
            End Get
            Set
                Me.hasAttributesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CanIdentify() As Boolean
            Get
                Return Me.canIdentifyField
            End Get
            Set
                Me.canIdentifyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CanFind() As Boolean
            Get
                Return Me.canFindField
            End Get
            Set
                Me.canFindField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property IsFeatureLayer() As Boolean
            Get
                Return Me.isFeatureLayerField
            End Get
            Set
                Me.isFeatureLayerField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Fields() As Fields
            Get
                Return Me.fieldsField
            End Get
            Set
                Me.fieldsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DisplayField() As String
            Get
                Return Me.displayFieldField
            End Get
            Set
                Me.displayFieldField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property IDField() As String
            Get
                Return Me.iDFieldField
            End Get
            Set
                Me.iDFieldField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property IsComposite() As Boolean
            Get
                Return Me.isCompositeField
            End Get
            Set
                Me.isCompositeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Item elements are named Int rather than the default int; for {3, 4} this writes
        ''' SubLayerIDs holding Int 3 and Int 4. An empty SubLayerIDs element reads back as an empty
        ''' array, and a missing one leaves Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property SubLayerIDs() As Integer()
            Get
                Return Me.subLayerIDsField
            End Get
            Set
                Me.subLayerIDsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written whether or not the layer has a parent, since there is no Specified companion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ParentLayerID() As Integer
            Get
                Return Me.parentLayerIDField
            End Get
            Set
                Me.parentLayerIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each alias is written as a String item inside a FieldAliases wrapper; with
        ''' IsNullable:=false, Nothing entries get no xsi:nil marker.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("String", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property FieldAliases() As String()
            Get
                Return Me.fieldAliasesField
            End Get
            Set
                Me.fieldAliasesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CopyrightText() As String
            Get
                Return Me.copyrightTextField
            End Get
            Set
                Me.copyrightTextField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A MapArea subtype with a name; because MapArea lists it in XmlInclude, it can also appear
    ''' where a MapArea is expected, tagged with xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerBookmark
        Inherits MapArea
        
        ''' <summary>
        ''' Serialized after the inherited Extent element, since base-class members come first.
        ''' </summary>
        Private nameField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' MustInherit, so XmlSerializer cannot create it directly: an element typed MapArea must carry
    ''' xsi:type naming one of the types listed in XmlInclude, or deserialization fails. Each of
    ''' those types shares the Extent element declared here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MapServerBookmark)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MapExtent)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(FeatureExtent)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CenterAndSize)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CenterAndScale)),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public MustInherit Class MapArea
        
        ''' <summary>
        ''' Omitted when Nothing; the one member every map area has.
        ''' </summary>
        Private extentField As Envelope
        
        ''' <summary>
        ''' Written first in every derived type's XML, ahead of the subclass's own elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Extent() As Envelope
            Get
                Return Me.extentField
            End Get
            Set
                Me.extentField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds nothing to MapArea; an area given purely by its inherited Extent, told apart only by
    ''' its type name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapExtent
        Inherits MapArea
    End Class
    
    ''' <summary>
    ''' Map area defined by features: the IDs of features in one layer of a named map, plus a
    ''' default scale and an expand ratio.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class FeatureExtent
        Inherits MapArea
        
        Private defaultScaleField As Double
        
        ''' <summary>
        ''' Starts at 1 rather than 0, because XmlSerializer builds the object with its default
        ''' constructor before reading: if the ExpandRatio element is missing, the property reads 1,
        ''' and an element holding 1.5 gives 1.5.
        ''' </summary>
        Private expandRatioField As Double = 1
        
        ''' <summary>
        ''' Serialized as a FeatureIDs wrapper of Int items by the property below.
        ''' </summary>
        Private featureIDsField() As Integer
        
        Private layerIDField As Integer
        
        Private mapNameField As String
        
        ''' <summary>
        ''' Always written; a missing DefaultScale element leaves 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DefaultScale() As Double
            Get
                Return Me.defaultScaleField
            End Get
            Set
                Me.defaultScaleField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Always written, with no flag, so a fresh instance outputs 1 for this element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ExpandRatio() As Double
            Get
                Return Me.expandRatioField
            End Get
            Set
                Me.expandRatioField = value
            End Set
        End Property
        
        ''' <summary>
        ''' For IDs {7, 9}, this writes FeatureIDs holding Int 7 and Int 9; Nothing omits the
        ''' wrapper, and an empty array writes it with no items.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property FeatureIDs() As Integer()
            Get
                Return Me.featureIDsField
            End Get
            Set
                Me.featureIDsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Always written, so LayerID 0 is not distinguishable from an unset value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LayerID() As Integer
            Get
                Return Me.layerIDField
            End Get
            Set
                Me.layerIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Omitted when Nothing, like the other String members.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MapName() As String
            Get
                Return Me.mapNameField
            End Get
            Set
                Me.mapNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Map area given by a center point and a height and width, with units held as free text rather
    ''' than an enum; it also carries the inherited Extent element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class CenterAndSize
        Inherits MapArea
        
        ''' <summary>
        ''' Omitted when Nothing; nothing here checks that it lies within the inherited Extent.
        ''' </summary>
        Private centerField As Point
        
        Private heightField As Double
        
        Private widthField As Double
        
        ''' <summary>
        ''' Plain String, so any text is accepted and written as is, and Nothing drops the element.
        ''' </summary>
        Private unitsField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Center() As Point
            Get
                Return Me.centerField
            End Get
            Set
                Me.centerField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Height and Width are always written; when absent on read, they stay 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Height() As Double
            Get
                Return Me.heightField
            End Get
            Set
                Me.heightField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Width() As Double
            Get
                Return Me.widthField
            End Get
            Set
                Me.widthField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The last element written for this type, after Center, Height and Width, following
        ''' declaration order.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Units() As String
            Get
                Return Me.unitsField
            End Get
            Set
                Me.unitsField = value
            End Set
        End Property
    End Class
    
End Namespace
