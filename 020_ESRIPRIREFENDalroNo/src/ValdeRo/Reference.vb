' Holds the XML-serializable data classes for map images, image requests, legends, identify
' results and find results, plus one completion-argument class per asynchronous web service call.
' The data classes are plain property bags: each public property reads or writes one private
' field, and XmlSerializer goes through those properties to build or fill elements in the
' namespace set on each class. None of the data classes validates, copies or links its values, so
' ranges and consistency rest with whoever fills them. Each completion class is built from a
' results array, an error, a cancellation flag and a user state. Its Result property first lets
' the base class throw for an error or a cancellation, then casts element 0 of the array to the
' call's return type.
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
    ''' SerializableAttribute makes binary serialization copy the private backing fields, not the
    ''' properties. Renaming a field changes that format.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapImage
        
        ''' <summary>
        ''' Backing store for ImageData. It starts as Nothing and stays Nothing after reading a
        ''' message with no ImageData element, so callers must check it before taking its length.
        ''' </summary>
        Private imageDataField() As Byte
        
        ''' <summary>
        ''' Holds ImageURL. The class keeps both image bytes and a URL, but nothing ties the two
        ''' together: either, both or neither may be set, and no code here checks that one is
        ''' present.
        ''' </summary>
        Private imageURLField As String
        
        ''' <summary>
        ''' Written as a nested element through Envelope's own XML mapping. A Nothing extent leaves
        ''' the Extent element out, so code that reads a received image must allow for a missing
        ''' extent.
        ''' </summary>
        Private extentField As Envelope
        
        ''' <summary>
        ''' Backing array for VisibleLayerIDs. It is the same array object the setter was given, and
        ''' no code here sorts it or removes duplicates, so {3, 0, 3} is kept and written as three
        ''' Int items.
        ''' </summary>
        Private visibleLayerIDsField() As Integer
        
        ''' <summary>
        ''' Unlike the reference-typed fields above, this Double has no Nothing state that could
        ''' mark the value as absent.
        ''' </summary>
        Private mapScaleField As Double
        
        ''' <summary>
        ''' Pixel height of the image. No code here rejects zero or negative values, and the height
        ''' and width are never checked against the length of ImageData.
        ''' </summary>
        Private imageHeightField As Integer
        
        Private imageWidthField As Integer
        
        ''' <summary>
        ''' Stored exactly as given. No code here derives it from, or checks it against, the pixel
        ''' size or the extent.
        ''' </summary>
        Private imageDPIField As Double
        
        ''' <summary>
        ''' DataType base64Binary sends the bytes as base64 text, where every 3 bytes become 4
        ''' characters. A 30,000-byte image takes 40,000 characters in the message. A Nothing array
        ''' leaves the element out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property ImageData() As Byte()
            Get
                ' The array is returned by reference, so writing into it changes this object's
                ' image data.
                Return Me.imageDataField
            End Get
            Set
                ' The setter keeps the caller's array itself, not a copy, so changes the caller
                ' makes afterwards also change what this object serializes.
                Me.imageDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Form Unqualified writes each child element with no namespace, while the class element
        ''' itself sits in the namespace named in XmlTypeAttribute. A reader that expects qualified
        ''' child names will not match these elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageURL() As String
            Get
                Return Me.imageURLField
            End Get
            Set
                ' Nothing and an empty string differ on the wire: Nothing omits the ImageURL
                ' element, while an empty string writes an empty one.
                Me.imageURLField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Extent carries no array attributes, so it maps to a single element whose content comes
        ''' from Envelope's own mapping.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Extent() As Envelope
            Get
                Return Me.extentField
            End Get
            Set
                ' Stores the Envelope reference as given. If two MapImage objects are given the
                ' same Envelope, editing it changes both.
                Me.extentField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The IDs are written as a wrapper element with one Int child per ID: IDs {0, 3} give two
        ''' Int elements. Items are matched by the name Int when reading, so renaming it stops the
        ''' list from loading. A Nothing array omits the wrapper, while an empty array writes an
        ''' empty one.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property VisibleLayerIDs() As Integer()
            Get
                ' Returns the stored array itself, so sorting or editing it in place changes the
                ' layer list this object will serialize.
                Return Me.visibleLayerIDsField
            End Get
            Set
                Me.visibleLayerIDsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Value-type members have no Specified companion, so they are always written. When the
        ''' element is absent on reading, the field keeps its default, so a MapScale of 0 means
        ''' either absent or a real 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MapScale() As Double
            Get
                Return Me.mapScaleField
            End Get
            Set
                ' Any Double is accepted here, including negative values, NaN and infinity. None
                ' is rejected or rounded.
                Me.mapScaleField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each pixel size is a plain Integer with a default of 0. A MapImage read from a message
        ''' that lacks these elements reports a 0 by 0 image.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageHeight() As Integer
            Get
                Return Me.imageHeightField
            End Get
            Set
                Me.imageHeightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Width is stored independently of height. A change to one does not rescale the other or
        ''' the extent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageWidth() As Integer
            Get
                Return Me.imageWidthField
            End Get
            Set
                Me.imageWidthField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The DPI uses the same Double handling as MapScale: whatever value arrives is kept.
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
    End Class
    
    ''' <summary>
    ''' Requested output size. Width and height are whole pixels, and DPI is a Double so fractional
    ''' resolutions can be sent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class ImageDisplay
        
        ''' <summary>
        ''' ImageDisplay has the same three size members as MapImage and ImageResult, under the same
        ''' element names, but no code here copies values between these classes.
        ''' </summary>
        Private imageHeightField As Integer
        
        ''' <summary>
        ''' Requested width in pixels. Like the height, it defaults to 0 and is not range-checked.
        ''' </summary>
        Private imageWidthField As Integer
        
        ''' <summary>
        ''' A Double, so a value such as 96.5 passes through unchanged rather than being rounded to
        ''' a whole number.
        ''' </summary>
        Private imageDPIField As Double
        
        ''' <summary>
        ''' The transparent color is passed through as a Color value or object. This class neither
        ''' inspects nor converts it.
        ''' </summary>
        Private transparentColorField As Color
        
        ''' <summary>
        ''' Because the Integer default is 0, a newly built ImageDisplay asks for a 0 by 0 image
        ''' until both sizes are set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageHeight() As Integer
            Get
                Return Me.imageHeightField
            End Get
            Set
                Me.imageHeightField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageWidth() As Integer
            Get
                Return Me.imageWidthField
            End Get
            Set
                Me.imageWidthField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A DPI of 0 is also the default for a new object. No code here substitutes another value.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransparentColor() As Color
            Get
                Return Me.transparentColorField
            End Get
            Set
                Me.transparentColorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs an image format with a return type. Both fields are enum values, so each element is
    ''' always written using the enum's XML text for the member, and a new object holds each enum's
    ''' zero value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class ImageType
        
        Private imageFormatField As esriImageFormat
        
        Private imageReturnTypeField As esriImageReturnType
        
        ''' <summary>
        ''' ImageFormat and ImageReturnType are set independently. No code here rejects any
        ''' combination of the two.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageFormat() As esriImageFormat
            Get
                Return Me.imageFormatField
            End Get
            Set
                Me.imageFormatField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageReturnType() As esriImageReturnType
            Get
                Return Me.imageReturnTypeField
            End Get
            Set
                Me.imageReturnTypeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Groups format and display settings for a request. Either member may be Nothing, and its
    ''' element is then left out.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class ImageDescription
        
        ''' <summary>
        ''' Holds the ImageType reference as set. It is Nothing in a new object.
        ''' </summary>
        Private imageTypeField As ImageType
        
        ''' <summary>
        ''' Holds the ImageDisplay reference as set. It is shared, not copied, with whoever assigned
        ''' it.
        ''' </summary>
        Private imageDisplayField As ImageDisplay
        
        ''' <summary>
        ''' The property and its type share the name ImageType. This compiles because the As clause
        ''' is resolved as a type name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageType() As ImageType
            Get
                Return Me.imageTypeField
            End Get
            Set
                Me.imageTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageDisplay() As ImageDisplay
            Get
                Return Me.imageDisplayField
            End Get
            Set
                Me.imageDisplayField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A legend group: one heading string over an array of legend classes, read and written as a
    ''' single element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerLegendGroup
        
        ''' <summary>
        ''' The heading is a plain string. Nothing omits its element, while an empty string writes
        ''' an empty one.
        ''' </summary>
        Private headingField As String
        
        ''' <summary>
        ''' Legend entries kept in the order given. The array is stored by reference, so the order
        ''' of this array is the order written.
        ''' </summary>
        Private legendClassesField() As MapServerLegendClass
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Heading() As String
            Get
                Return Me.headingField
            End Get
            Set
                Me.headingField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No item name is given, so each entry is written as an element named after
        ''' MapServerLegendClass inside the wrapper. IsNullable false means no nil entry is written
        ''' for a Nothing item.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property LegendClasses() As MapServerLegendClass()
            Get
                ' Returns the stored array itself. Replacing an entry in place changes the group
                ' without calling the setter.
                Return Me.legendClassesField
            End Get
            Set
                Me.legendClassesField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One legend entry: a label and a description as text, plus a symbol image and a transparent
    ''' color.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerLegendClass
        
        Private labelField As String
        
        Private descriptionField As String
        
        ''' <summary>
        ''' The symbol reuses ImageResult, the same type ExportScaleBar returns, so it carries bytes
        ''' or a URL together with a pixel size.
        ''' </summary>
        Private symbolImageField As ImageResult
        
        Private transparentColorField As Color
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Label() As String
            Get
                Return Me.labelField
            End Get
            Set
                Me.labelField = value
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
        
        ''' <summary>
        ''' A Nothing SymbolImage leaves its element out. Code that draws a legend must allow for an
        ''' entry with only text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SymbolImage() As ImageResult
            Get
                Return Me.symbolImageField
            End Get
            Set
                Me.symbolImageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransparentColor() As Color
            Get
                Return Me.transparentColorField
            End Get
            Set
                Me.transparentColorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Returned image without extent or scale. Unlike MapImage, it cannot be placed on the map from
    ''' its own data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class ImageResult
        
        ''' <summary>
        ''' Backing bytes for ImageData. They are stored and returned by reference, as in MapImage.
        ''' </summary>
        Private imageDataField() As Byte
        
        ''' <summary>
        ''' URL text, kept separately from the bytes. Neither field is required by any code here.
        ''' </summary>
        Private imageURLField As String
        
        ''' <summary>
        ''' Pixel height. It defaults to 0 and is written even when 0.
        ''' </summary>
        Private imageHeightField As Integer
        
        ''' <summary>
        ''' Pixel width. It is not checked against the height or the data length.
        ''' </summary>
        Private imageWidthField As Integer
        
        ''' <summary>
        ''' DPI as a Double, passed through unchanged.
        ''' </summary>
        Private imageDPIField As Double
        
        ''' <summary>
        ''' Same base64 rule as MapImage.ImageData: 3 bytes to 4 characters, and Nothing omits the
        ''' element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property ImageData() As Byte()
            Get
                Return Me.imageDataField
            End Get
            Set
                Me.imageDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing omits ImageURL, while an empty string writes an empty element, the same as in
        ''' MapImage.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageURL() As String
            Get
                Return Me.imageURLField
            End Get
            Set
                Me.imageURLField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageHeight() As Integer
            Get
                Return Me.imageHeightField
            End Get
            Set
                Me.imageHeightField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageWidth() As Integer
            Get
                Return Me.imageWidthField
            End Get
            Set
                Me.imageWidthField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ImageDPI() As Double
            Get
                Return Me.imageDPIField
            End Get
            Set
                Me.imageDPIField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One feature hit by an identify request. An absent LayerID reads as 0 and cannot be told
    ''' apart from a layer whose ID is 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerIdentifyResult
        
        ''' <summary>
        ''' The layer is referred to by Integer ID only. The layer's name travels separately in
        ''' Name.
        ''' </summary>
        Private layerIDField As Integer
        
        ''' <summary>
        ''' Name is a plain string. No code here checks that it agrees with LayerID.
        ''' </summary>
        Private nameField As String
        
        ''' <summary>
        ''' Attribute values of the hit feature are held as one PropertySet rather than as typed
        ''' fields, so callers look values up inside it.
        ''' </summary>
        Private propertiesField As PropertySet
        
        ''' <summary>
        ''' Geometry of the hit feature. It is Nothing when the message has no Shape element.
        ''' </summary>
        Private shapeField As Geometry
        
        ''' <summary>
        ''' Related records for the hit feature, stored by reference.
        ''' </summary>
        Private relationshipsField() As MapServerRelationship
        
        ''' <summary>
        ''' The element is always written. A default-built result therefore sends LayerID 0.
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
        Public Property Properties() As PropertySet
            Get
                Return Me.propertiesField
            End Get
            Set
                Me.propertiesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The Shape element's content comes from Geometry's own XML mapping. This class does not
        ''' read or change it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Shape() As Geometry
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same wrapper rule as the other arrays: Nothing omits the element, and an empty array
        ''' writes an empty wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Relationships() As MapServerRelationship()
            Get
                Return Me.relationshipsField
            End Get
            Set
                Me.relationshipsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One feature matched by a find request. Value is a String whatever the type of the matched
    ''' field, so callers convert it themselves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Class MapServerFindResult
        
        ''' <summary>
        ''' The matched value as text. This class does not parse or trim it.
        ''' </summary>
        Private valueField As String
        
        ''' <summary>
        ''' As with the identify result, absent LayerID and FeatureID elements both read as 0.
        ''' </summary>
        Private layerIDField As Integer
        
        ''' <summary>
        ''' The feature ID and LayerID together point at the matched feature, and FieldName names
        ''' the field that held Value.
        ''' </summary>
        Private featureIDField As Integer
        
        ''' <summary>
        ''' Name of the field that matched. Nothing omits the element.
        ''' </summary>
        Private fieldNameField As String
        
        ''' <summary>
        ''' Geometry of the matched feature, stored by reference.
        ''' </summary>
        Private shapeField As Geometry
        
        ''' <summary>
        ''' Other attribute values of the matched feature, held in a PropertySet.
        ''' </summary>
        Private propertiesField As PropertySet
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                ' In this setter, value is the implicit Set parameter, which hides the property of
                ' the same name. The assignment stores the incoming string and does not call the
                ' property again.
                Me.valueField = value
            End Set
        End Property
        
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
        ''' FeatureID is written even when it is 0, as with every Integer member here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FeatureID() As Integer
            Get
                Return Me.featureIDField
            End Get
            Set
                Me.featureIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FieldName() As String
            Get
                Return Me.fieldNameField
            End Get
            Set
                Me.fieldNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Shape() As Geometry
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Properties() As PropertySet
            Get
                Return Me.propertiesField
            End Get
            Set
                Me.propertiesField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of one asynchronous call. Result gives the return value only after the
    ''' error and cancellation checks pass.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDocumentInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw outputs of the call. Only index 0 is ever read by Result, and nothing here
        ''' checks the array's length or the types of its elements.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly. Code outside it can only read these
        ''' arguments, not build them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancellation flag and the user state. Error,
            ' Cancelled, UserState and RaiseExceptionIfNecessary all read them from there.
            MyBase.New(exception, cancelled, userState)
            ' The array is kept by reference and not copied. Later changes to its elements by the
            ' caller show through Result.
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Each read of Result runs the checks and the cast again. The value is not cached.
        ''' </summary>
        Public ReadOnly Property Result() As PropertySet
            Get
                ' RaiseExceptionIfNecessary must run before results is read. A cancelled call
                ' makes it throw InvalidOperationException, and a set Error makes it throw
                ' TargetInvocationException wrapping that error. After a failure, results may hold
                ' nothing usable, so reading it first would hide the real cause behind a cast or
                ' null error.
                Me.RaiseExceptionIfNecessary
                ' Only the first element of results is the return value. An empty array throws
                ' IndexOutOfRangeException and a Nothing array throws NullReferenceException, even
                ' when no error was reported. An element of another reference type throws
                ' InvalidCastException.
                Return CType(Me.results(0),PropertySet)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as GetDocumentInfoCompletedEventArgs, with TileImageInfo as the result type.
    ''' Each completion class repeats this pattern and shares only AsyncCompletedEventArgs as a
    ''' base.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTileImageInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only element 0 of this array is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly, as with the other completion classes.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The array is stored by reference, as in the other completion arguments.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As TileImageInfo
            Get
                ' Throws before any cast when the call failed or was cancelled, so Result never
                ' returns a value from a failed call.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element returns Nothing. An element of any other class throws
                ' InvalidCastException.
                Return CType(Me.results(0),TileImageInfo)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureData2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw results of the call, kept by reference.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed QueryResult. This differs from QueryFeatureDataCompletedEventArgs, which
        ''' returns a RecordSet.
        ''' </summary>
        Public ReadOnly Property Result() As QueryResult
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element yields Nothing rather than an empty QueryResult.
                Return CType(Me.results(0),QueryResult)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetMapNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only element 0 of this array matters to Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed String, so the cast below goes through the language's string conversion
        ''' rather than a plain reference cast.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element stays Nothing and is not turned into an empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetSQLSyntaxInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed SQLSyntaxInfo. A Nothing element comes back as Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As SQLSyntaxInfo
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SQLSyntaxInfo)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ExportScaleBarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The scale bar comes back as an ImageResult, so it carries bytes or a URL and a pixel
        ''' size, but no extent or scale.
        ''' </summary>
        Public ReadOnly Property Result() As ImageResult
            Get
                Me.RaiseExceptionIfNecessary
                ' The same cast rule holds: Nothing stays Nothing, and any other class throws
                ' InvalidCastException.
                Return CType(Me.results(0),ImageResult)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetVirtualCacheDirectoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed String, like GetMapNameCompletedEventArgs.Result.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType from Object to String uses the language's runtime conversion. A boxed
                ' number would come back as its text, for example 5 as "5", instead of failing,
                ' and Nothing stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ComputeDistanceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' CType from Object to Double also parses strings: "12.5" gives 12.5, while a non-numeric
        ''' string throws InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Result() As Double
            Get
                Me.RaiseExceptionIfNecessary
                ' Converting a boxed value to Double this way turns Nothing into 0, so a missing
                ' distance reads as 0 instead of failing.
                Return CType(Me.results(0),Double)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetSupportedImageReturnTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is a single esriImageReturnType value, not an array of values.
        ''' </summary>
        Public ReadOnly Property Result() As esriImageReturnType
            Get
                Me.RaiseExceptionIfNecessary
                ' The boxed element is converted through the enum's underlying integer. A Nothing
                ' element becomes the member whose value is 0, not an error.
                Return CType(Me.results(0),esriImageReturnType)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureIDsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' A Nothing element yields Nothing rather than an empty FIDSet, so callers check before
        ''' use.
        ''' </summary>
        Public ReadOnly Property Result() As FIDSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),FIDSet)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed RecordSet. QueryFeatureData2CompletedEventArgs returns a QueryResult
        ''' instead.
        ''' </summary>
        Public ReadOnly Property Result() As RecordSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RecordSet)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ToMapPointsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The converted points come back as one Multipoint. A Nothing element yields Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As Multipoint
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Multipoint)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTileCacheInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is typed TileCacheInfo. An element of another class throws InvalidCastException
        ''' after the error checks have passed.
        ''' </summary>
        Public ReadOnly Property Result() As TileCacheInfo
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),TileCacheInfo)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryHyperlinksCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Result is an array type, so the cast below needs the element to be exactly a
        ''' MapServerHyperlink array, or Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As MapServerHyperlink()
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast succeeds only when results(0) already is a MapServerHyperlink array. A
                ' Nothing element yields Nothing, not an empty array, so callers must check before
                ' looping over it.
                Return CType(Me.results(0),MapServerHyperlink())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HasLayerCacheCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' CType from Object to Boolean uses the language's conversion: a boxed nonzero number
        ''' gives True, and the string "True" gives True.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element converts to False here, so a missing answer cannot be told
                ' apart from a real False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureIDs2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only element 0 of this array is read, as in QueryFeatureIDsCompletedEventArgs.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same FIDSet cast as QueryFeatureIDs. A Nothing element yields Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As FIDSet
            Get
                ' Throws for an error or a cancellation before the cast below runs.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),FIDSet)
            End Get
        End Property
    End Class
    
End Namespace
