' Declares plain data classes that System.Xml.Serialization.XmlSerializer reads from and writes to
' XML, all in one shared type namespace. Each concrete class pairs private backing fields with
' public read/write properties, and the serializer works only through those properties. The
' classes hold no logic, validation or defaults, so every value starts as Nothing until a caller
' or the serializer sets it. Empty Base classes carry XmlInclude, which lets a User subclass stand
' in wherever the Base type is named. waters_waters_UpdnObjinputUser nests the start, stop and
' output option classes as child elements, while waters_waters_NhdIndexingOutputUser carries batch
' and error values beside arrays of event and metadata records.
Imports System.Xml.Serialization

Namespace gov.ixdezo.ofmpub

''' <summary>
''' Holds one indexing result: batch values, error values, and arrays of area, point, line, evt2meta
''' and metadata records. The XmlType namespace is the one the serializer uses when it qualifies
''' this type, for example in an xsi:type value. Serializable lets field-based formatters copy the
''' private fields, and DebuggerStepThrough makes the debugger step over the accessors. The class
''' declares no constructor, so a new instance has every field set to Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_NhdIndexingOutputUser
    Inherits waters_waters_NhdIndexingOutputBase
    
    ''' <summary>
    ''' Each backing field below is read and written only through its matching property.
    ''' XmlSerializer ignores private fields, so a new field needs a public property before it
    ''' reaches the XML.
    ''' </summary>
    Private errorMessageField As String
    
    Private batchCommentsField As String
    
    Private areaEventsField() As waters_waters_NhdIndexingAreaUser
    
    ''' <summary>
    ''' A Nullable Integer whose HasValue is False stands for a value that was nil or missing in the
    ''' XML. Callers must check HasValue before reading Value, or Value throws
    ''' InvalidOperationException.
    ''' </summary>
    Private batchResolutionField As System.Nullable(Of Integer)
    
    Private evt2metaField() As waters_waters_NhdIndexingEvt2metaUser
    
    ''' <summary>
    ''' Decimal keeps fractional or very large numeric text exactly. For example, 12.5 or 3000000000
    ''' both read into this field, where an Integer field would reject them.
    ''' </summary>
    Private batchIdField As System.Nullable(Of Decimal)
    
    Private pointEventsField() As waters_waters_NhdIndexingPointUser
    
    Private lineEventsField() As waters_waters_NhdIndexingLineUser
    
    Private batchNameField As String
    
    Private batchDateField As System.Nullable(Of Date)
    
    Private batchProgramField As System.Nullable(Of Integer)
    
    Private errorCodeField As System.Nullable(Of Decimal)
    
    Private batchSmdateField As System.Nullable(Of Date)
    
    Private metadataField() As waters_waters_NhdIndexingMetadataUser
    
    ''' <summary>
    ''' Because IsNullable is true, a Nothing value is written as an empty errorMessage element with
    ''' xsi:nil set to true, instead of being left out. Reading that nil element gives Nothing
    ''' again, and an element absent from the XML also leaves the field at Nothing. With no
    ''' ElementName given, the element name is the property name, so renaming the property changes
    ''' the XML the class accepts.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property errorMessage() As String
        Get
            Return Me.errorMessageField
        End Get
        Set
            ' The setter stores the value as given and does not check length or content.
            Me.errorMessageField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchComments() As String
        Get
            Return Me.batchCommentsField
        End Get
        Set
            Me.batchCommentsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlArray makes areaEvents a wrapper element, and XmlArrayItem names each child element
    ''' "array". For example, two records serialize as an areaEvents element holding two array
    ''' elements, each carrying the area fields. Nothing is written as a nil wrapper, and a
    ''' zero-length array as an empty wrapper. On reading, an empty wrapper gives a zero-length
    ''' array rather than Nothing, so callers should handle both.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property areaEvents() As waters_waters_NhdIndexingAreaUser()
        Get
            Return Me.areaEventsField
        End Get
        Set
            ' Assigning an array stores the reference only. The caller and this object share the
            ' same array, so changes to its elements show through both.
            Me.areaEventsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The text of this element must parse as a 32-bit integer. For example, 3000000000 is above
    ''' Int32.MaxValue (2147483647), so reading it throws from the serializer. Fractional text such
    ''' as 1.5 also fails here, though it would be accepted by the Decimal properties.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchResolution() As System.Nullable(Of Integer)
        Get
            Return Me.batchResolutionField
        End Get
        Set
            Me.batchResolutionField = value
        End Set
    End Property
    
    ''' <summary>
    ''' This property follows the same wrapper-and-array-item layout as areaEvents, with each child
    ''' element named "array" and holding one evt2meta record.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property evt2meta() As waters_waters_NhdIndexingEvt2metaUser()
        Get
            Return Me.evt2metaField
        End Get
        Set
            Me.evt2metaField = value
        End Set
    End Property
    
    ''' <summary>
    ''' When present, the batch identifier is kept as a Decimal, so non-integral values such as 7.25
    ''' survive a read and write unchanged.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchId() As System.Nullable(Of Decimal)
        Get
            Return Me.batchIdField
        End Get
        Set
            Me.batchIdField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Point records are wrapped in the same way as areaEvents. An element whose xsi:type names a
    ''' class other than waters_waters_NhdIndexingPointUser or a known subclass makes
    ''' deserialization fail.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property pointEvents() As waters_waters_NhdIndexingPointUser()
        Get
            Return Me.pointEventsField
        End Get
        Set
            Me.pointEventsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Line records use the same array layout, with one "array" child element for each record.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property lineEvents() As waters_waters_NhdIndexingLineUser()
        Get
            Return Me.lineEventsField
        End Get
        Set
            Me.lineEventsField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchName() As String
        Get
            Return Me.batchNameField
        End Get
        Set
            Me.batchNameField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Date is mapped to xs:dateTime text. Text that does not parse as a dateTime throws during
    ''' reading, while nil or absent text leaves HasValue False.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchDate() As System.Nullable(Of Date)
        Get
            Return Me.batchDateField
        End Get
        Set
            Me.batchDateField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchProgram() As System.Nullable(Of Integer)
        Get
            Return Me.batchProgramField
        End Get
        Set
            Me.batchProgramField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The error code is a Decimal, while errorMessage is a separate string. The two are
    ''' independent, and neither property sets or checks the other.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property errorCode() As System.Nullable(Of Decimal)
        Get
            Return Me.errorCodeField
        End Get
        Set
            Me.errorCodeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property batchSmdate() As System.Nullable(Of Date)
        Get
            Return Me.batchSmdateField
        End Get
        Set
            Me.batchSmdateField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Metadata records use the same wrapper layout. Setting Nothing writes a nil wrapper, not an
    ''' absent one.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property metadata() As waters_waters_NhdIndexingMetadataUser()
        Get
            Return Me.metadataField
        End Get
        Set
            Me.metadataField = value
        End Set
    End Property
End Class

''' <summary>
''' Holds one area record with identifiers, source fields, dates, a shape string and an area value.
''' It derives from waters_waters_NhdIndexingAreaBase, whose XmlInclude lets the serializer accept
''' it where the Base type is expected.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_NhdIndexingAreaUser
    Inherits waters_waters_NhdIndexingAreaBase
    
    Private startDateField As System.Nullable(Of Date)
    
    ''' <summary>
    ''' This is Integer here, while comid below is Decimal. For example, 2147483648 fits comid but
    ''' fails to deserialize into featurecomid, because it is one past Int32.MaxValue.
    ''' </summary>
    Private featurecomidField As System.Nullable(Of Integer)
    
    Private featureclassrefField As System.Nullable(Of Integer)
    
    Private comidField As System.Nullable(Of Decimal)
    
    Private sourceOriginatorField As String
    
    Private sourceDatadescField As String
    
    Private featuredetailurlField As String
    
    Private endDateField As System.Nullable(Of Date)
    
    ''' <summary>
    ''' The shape is kept as raw text. This class does not parse or check any geometry format.
    ''' </summary>
    Private shapeField As String
    
    Private reachresolutionField As System.Nullable(Of Integer)
    
    ''' <summary>
    ''' Area is a Decimal, so a fractional value such as 0.0042 keeps its exact digits through a
    ''' read and write.
    ''' </summary>
    Private shapeAreaField As System.Nullable(Of Decimal)
    
    Private reachcodeField As String
    
    Private geogstateField As String
    
    Private eventdateField As System.Nullable(Of Date)
    
    Private sourceFeatureidField As String
    
    Private objectidField As System.Nullable(Of Integer)
    
    Private clipReferenceField As String
    
    Private cycleYearField As String
    
    Private eventtypeField As String
    
    ''' <summary>
    ''' This is a nullable Date like startDate and endDate. The class does not check that startDate
    ''' comes before endDate.
    ''' </summary>
    Private reachsmdateField As System.Nullable(Of Date)
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startDate() As System.Nullable(Of Date)
        Get
            Return Me.startDateField
        End Get
        Set
            Me.startDateField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property featurecomid() As System.Nullable(Of Integer)
        Get
            Return Me.featurecomidField
        End Get
        Set
            Me.featurecomidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property featureclassref() As System.Nullable(Of Integer)
        Get
            Return Me.featureclassrefField
        End Get
        Set
            Me.featureclassrefField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property comid() As System.Nullable(Of Decimal)
        Get
            Return Me.comidField
        End Get
        Set
            Me.comidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceOriginator() As String
        Get
            Return Me.sourceOriginatorField
        End Get
        Set
            Me.sourceOriginatorField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceDatadesc() As String
        Get
            Return Me.sourceDatadescField
        End Get
        Set
            Me.sourceDatadescField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property featuredetailurl() As String
        Get
            Return Me.featuredetailurlField
        End Get
        Set
            Me.featuredetailurlField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property endDate() As System.Nullable(Of Date)
        Get
            Return Me.endDateField
        End Get
        Set
            Me.endDateField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property shape() As String
        Get
            Return Me.shapeField
        End Get
        Set
            Me.shapeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property reachresolution() As System.Nullable(Of Integer)
        Get
            Return Me.reachresolutionField
        End Get
        Set
            Me.reachresolutionField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property shapeArea() As System.Nullable(Of Decimal)
        Get
            Return Me.shapeAreaField
        End Get
        Set
            Me.shapeAreaField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property reachcode() As String
        Get
            Return Me.reachcodeField
        End Get
        Set
            Me.reachcodeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property geogstate() As String
        Get
            Return Me.geogstateField
        End Get
        Set
            Me.geogstateField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property eventdate() As System.Nullable(Of Date)
        Get
            Return Me.eventdateField
        End Get
        Set
            Me.eventdateField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceFeatureid() As String
        Get
            Return Me.sourceFeatureidField
        End Get
        Set
            Me.sourceFeatureidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property objectid() As System.Nullable(Of Integer)
        Get
            Return Me.objectidField
        End Get
        Set
            Me.objectidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property clipReference() As String
        Get
            Return Me.clipReferenceField
        End Get
        Set
            Me.clipReferenceField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property cycleYear() As String
        Get
            Return Me.cycleYearField
        End Get
        Set
            Me.cycleYearField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property eventtype() As String
        Get
            Return Me.eventtypeField
        End Get
        Set
            Me.eventtypeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property reachsmdate() As System.Nullable(Of Date)
        Get
            Return Me.reachsmdateField
        End Get
        Set
            Me.reachsmdateField = value
        End Set
    End Property
