' Carries the result of a query and the options that shape it. QueryResultOptions picks a format,
' extra format properties and an optional transformation, given as well-known text or a numeric
' id. QueryResult holds raw bytes, a URL string and an object, any of which may be Nothing;
' nothing here records or checks which of them is filled. All members are plain field accessors
' read and written by the XML serializer.
Namespace ValdeRo
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class QueryResult

    ''' <summary>
    ''' The base64Binary data type makes the serializer write these bytes as base64 text. For
    ''' example, a 3-byte array becomes a 4-character string, and reading decodes it back into a new
    ''' array.
    ''' </summary>
    Private mimeDataField() As Byte

    Private uRLField As String

    ''' <summary>
    ''' This is typed as Object, so a primitive value carries an xsi:type and round-trips as its
    ''' .NET type, and a type unknown to the serializer cannot be written. The property is bracketed
    ''' as [Object] because Object is a keyword.
    ''' </summary>
    Private objectField As Object

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
    Public Property MimeData() As Byte()
        Get
            Return Me.mimeDataField
        End Get
        Set(ByVal value As Byte())
            Me.mimeDataField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property URL() As String
        Get
            Return Me.uRLField
        End Get
        Set(ByVal value As String)
            Me.uRLField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property [Object]() As Object
        Get
            Return Me.objectField
        End Get
        Set(ByVal value As Object)
            Me.objectField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class QueryResultOptions

    ''' <summary>
    ''' Format is an enum and is always written, while FormatProperties and GeoTransformation are
    ''' omitted when Nothing.
    ''' </summary>
    Private formatField As esriQueryResultFormat

    Private formatPropertiesField As PropertySet

    Private geoTransformationField As GeoTransformation

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property Format() As esriQueryResultFormat
        Get
            Return Me.formatField
        End Get
        Set(ByVal value As esriQueryResultFormat)
            Me.formatField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property FormatProperties() As PropertySet
        Get
            Return Me.formatPropertiesField
        End Get
        Set(ByVal value As PropertySet)
            Me.formatPropertiesField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property GeoTransformation() As GeoTransformation
        Get
            Return Me.geoTransformationField
        End Get
        Set(ByVal value As GeoTransformation)
            Me.geoTransformationField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
Public Class GeoTransformation

    Private wKTField As String

    ''' <summary>
    ''' WKID is written only while WKIDSpecified is True, so WKID = 25 with the flag False sends
    ''' only WKT, if WKT is set. Assigning WKID does not raise the flag. WKT and WKID are
    ''' independent, and both may be sent together.
    ''' </summary>
    Private wKIDField As Integer

    Private wKIDFieldSpecified As Boolean

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property WKT() As String
        Get
            Return Me.wKTField
        End Get
        Set(ByVal value As String)
            Me.wKTField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property WKID() As Integer
        Get
            Return Me.wKIDField
        End Get
        Set(ByVal value As Integer)
            Me.wKIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property WKIDSpecified() As Boolean
        Get
            Return Me.wKIDFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.wKIDFieldSpecified = value
        End Set
    End Property
End Class
End Namespace
