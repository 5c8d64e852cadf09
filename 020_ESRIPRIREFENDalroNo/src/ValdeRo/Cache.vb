' Describes a map tile cache as plain data objects that the XML serializer reads and writes. A
' CacheDescriptionInfo holds the tiling, image and cache-control settings, a list of per-layer
' cache flags and the service type, each as a child element. Every property is a straight field
' accessor, so nothing is validated or computed on set, and zero, False and Nothing pass through
' unchanged. Child elements are written without a namespace prefix because of the Unqualified
' form, while the types themselves belong to the namespace given on each class.
' ArrayOfLayerCacheInfo is the one place with logic, offering a single-item view over its array.
Namespace ValdeRo
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class CacheControlInfo

    ''' <summary>
    ''' This is a value type with no Specified companion, so the element is always written, and an
    ''' absent element on read leaves it False.
    ''' </summary>
    Private clientCachingAllowedField As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property ClientCachingAllowed() As Boolean
        Get
            Return Me.clientCachingAllowedField
        End Get
        Set(ByVal value As Boolean)
            Me.clientCachingAllowedField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class CacheDescriptionInfo

    ''' <summary>
    ''' Reference-typed members like this one are omitted from the output when Nothing and stay
    ''' Nothing after reading XML that lacks them, so callers must check them before dereferencing.
    ''' </summary>
    Private tileCacheInfoField As TileCacheInfo

    Private tileImageInfoField As TileImageInfo

    Private layerCacheInfosField As ArrayOfLayerCacheInfo

    Private cacheControlInfoField As CacheControlInfo

    ''' <summary>
    ''' This enum has no Specified flag, so it is always written, and a missing element on read
    ''' leaves the enum's zero value.
    ''' </summary>
    Private serviceTypeField As esriCachedMapServiceType

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property TileCacheInfo() As TileCacheInfo
        Get
            Return Me.tileCacheInfoField
        End Get
        Set(ByVal value As TileCacheInfo)
            Me.tileCacheInfoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property TileImageInfo() As TileImageInfo
        Get
            Return Me.tileImageInfoField
        End Get
        Set(ByVal value As TileImageInfo)
            Me.tileImageInfoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property LayerCacheInfos() As ArrayOfLayerCacheInfo
        Get
            Return Me.layerCacheInfosField
        End Get
        Set(ByVal value As ArrayOfLayerCacheInfo)
            Me.layerCacheInfosField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property CacheControlInfo() As CacheControlInfo
        Get
            Return Me.cacheControlInfoField
        End Get
        Set(ByVal value As CacheControlInfo)
            Me.cacheControlInfoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property ServiceType() As esriCachedMapServiceType
        Get
            Return Me.serviceTypeField
        End Get
        Set(ByVal value As esriCachedMapServiceType)
            Me.serviceTypeField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class LODInfo

    ''' <summary>
    ''' One level of detail, stored as a level number, a scale and a resolution. The three values
    ''' are stored independently, and no relation between them is derived or enforced, so whoever
    ''' fills the object must supply values that agree.
    ''' </summary>
    Private levelIDField As Integer

    ''' <summary>
    ''' Doubles pass through the XML serializer's invariant round-trip formatting, so scale and
    ''' resolution survive a write and read unchanged whatever the current culture.
    ''' </summary>
    Private scaleField As Double

    Private resolutionField As Double

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property LevelID() As Integer
        Get
            Return Me.levelIDField
        End Get
        Set(ByVal value As Integer)
            Me.levelIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Scale() As Double
        Get
            Return Me.scaleField
        End Get
        Set(ByVal value As Double)
            Me.scaleField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Resolution() As Double
        Get
            Return Me.resolutionField
        End Get
        Set(ByVal value As Double)
            Me.resolutionField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class TileImageInfo

    ''' <summary>
    ''' The format and antialiasing settings are free strings rather than enums, so any text is
    ''' accepted. Compression quality is an integer with no range check.
    ''' </summary>
    Private cacheTileFormatField As String

    Private compressionQualityField As Integer

    Private antialiasingField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property CacheTileFormat() As String
        Get
            Return Me.cacheTileFormatField
        End Get
        Set(ByVal value As String)
            Me.cacheTileFormatField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property CompressionQuality() As Integer
        Get
            Return Me.compressionQualityField
        End Get
        Set(ByVal value As Integer)
            Me.compressionQualityField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Antialiasing() As String
        Get
            Return Me.antialiasingField
        End Get
        Set(ByVal value As String)
            Me.antialiasingField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class ArrayOfLayerCacheInfo

    ''' <summary>
    ''' This backing array is shared by both public properties below. LayerCacheInfoItems exposes
    ''' the whole array and LayerCacheInfo exposes only its first entry, so a change made through
    ''' either one is seen by the other.
    ''' </summary>
    Private layerCacheInfoItemsField() As LayerCacheInfo

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property LayerCacheInfo() As LayerCacheInfo
        Get
            ' The serializer ignores this view, so the first item is not written twice. Empty and
            ' Nothing are treated alike: with no items the view reports Nothing instead of raising
            ' an index error. With items {a, b, c} it returns a and never looks at b or c.
            If (Me.layerCacheInfoItemsField Is Nothing) OrElse (Me.layerCacheInfoItemsField.Length = 0) Then
                Return Nothing
            End If
            Return Me.layerCacheInfoItemsField(0)
        End Get
        Set(ByVal value As LayerCacheInfo)
            ' Setting replaces the whole array, not just its first slot, so assigning x to a
            ' holder of {a, b, c} leaves {x} and b and c are lost. Assigning Nothing clears the
            ' array instead of storing a one-element array that holds Nothing.
            If value Is Nothing Then
                Me.layerCacheInfoItemsField = Nothing
            Else
                Me.layerCacheInfoItemsField = New LayerCacheInfo() {value}
            End If
        End Set
    End Property

    ''' <summary>
    ''' Serializes as a wrapper element around any number of LayerCacheInfo children. Nothing leaves the
    ''' wrapper empty.
    ''' </summary>
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("LayerCacheInfo", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property LayerCacheInfoItems() As LayerCacheInfo()
        Get
            ' Because XmlElementAttribute sits on an array, each item becomes a repeated sibling
            ' element directly inside the wrapper, with no extra array element around them. On
            ' read, the serializer builds a new array from every such sibling and assigns it
            ' through the setter, so any array held before is replaced, not appended to.
            Return Me.layerCacheInfoItemsField
        End Get
        Set(ByVal value As LayerCacheInfo())
            Me.layerCacheInfoItemsField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class LayerCacheInfo

    ''' <summary>
    ''' Pairs a layer number with a cache flag. Both are value types, so each element is always
    ''' written, and they default to 0 and False when missing on read.
    ''' </summary>
    Private layerIDField As Integer

    Private hasCacheField As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property LayerID() As Integer
        Get
            Return Me.layerIDField
        End Get
        Set(ByVal value As Integer)
            Me.layerIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property HasCache() As Boolean
        Get
            Return Me.hasCacheField
        End Get
        Set(ByVal value As Boolean)
            Me.hasCacheField = value
        End Set
    End Property
End Class
End Namespace