End Class

''' <summary>
''' This empty base class only carries XmlInclude for waters_waters_NhdIndexingAreaUser. Through
''' that attribute, the serializer writes xsi:type for a User instance held as the Base type and
''' builds a User when it reads that xsi:type. Removing the attribute makes such elements fail to
''' serialize or deserialize.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingAreaUser))>  _
Public Class waters_waters_NhdIndexingAreaBase
End Class

''' <summary>
''' An empty base class whose XmlInclude links it to waters_waters_UpdnRecstopOptionsUser, so that
''' subclass can travel where the Base type is declared.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecstopOptionsUser))>  _
Public Class waters_waters_UpdnRecstopOptionsBase
End Class

''' <summary>
''' Holds the stop settings for a request: time, measure, distance and identifier values, plus
''' string fields. waters_waters_UpdnObjinputUser carries it as its stopOptions element, and every
''' member may be Nothing, which writes nil.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRecstopOptionsUser
    Inherits waters_waters_UpdnRecstopOptionsBase
    
    ''' <summary>
    ''' All the numeric stop values are Decimal, so fractional inputs such as 12.5 are kept exactly.
    ''' None of them is range-checked.
    ''' </summary>
    Private stopTimeOfTravelField As System.Nullable(Of Decimal)
    
    Private stopMeasureField As System.Nullable(Of Decimal)
    
    Private stopComidField As System.Nullable(Of Decimal)
    
    Private stopDistancekmField As System.Nullable(Of Decimal)
    
    ''' <summary>
    ''' This is a string rather than a Boolean. Any text is accepted and sent as written.
    ''' </summary>
    Private stopBottomOfPathField As String
    
    Private stopSourceFeatureidField As String
    
    Private stopReachcodeField As String
    
    Private stopSourceProgramField As String
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopTimeOfTravel() As System.Nullable(Of Decimal)
        Get
            Return Me.stopTimeOfTravelField
        End Get
        Set
            Me.stopTimeOfTravelField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopMeasure() As System.Nullable(Of Decimal)
        Get
            Return Me.stopMeasureField
        End Get
        Set
            Me.stopMeasureField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopComid() As System.Nullable(Of Decimal)
        Get
            Return Me.stopComidField
        End Get
        Set
            Me.stopComidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopDistancekm() As System.Nullable(Of Decimal)
        Get
            Return Me.stopDistancekmField
        End Get
        Set
            Me.stopDistancekmField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopBottomOfPath() As String
        Get
            Return Me.stopBottomOfPathField
        End Get
        Set
            Me.stopBottomOfPathField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopSourceFeatureid() As String
        Get
            Return Me.stopSourceFeatureidField
        End Get
        Set
            Me.stopSourceFeatureidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopReachcode() As String
        Get
            Return Me.stopReachcodeField
        End Get
        Set
            Me.stopReachcodeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopSourceProgram() As String
        Get
            Return Me.stopSourceProgramField
        End Get
        Set
            Me.stopSourceProgramField = value
        End Set
    End Property
End Class

''' <summary>
''' An empty base class whose XmlInclude links it to waters_waters_UpdnRecstartOptionsUser.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecstartOptionsUser))>  _
Public Class waters_waters_UpdnRecstartOptionsBase
End Class

''' <summary>
''' Holds the start settings: source feature and program strings, a numeric identifier, a measure
''' and a reach code. waters_waters_UpdnObjinputUser carries it as its startOptions element. The
''' class does not require any particular field to be set.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRecstartOptionsUser
    Inherits waters_waters_UpdnRecstartOptionsBase
    
    Private startSourceFeatureidField As String
    
    Private startSourceProgramField As String
    
    Private startComidField As System.Nullable(Of Decimal)
    
    Private startMeasureField As System.Nullable(Of Decimal)
    
    Private startReachcodeField As String
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startSourceFeatureid() As String
        Get
            Return Me.startSourceFeatureidField
        End Get
        Set
            Me.startSourceFeatureidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startSourceProgram() As String
        Get
            Return Me.startSourceProgramField
        End Get
        Set
            Me.startSourceProgramField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startComid() As System.Nullable(Of Decimal)
        Get
            Return Me.startComidField
        End Get
        Set
            Me.startComidField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startMeasure() As System.Nullable(Of Decimal)
        Get
            Return Me.startMeasureField
        End Get
        Set
            Me.startMeasureField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startReachcode() As String
        Get
            Return Me.startReachcodeField
        End Get
        Set
            Me.startReachcodeField = value
        End Set
    End Property
End Class

''' <summary>
''' An empty base class whose XmlInclude links it to waters_waters_UpdnRecoutputOptionsUser.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecoutputOptionsUser))>  _
Public Class waters_waters_UpdnRecoutputOptionsBase
End Class

''' <summary>
''' Holds the output settings as two single strings and two string arrays.
''' waters_waters_UpdnObjinputUser carries it as its outputOptions element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRecoutputOptionsUser
    Inherits waters_waters_UpdnRecoutputOptionsBase
    
    ''' <summary>
    ''' flowlinelist is one string element, unlike nearestEntityList and eventList below, which are
    ''' arrays of strings.
    ''' </summary>
    Private flowlinelistField As String
    
    Private nearestEntityListField() As String
    
    Private eventListField() As String
    
    Private traversalSummaryField As String

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property flowlinelist() As String
        Get
            Return Me.flowlinelistField
        End Get
        Set
            Me.flowlinelistField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Each string becomes its own "array" child element inside a nearestEntityList wrapper. For
    ''' example, the values A and B write two array elements, in order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property nearestEntityList() As String()
        Get
            Return Me.nearestEntityListField
        End Get
        Set
            Me.nearestEntityListField = value
        End Set
    End Property
    
    ''' <summary>
    ''' eventList uses the same layout. A zero-length array writes an empty wrapper, and Nothing
    ''' writes a nil wrapper.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
     System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
    Public Property eventList() As String()
        Get
            Return Me.eventListField
        End Get
        Set
            Me.eventListField = value
        End Set
    End Property
    
    ''' <summary>
    ''' This is a single string element, separate from the traversal summary class defined later in
    ''' this file.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property traversalSummary() As String
        Get
            Return Me.traversalSummaryField
        End Get
        Set
            Me.traversalSummaryField = value
        End Set
    End Property
End Class

''' <summary>
''' An empty base class whose XmlInclude links it to waters_waters_UpdnObjinputUser.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjinputUser))>  _
Public Class waters_waters_UpdnObjinputBase
End Class

''' <summary>
''' Groups one navigation request: a navigationType string plus the start, stop and output option
''' objects, each written as a nested child element. The properties are declared as the User types,
''' so the serializer writes those children without xsi:type. Any child left as Nothing is sent as a
''' nil element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnObjinputUser
    Inherits waters_waters_UpdnObjinputBase
    
    Private outputOptionsField As waters_waters_UpdnRecoutputOptionsUser
    
    ''' <summary>
    ''' The navigation type is free text. This class does not limit it to any set of values.
    ''' </summary>
    Private navigationTypeField As String
    
    Private startOptionsField As waters_waters_UpdnRecstartOptionsUser
    
    Private stopOptionsField As waters_waters_UpdnRecstopOptionsUser

    ''' <summary>
    ''' The getter returns the stored object itself, so callers that change its members change this
    ''' request as well.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property outputOptions() As waters_waters_UpdnRecoutputOptionsUser
        Get
            Return Me.outputOptionsField
        End Get
        Set
            Me.outputOptionsField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property navigationType() As String
        Get
            Return Me.navigationTypeField
        End Get
        Set
            Me.navigationTypeField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startOptions() As waters_waters_UpdnRecstartOptionsUser
        Get
            Return Me.startOptionsField
        End Get
        Set
            Me.startOptionsField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property stopOptions() As waters_waters_UpdnRecstopOptionsUser
        Get
            Return Me.stopOptionsField
        End Get
        Set
            Me.stopOptionsField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecflowlineinfoUser))>  _
Public Class waters_waters_UpdnRecflowlineinfoBase
End Class

''' <summary>
''' Pairs a Decimal identifier with a Decimal measure. Both are nullable and serialize as nil when
''' unset.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRecflowlineinfoUser
    Inherits waters_waters_UpdnRecflowlineinfoBase
    
    Private comidField As System.Nullable(Of Decimal)
    
    Private measureField As System.Nullable(Of Decimal)

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property comid() As System.Nullable(Of Decimal)
        Get
            Return Me.comidField
        End Get
        Set
            Me.comidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property measure() As System.Nullable(Of Decimal)
        Get
            Return Me.measureField
        End Get
        Set
            Me.measureField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRectraversalSummaryUser))>  _
Public Class waters_waters_UpdnRectraversalSummaryBase
End Class

''' <summary>
''' Holds two Decimal totals. The count is Decimal rather than Integer, so the serializer also
''' accepts text such as 4.0 for it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRectraversalSummaryUser
    Inherits waters_waters_UpdnRectraversalSummaryBase
    
    Private totalFlowlinesTraversedField As System.Nullable(Of Decimal)
    
    Private totalKmNavigatedField As System.Nullable(Of Decimal)

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property totalFlowlinesTraversed() As System.Nullable(Of Decimal)
        Get
            Return Me.totalFlowlinesTraversedField
        End Get
        Set
            Me.totalFlowlinesTraversedField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property totalKmNavigated() As System.Nullable(Of Decimal)
        Get
            Return Me.totalKmNavigatedField
        End Get
        Set
            Me.totalKmNavigatedField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnReceventEncounteredUser))>  _
Public Class waters_waters_UpdnReceventEncounteredBase
End Class

''' <summary>
''' Holds one encountered-event record: from, to and start measures, travel distance and time,
''' several Decimal identifiers, and reach code and source strings. The class keeps each value as
''' read and does not check that fromMeasure is below toMeasure.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnReceventEncounteredUser
    Inherits waters_waters_UpdnReceventEncounteredBase
    
    Private fromMeasureField As System.Nullable(Of Decimal)
    
    Private toMeasureField As System.Nullable(Of Decimal)
    
    ''' <summary>
    ''' traveledDistancekm and traveledTime are independent Decimals. The class does not derive
    ''' either one from the other.
    ''' </summary>
    Private traveledDistancekmField As System.Nullable(Of Decimal)
    
    Private flcomidField As System.Nullable(Of Decimal)
    
    Private startMeasureField As System.Nullable(Of Decimal)
    
    Private reachcodeField As String
    
    Private sourceFeatureidField As String
    
    Private startcomidField As System.Nullable(Of Decimal)
    
    Private sourceProgramField As String
    
    Private traveledTimeField As System.Nullable(Of Decimal)
    
    Private evtcomidField As System.Nullable(Of Decimal)

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property fromMeasure() As System.Nullable(Of Decimal)
        Get
            Return Me.fromMeasureField
        End Get
        Set
            Me.fromMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property toMeasure() As System.Nullable(Of Decimal)
        Get
            Return Me.toMeasureField
        End Get
        Set
            Me.toMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property traveledDistancekm() As System.Nullable(Of Decimal)
        Get
            Return Me.traveledDistancekmField
        End Get
        Set
            Me.traveledDistancekmField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property flcomid() As System.Nullable(Of Decimal)
        Get
            Return Me.flcomidField
        End Get
        Set
            Me.flcomidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startMeasure() As System.Nullable(Of Decimal)
        Get
            Return Me.startMeasureField
        End Get
        Set
            Me.startMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property reachcode() As String
        Get
            Return Me.reachcodeField
        End Get
        Set
            Me.reachcodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceFeatureid() As String
        Get
            Return Me.sourceFeatureidField
        End Get
        Set
            Me.sourceFeatureidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startcomid() As System.Nullable(Of Decimal)
        Get
            Return Me.startcomidField
        End Get
        Set
            Me.startcomidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceProgram() As String
        Get
            Return Me.sourceProgramField
        End Get
        Set
            Me.sourceProgramField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property traveledTime() As System.Nullable(Of Decimal)
        Get
            Return Me.traveledTimeField
        End Get
        Set
            Me.traveledTimeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property evtcomid() As System.Nullable(Of Decimal)
        Get
            Return Me.evtcomidField
        End Get
        Set
            Me.evtcomidField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecentityEncounteredUser))>  _
Public Class waters_waters_UpdnRecentityEncounteredBase
End Class

''' <summary>
''' Holds one encountered-entity record: a single measure, travel distance and time, and identifier
''' and source fields. It shares several property names with the event record above but does not
''' inherit from it, so the two types cannot be used in place of each other.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
Public Class waters_waters_UpdnRecentityEncounteredUser
    Inherits waters_waters_UpdnRecentityEncounteredBase
    
    Private measureField As System.Nullable(Of Decimal)
    
    Private traveledDistancekmField As System.Nullable(Of Decimal)
    
    Private reachcodeField As String
    
    Private sourceFeatureidField As String
    
    Private startcomidField As System.Nullable(Of Decimal)
    
    Private sourceProgramField As String
    
    Private traveledTimeField As System.Nullable(Of Decimal)

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property measure() As System.Nullable(Of Decimal)
        Get
            Return Me.measureField
        End Get
        Set
            Me.measureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property traveledDistancekm() As System.Nullable(Of Decimal)
        Get
            Return Me.traveledDistancekmField
        End Get
        Set
            Me.traveledDistancekmField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property reachcode() As String
        Get
            Return Me.reachcodeField
        End Get
        Set
            Me.reachcodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceFeatureid() As String
        Get
            Return Me.sourceFeatureidField
        End Get
        Set
            Me.sourceFeatureidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property startcomid() As System.Nullable(Of Decimal)
        Get
            Return Me.startcomidField
        End Get
        Set
            Me.startcomidField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property sourceProgram() As String
        Get
            Return Me.sourceProgramField
        End Get
        Set
            Me.sourceProgramField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
    Public Property traveledTime() As System.Nullable(Of Decimal)
        Get
            Return Me.traveledTimeField
        End Get
        Set
            Me.traveledTimeField = value
        End Set
    End Property
End Class

''' <summary>
''' An empty base class whose XmlInclude names waters_waters_UpdnObjoutputUser. Wherever this Base
''' type is declared, the serializer accepts elements whose xsi:type names that class.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjoutputUser))>  _
Public Class waters_waters_UpdnObjoutputBase
End Class

End Namespace
