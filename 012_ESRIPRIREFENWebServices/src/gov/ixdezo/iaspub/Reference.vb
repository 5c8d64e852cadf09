' Holds the data classes that XmlSerializer reads and writes, under SOAP encoding, for the
' payloads of a web-service client. Each class stores private fields behind matching public
' read/write properties and has no logic of its own. Single records are grouped by thin wrapper
' classes whose one member is an array property named array, and two output classes nest those
' wrappers into a whole response. Control reaches these types through the serializer, which builds
' each object with its parameterless constructor and then sets properties as it meets matching
' elements. No Shared members exist, so instances share no state, and no call order is needed
' beyond setting a property before reading it.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.iaspub

    ''' <summary>
    ''' Wraps a plain String array so it can travel as a named SOAP-encoded type;
    ''' waters_waters_UpdnRecoutputOptionsUser uses it for eventList and nearestEntityList. The
    ''' attributes let the runtime serialize its fields, keep the debugger from stepping into its
    ''' accessors, make designers open it as code, and fix the namespace the SOAP serializer writes
    ''' for the type. The serializer uses the class name as the type name on the wire, so renaming
    ''' the class renames the type the service sees.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_OwStringVry

        ''' <summary>
        ''' Starts as Nothing and stays so until set. Callers must test it before iterating, because
        ''' For Each over Nothing throws NullReferenceException.
        ''' </summary>
        Private arrayField() As String

        ''' <summary>
        ''' The serializer uses the property name, not the field name, as the element name, so
        ''' renaming array stops it matching the element in the service's payload and leaves the
        ''' field Nothing.
        ''' </summary>
        Public Property array() As String()
            Get
                Return Me.arrayField
            End Get
            Set
                ' Stores the caller's array reference, not a copy. For example, set array to
                ' {"a","b"}, then assign "z" to element 0 of the original array: the next read of
                ' array returns {"z","b"}, and that is also what gets serialized.
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One event record held in waters_waters_IdentifyServiceEvtList, with the same class
    ''' attributes as waters_waters_OwStringVry. Numeric members are Decimal and dates are Date. A
    ''' member missing from a payload therefore reads back as 0 or as the Date default (midnight,
    ''' January 1 of year 1), not as Nothing. The class carries no flag that tells an absent value
    ''' from a real zero, so callers must treat 0 as possibly meaning "not sent".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_IdentifyServiceEvtResultsUser

        ''' <summary>
        ''' String members stay Nothing when the payload omits them; test them with
        ''' String.IsNullOrEmpty before calling methods on them.
        ''' </summary>
        Private tableFormatField As String

        ''' <summary>
        ''' Decimal holds up to 28 significant digits, so identifiers larger than Integer's limit of
        ''' 2,147,483,647 still fit. Converting this value with CInt throws OverflowException past
        ''' that limit.
        ''' </summary>
        Private comidField As Decimal

        Private eventdateField As Date

        ''' <summary>
        ''' A String here, while the indexing record classes declare eventType as Integer with a
        ''' capital T. The names differ in case and the serializer matches element names
        ''' case-sensitively, so the two are separate elements and copying between them needs
        ''' Integer.TryParse.
        ''' </summary>
        Private eventtypeField As String

        Private reachcodeField As String

        ''' <summary>
        ''' When absent this reads Date.MinValue, which compares earlier than any real date, so
        ''' range filters on it need an explicit guard for that value.
        ''' </summary>
        Private reachsmdateField As Date

        ''' <summary>
        ''' Decimal here, whereas the indexing record classes declare reachresolution as Integer.
        ''' Copying to them needs a conversion, and CInt rounds a fractional Decimal to the nearest
        ''' even whole number, so 2.5 becomes 2 and 3.5 becomes 4.
        ''' </summary>
        Private reachresolutionField As Decimal

        Private sourceOriginatorField As String

        Private sourceDatadescField As String

        Private sourceFeatureidField As String

        ''' <summary>
        ''' Kept as a plain String; nothing in this class parses or validates it, so its content is
        ''' whatever the payload carries.
        ''' </summary>
        Private featuredetailurlField As String

        ''' <summary>
        ''' This record holds both the single measure found on waters_waters_NhdIndexingPointUser
        ''' and the fmeasure/tmeasure pair found on waters_waters_NhdIndexingLineUser, so one record
        ''' type can carry either shape; members the payload leaves out read 0.
        ''' </summary>
        Private offsetField As Decimal

        Private measureField As Decimal

        Private fmeasureField As Decimal

        Private tmeasureField As Decimal

        ''' <summary>
        ''' Both shapeLength and shapeArea are present here, mirroring the line and area indexing
        ''' classes, which carry one each. Unset values read 0 and cannot be told apart from a true
        ''' zero.
        ''' </summary>
        Private shapeLengthField As Decimal

        Private shapeAreaField As Decimal

        Private geogstateField As String

        ''' <summary>
        ''' Stored as String, not a number, so any text the service sends is accepted as is. Parse
        ''' it with Integer.TryParse before doing arithmetic; for example "2010" yields 2010, while
        ''' "" or Nothing returns False and leaves 0.
        ''' </summary>
        Private cycleYearField As String

        Private startDateField As Date

        ''' <summary>
        ''' Each property in these classes only reads or writes its backing field. The public
        ''' property name is what the serializer matches against element names, case-sensitively, so
        ''' renaming a property, even by changing its case, silently drops that value on read.
        ''' </summary>
        Public Property tableFormat() As String
            Get
                Return Me.tableFormatField
            End Get
            Set
                Me.tableFormatField = value
            End Set
        End Property

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property eventdate() As Date
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property

        Public Property eventtype() As String
            Get
                Return Me.eventtypeField
            End Get
            Set
                Me.eventtypeField = value
            End Set
        End Property

        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property

        Public Property reachsmdate() As Date
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property

        Public Property reachresolution() As Decimal
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property

        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property

        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property

        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property

        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property

        Public Property offset() As Decimal
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property

        Public Property measure() As Decimal
            Get
                Return Me.measureField
            End Get
            Set
                Me.measureField = value
            End Set
        End Property

        Public Property fmeasure() As Decimal
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property

        Public Property tmeasure() As Decimal
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property

        Public Property shapeLength() As Decimal
            Get
                Return Me.shapeLengthField
            End Get
            Set
                Me.shapeLengthField = value
            End Set
        End Property

        Public Property shapeArea() As Decimal
            Get
                Return Me.shapeAreaField
            End Get
            Set
                Me.shapeAreaField = value
            End Set
        End Property

        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property

        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property

        Public Property startDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper whose single array member carries the event records of an identify response;
    ''' waters_waters_IdentifyServiceOutputUser exposes it as evtResults. Both the wrapper reference
    ''' and its array can be Nothing, so check each before indexing into array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_IdentifyServiceEvtList

        ''' <summary>
        ''' Shares the caller's array, as in waters_waters_OwStringVry; an element changed through
        ''' another reference shows up here as well.
        ''' </summary>
        Private arrayField() As waters_waters_IdentifyServiceEvtResultsUser

        Public Property array() As waters_waters_IdentifyServiceEvtResultsUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One record of an identify response, held in waters_waters_IdentifyServiceNhdList. It has no
    ''' source or event-date members like the event record, and all its numeric members are Decimal,
    ''' so values far beyond Integer's range still fit without overflow. Members missing from the
    ''' payload read 0 or Nothing, as in the other classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_IdentifyServiceNhdResultsUser

        Private tableFormatField As String

        Private comidField As Decimal

        Private fdateField As Date

        ''' <summary>
        ''' Named resolution here but reachresolution on the event and indexing classes. Because the
        ''' serializer matches by exact property name, these are different elements on the wire and
        ''' cannot be swapped by renaming.
        ''' </summary>
        Private resolutionField As Decimal

        ''' <summary>
        ''' A String, so an identifier with leading zeros keeps them, for example "0123" stays
        ''' "0123" where an Integer would hold 123.
        ''' </summary>
        Private gnisIdField As String

        Private gnisNameField As String

        Private lengthkmField As Decimal

        Private areasqkmField As Decimal

        Private elevationField As Decimal

        Private reachcodeField As String

        Private flowdirField As String

        ''' <summary>
        ''' Decimal like comid. A value of 0 is also what the member reads when the payload omits
        ''' it, so 0 cannot be told apart from an explicit zero.
        ''' </summary>
        Private wbareacomiField As Decimal

        Private ftypeField As String

        Private fcodeField As Decimal

        ''' <summary>
        ''' The field is spelled fMeasField but its property is FMeas; only the property name, with
        ''' its capital F, reaches the wire.
        ''' </summary>
        Private fMeasField As Decimal

        Private tMeasField As Decimal

        Public Property tableFormat() As String
            Get
                Return Me.tableFormatField
            End Get
            Set
                Me.tableFormatField = value
            End Set
        End Property

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property fdate() As Date
            Get
                Return Me.fdateField
            End Get
            Set
                Me.fdateField = value
            End Set
        End Property

        Public Property resolution() As Decimal
            Get
                Return Me.resolutionField
            End Get
            Set
                Me.resolutionField = value
            End Set
        End Property

        Public Property gnisId() As String
            Get
                Return Me.gnisIdField
            End Get
            Set
                Me.gnisIdField = value
            End Set
        End Property

        Public Property gnisName() As String
            Get
                Return Me.gnisNameField
            End Get
            Set
                Me.gnisNameField = value
            End Set
        End Property

        Public Property lengthkm() As Decimal
            Get
                Return Me.lengthkmField
            End Get
            Set
                Me.lengthkmField = value
            End Set
        End Property

        Public Property areasqkm() As Decimal
            Get
                Return Me.areasqkmField
            End Get
            Set
                Me.areasqkmField = value
            End Set
        End Property

        Public Property elevation() As Decimal
            Get
                Return Me.elevationField
            End Get
            Set
                Me.elevationField = value
            End Set
        End Property

        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property

        Public Property flowdir() As String
            Get
                Return Me.flowdirField
            End Get
            Set
                Me.flowdirField = value
            End Set
        End Property

        Public Property wbareacomi() As Decimal
            Get
                Return Me.wbareacomiField
            End Get
            Set
                Me.wbareacomiField = value
            End Set
        End Property

        Public Property ftype() As String
            Get
                Return Me.ftypeField
            End Get
            Set
                Me.ftypeField = value
            End Set
        End Property

        Public Property fcode() As Decimal
            Get
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property

        ''' <summary>
        ''' FMeas and TMeas are capitalized, unlike fmeasure and tmeasure on the event classes.
        ''' Because element names are matched case-sensitively, renaming either to the lower-case
        ''' form would make the serializer skip the service's values and leave 0.
        ''' </summary>
        Public Property FMeas() As Decimal
            Get
                Return Me.fMeasField
            End Get
            Set
                Me.fMeasField = value
            End Set
        End Property

        Public Property TMeas() As Decimal
            Get
                Return Me.tMeasField
            End Get
            Set
                Me.tMeasField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the array of waters_waters_IdentifyServiceNhdResultsUser records reached through
    ''' waters_waters_IdentifyServiceOutputUser.nhdResults. It has the same single-array shape as
    ''' the other list classes, with the same Nothing checks needed on the wrapper and on array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_IdentifyServiceNhdList

        Private arrayField() As waters_waters_IdentifyServiceNhdResultsUser

        Public Property array() As waters_waters_IdentifyServiceNhdResultsUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Combines the two identify lists into one object: nhdResults and evtResults. Either reference
    ''' can be Nothing on its own. No member ties a record in one list to a record in the other; the
    ''' only overlap is members of the same name, such as comid and reachcode, and any matching on
    ''' them is left to the caller.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_IdentifyServiceOutputUser

        Private nhdResultsField As waters_waters_IdentifyServiceNhdList

        Private evtResultsField As waters_waters_IdentifyServiceEvtList

        Public Property nhdResults() As waters_waters_IdentifyServiceNhdList
            Get
                Return Me.nhdResultsField
            End Get
            Set
                Me.nhdResultsField = value
            End Set
        End Property

        Public Property evtResults() As waters_waters_IdentifyServiceEvtList
            Get
                Return Me.evtResultsField
            End Get
            Set
                Me.evtResultsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One metadata entry made of text and dates. duuid is its only numeric member, and a member of
    ''' the same name and type appears on waters_waters_NhdIndexingEvt2metaUser. The report, contact
    ''' and location members are plain Strings with no structure or validation, so their formats are
    ''' whatever the payload supplies.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingMetadataUser

        Private duuidField As Decimal

        Private processdescriptionField As String

        ''' <summary>
        ''' Date members here, processdate and metadatadate, default to Date.MinValue when absent.
        ''' Nothing in the class orders or relates the two.
        ''' </summary>
        Private processdateField As Date

        Private attributeaccuracyreportField As String

        Private logicalconsistencyreportField As String

        Private completenessreportField As String

        Private horizpositionalaccuracyreportField As String

        Private vertpositionalaccuracyreportField As String

        Private metadatastandardnameField As String

        ''' <summary>
        ''' A String, so version text such as a dotted number is kept exactly as sent rather than
        ''' parsed.
        ''' </summary>
        Private metadatastandardversionField As String

        Private metadatadateField As Date

        Private datasetcreditField As String

        Private contactorganizationField As String

        Private addresstypeField As String

        Private addressField As String

        Private cityField As String

        Private stateorprovinceField As String

        ''' <summary>
        ''' A String, so a code that begins with 0 keeps it; "0123" as an Integer would become 123.
        ''' </summary>
        Private postalcodeField As String

        Private contactvoicetelephoneField As String

        Private contactinstructionsField As String

        Private contactemailaddressField As String

        ''' <summary>
        ''' duuid is compared as Decimal, and = ignores trailing zeros, so a duuid of 5 on one
        ''' record equals 5.0 on another.
        ''' </summary>
        Public Property duuid() As Decimal
            Get
                Return Me.duuidField
            End Get
            Set
                Me.duuidField = value
            End Set
        End Property

        Public Property processdescription() As String
            Get
                Return Me.processdescriptionField
            End Get
            Set
                Me.processdescriptionField = value
            End Set
        End Property

        Public Property processdate() As Date
            Get
                Return Me.processdateField
            End Get
            Set
                Me.processdateField = value
            End Set
        End Property

        Public Property attributeaccuracyreport() As String
            Get
                Return Me.attributeaccuracyreportField
            End Get
            Set
                Me.attributeaccuracyreportField = value
            End Set
        End Property

        Public Property logicalconsistencyreport() As String
            Get
                Return Me.logicalconsistencyreportField
            End Get
            Set
                Me.logicalconsistencyreportField = value
            End Set
        End Property

        Public Property completenessreport() As String
            Get
                Return Me.completenessreportField
            End Get
            Set
                Me.completenessreportField = value
            End Set
        End Property

        Public Property horizpositionalaccuracyreport() As String
            Get
                Return Me.horizpositionalaccuracyreportField
            End Get
            Set
                Me.horizpositionalaccuracyreportField = value
            End Set
        End Property

        Public Property vertpositionalaccuracyreport() As String
            Get
                Return Me.vertpositionalaccuracyreportField
            End Get
            Set
                Me.vertpositionalaccuracyreportField = value
            End Set
        End Property

        Public Property metadatastandardname() As String
            Get
                Return Me.metadatastandardnameField
            End Get
            Set
                Me.metadatastandardnameField = value
            End Set
        End Property

        Public Property metadatastandardversion() As String
            Get
                Return Me.metadatastandardversionField
            End Get
            Set
                Me.metadatastandardversionField = value
            End Set
        End Property

        Public Property metadatadate() As Date
            Get
                Return Me.metadatadateField
            End Get
            Set
                Me.metadatadateField = value
            End Set
        End Property

        Public Property datasetcredit() As String
            Get
                Return Me.datasetcreditField
            End Get
            Set
                Me.datasetcreditField = value
            End Set
        End Property

        Public Property contactorganization() As String
            Get
                Return Me.contactorganizationField
            End Get
            Set
                Me.contactorganizationField = value
            End Set
        End Property

        Public Property addresstype() As String
            Get
                Return Me.addresstypeField
            End Get
            Set
                Me.addresstypeField = value
            End Set
        End Property

        Public Property address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property

        Public Property city() As String
            Get
                Return Me.cityField
            End Get
            Set
                Me.cityField = value
            End Set
        End Property

        Public Property stateorprovince() As String
            Get
                Return Me.stateorprovinceField
            End Get
            Set
                Me.stateorprovinceField = value
            End Set
        End Property

        Public Property postalcode() As String
            Get
                Return Me.postalcodeField
            End Get
            Set
                Me.postalcodeField = value
            End Set
        End Property

        Public Property contactvoicetelephone() As String
            Get
                Return Me.contactvoicetelephoneField
            End Get
            Set
                Me.contactvoicetelephoneField = value
            End Set
        End Property

        Public Property contactinstructions() As String
            Get
                Return Me.contactinstructionsField
            End Get
            Set
                Me.contactinstructionsField = value
            End Set
        End Property

        Public Property contactemailaddress() As String
            Get
                Return Me.contactemailaddressField
            End Get
            Set
                Me.contactemailaddressField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper around the metadata array, reached through
    ''' waters_waters_NhdIndexingOutputUser.metadata. Like the other list classes, both it and its
    ''' array can be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingMetadataList

        Private arrayField() As waters_waters_NhdIndexingMetadataUser

        Public Property array() As waters_waters_NhdIndexingMetadataUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The smallest record here: one comid paired with one duuid, both Decimal, with no other data.
    ''' The class does no lookup itself. Any join on these values with the event or metadata lists,
    ''' which carry members of the same names, is left to the caller.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingEvt2metaUser

        Private comidField As Decimal

        Private duuidField As Decimal

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property duuid() As Decimal
            Get
                Return Me.duuidField
            End Get
            Set
                Me.duuidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper for the comid/duuid pairs, reached through
    ''' waters_waters_NhdIndexingOutputUser.evt2meta. Check the wrapper and its array for Nothing
    ''' before reading.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingEvt2metaList

        Private arrayField() As waters_waters_NhdIndexingEvt2metaUser

        Public Property array() As waters_waters_NhdIndexingEvt2metaUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One area event record. Here eventType, reachresolution, featurecomid, featureclassref and
    ''' objectid are Integer, while comid stays Decimal. A payload value above 2,147,483,647 in an
    ''' Integer member makes the serializer throw instead of storing it; a Decimal member would take
    ''' it. Beyond the shared header members, the class adds endDate, shape and clipReference and
    ''' keeps only shapeArea of the size members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingAreaUser

        Private comidField As Decimal

        Private eventdateField As Date

        Private eventTypeField As Integer

        Private reachcodeField As String

        Private reachsmdateField As Date

        Private reachresolutionField As Integer

        ''' <summary>
        ''' Integer while comid is Decimal. To compare them, widen featurecomid to Decimal, which
        ''' loses nothing, rather than narrowing comid with CInt, which throws OverflowException
        ''' above 2,147,483,647.
        ''' </summary>
        Private featurecomidField As Integer

        Private featureclassrefField As Integer

        Private sourceOriginatorField As String

        Private sourceDatadescField As String

        Private sourceFeatureidField As String

        Private featuredetailurlField As String

        Private shapeAreaField As Decimal

        Private geogstateField As String

        Private cycleYearField As String

        Private startDateField As Date

        ''' <summary>
        ''' endDate is absent from the identify event record, so copying from that class leaves it
        ''' at Date.MinValue unless set explicitly.
        ''' </summary>
        Private endDateField As Date

        ''' <summary>
        ''' Geometry kept as a String; the class does not parse it, so its format is whatever the
        ''' payload carries.
        ''' </summary>
        Private shapeField As String

        Private objectidField As Integer

        ''' <summary>
        ''' Of the three indexing record classes, this member appears only on the area record.
        ''' </summary>
        Private clipReferenceField As String

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property eventdate() As Date
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property

        Public Property eventType() As Integer
            Get
                Return Me.eventTypeField
            End Get
            Set
                Me.eventTypeField = value
            End Set
        End Property

        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property

        Public Property reachsmdate() As Date
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property

        Public Property reachresolution() As Integer
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property

        Public Property featurecomid() As Integer
            Get
                Return Me.featurecomidField
            End Get
            Set
                Me.featurecomidField = value
            End Set
        End Property

        Public Property featureclassref() As Integer
            Get
                Return Me.featureclassrefField
            End Get
            Set
                Me.featureclassrefField = value
            End Set
        End Property

        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property

        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property

        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property

        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property

        Public Property shapeArea() As Decimal
            Get
                Return Me.shapeAreaField
            End Get
            Set
                Me.shapeAreaField = value
            End Set
        End Property

        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property

        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property

        Public Property startDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property

        Public Property endDate() As Date
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property

        Public Property shape() As String
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property

        Public Property objectid() As Integer
            Get
                Return Me.objectidField
            End Get
            Set
                Me.objectidField = value
            End Set
        End Property

        Public Property clipReference() As String
            Get
                Return Me.clipReferenceField
            End Get
            Set
                Me.clipReferenceField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper around the area event array, reached through
    ''' waters_waters_NhdIndexingOutputUser.areaEvents; both it and array can be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingAreaList

        Private arrayField() As waters_waters_NhdIndexingAreaUser

        Public Property array() As waters_waters_NhdIndexingAreaUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Line event record with the same header members as the area record, comid through
    ''' featuredetailurl, and the same Integer overflow rule. In place of shapeArea it adds offset,
    ''' fmeasure, tmeasure and shapeLength, and it has no clipReference.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingLineUser

        Private comidField As Decimal

        Private eventdateField As Date

        Private eventTypeField As Integer

        Private reachcodeField As String

        Private reachsmdateField As Date

        Private reachresolutionField As Integer

        Private featurecomidField As Integer

        Private featureclassrefField As Integer

        Private sourceOriginatorField As String

        Private sourceDatadescField As String

        Private sourceFeatureidField As String

        Private featuredetailurlField As String

        Private offsetField As Decimal

        ''' <summary>
        ''' No check keeps fmeasure at or below tmeasure. The setters accept any pair, so fmeasure
        ''' 80 with tmeasure 20 is stored and serialized as given, and code that assumes an ordered
        ''' range must check it.
        ''' </summary>
        Private fmeasureField As Decimal

        Private tmeasureField As Decimal

        ''' <summary>
        ''' shapeLength is Decimal and reads 0 when absent, the same as a zero-length value.
        ''' </summary>
        Private shapeLengthField As Decimal

        Private geogstateField As String

        Private cycleYearField As String

        Private startDateField As Date

        Private endDateField As Date

        Private shapeField As String

        Private objectidField As Integer

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property eventdate() As Date
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property

        Public Property eventType() As Integer
            Get
                Return Me.eventTypeField
            End Get
            Set
                Me.eventTypeField = value
            End Set
        End Property

        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property

        Public Property reachsmdate() As Date
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property

        Public Property reachresolution() As Integer
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property

        Public Property featurecomid() As Integer
            Get
                Return Me.featurecomidField
            End Get
            Set
                Me.featurecomidField = value
            End Set
        End Property

        Public Property featureclassref() As Integer
            Get
                Return Me.featureclassrefField
            End Get
            Set
                Me.featureclassrefField = value
            End Set
        End Property

        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property

        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property

        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property

        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property

        Public Property offset() As Decimal
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property

        Public Property fmeasure() As Decimal
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property

        Public Property tmeasure() As Decimal
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property

        Public Property shapeLength() As Decimal
            Get
                Return Me.shapeLengthField
            End Get
            Set
                Me.shapeLengthField = value
            End Set
        End Property

        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property

        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property

        Public Property startDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property

        Public Property endDate() As Date
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property

        Public Property shape() As String
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property

        Public Property objectid() As Integer
            Get
                Return Me.objectidField
            End Get
            Set
                Me.objectidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper around the line event array, reached through
    ''' waters_waters_NhdIndexingOutputUser.lineEvents; check both the wrapper and array for
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingLineList

        Private arrayField() As waters_waters_NhdIndexingLineUser

        Public Property array() As waters_waters_NhdIndexingLineUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Point event record with the same header members again. It carries a single measure plus
    ''' offset instead of a from/to pair and has neither a length nor an area member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingPointUser

        Private comidField As Decimal

        Private eventdateField As Date

        Private eventTypeField As Integer

        Private reachcodeField As String

        Private reachsmdateField As Date

        Private reachresolutionField As Integer

        Private featurecomidField As Integer

        Private featureclassrefField As Integer

        Private sourceOriginatorField As String

        Private sourceDatadescField As String

        Private sourceFeatureidField As String

        Private featuredetailurlField As String

        Private offsetField As Decimal

        ''' <summary>
        ''' A single Decimal. The line record has fmeasure and tmeasure instead, so code handling
        ''' both kinds must branch on the record class, not on member names.
        ''' </summary>
        Private measureField As Decimal

        Private geogstateField As String

        Private cycleYearField As String

        Private startDateField As Date

        Private endDateField As Date

        Private shapeField As String

        Private objectidField As Integer

        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property

        Public Property eventdate() As Date
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property

        Public Property eventType() As Integer
            Get
                Return Me.eventTypeField
            End Get
            Set
                Me.eventTypeField = value
            End Set
        End Property

        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property

        Public Property reachsmdate() As Date
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property

        Public Property reachresolution() As Integer
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property

        Public Property featurecomid() As Integer
            Get
                Return Me.featurecomidField
            End Get
            Set
                Me.featurecomidField = value
            End Set
        End Property

        Public Property featureclassref() As Integer
            Get
                Return Me.featureclassrefField
            End Get
            Set
                Me.featureclassrefField = value
            End Set
        End Property

        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property

        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property

        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property

        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property

        Public Property offset() As Decimal
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property

        Public Property measure() As Decimal
            Get
                Return Me.measureField
            End Get
            Set
                Me.measureField = value
            End Set
        End Property

        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property

        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property

        Public Property startDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property

        Public Property endDate() As Date
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property

        Public Property shape() As String
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property

        Public Property objectid() As Integer
            Get
                Return Me.objectidField
            End Get
            Set
                Me.objectidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wrapper around the point event array, reached through
    ''' waters_waters_NhdIndexingOutputUser.pointEvents.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingPointList

        Private arrayField() As waters_waters_NhdIndexingPointUser

        Public Property array() As waters_waters_NhdIndexingPointUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Container for an indexing result: batch header members, then five lists (point, line and
    ''' area events, evt2meta pairs, metadata), then errorCode and errorMessage. Each list reference
    ''' and each inner array can be Nothing on its own. Nothing in the class ties errorCode to the
    ''' lists, and an absent errorCode also reads 0, so callers decide from the values themselves
    ''' which result counts as success.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_NhdIndexingOutputUser

        ''' <summary>
        ''' batchId is Decimal, while batchProgram and batchResolution are Integer, so the Integer
        ''' overflow rule applies to those two header members and not to this one.
        ''' </summary>
        Private batchIdField As Decimal

        Private batchNameField As String

        Private batchDateField As Date

        Private batchProgramField As Integer

        Private batchCommentsField As String

        ''' <summary>
        ''' Compare with Date.MinValue to detect that the payload left this date out.
        ''' </summary>
        Private batchSmdateField As Date

        ''' <summary>
        ''' Integer here, matching reachresolution on the indexing records but not the Decimal
        ''' reachresolution of the identify event record.
        ''' </summary>
        Private batchResolutionField As Integer

        ''' <summary>
        ''' The three event lists are separate objects with no shared array. A batch that carries
        ''' only one kind of event leaves the other two lists as the payload makes them, possibly
        ''' Nothing.
        ''' </summary>
        Private pointEventsField As waters_waters_NhdIndexingPointList

        Private lineEventsField As waters_waters_NhdIndexingLineList

        Private areaEventsField As waters_waters_NhdIndexingAreaList

        Private evt2metaField As waters_waters_NhdIndexingEvt2metaList

        Private metadataField As waters_waters_NhdIndexingMetadataList

        ''' <summary>
        ''' Decimal. Read errorMessage alongside it, since a 0 errorCode and a Nothing errorMessage
        ''' are also what absent elements produce.
        ''' </summary>
        Private errorCodeField As Decimal

        Private errorMessageField As String

        Public Property batchId() As Decimal
            Get
                Return Me.batchIdField
            End Get
            Set
                Me.batchIdField = value
            End Set
        End Property

        Public Property batchName() As String
            Get
                Return Me.batchNameField
            End Get
            Set
                Me.batchNameField = value
            End Set
        End Property

        Public Property batchDate() As Date
            Get
                Return Me.batchDateField
            End Get
            Set
                Me.batchDateField = value
            End Set
        End Property

        Public Property batchProgram() As Integer
            Get
                Return Me.batchProgramField
            End Get
            Set
                Me.batchProgramField = value
            End Set
        End Property

        Public Property batchComments() As String
            Get
                Return Me.batchCommentsField
            End Get
            Set
                Me.batchCommentsField = value
            End Set
        End Property

        Public Property batchSmdate() As Date
            Get
                Return Me.batchSmdateField
            End Get
            Set
                Me.batchSmdateField = value
            End Set
        End Property

        Public Property batchResolution() As Integer
            Get
                Return Me.batchResolutionField
            End Get
            Set
                Me.batchResolutionField = value
            End Set
        End Property

        Public Property pointEvents() As waters_waters_NhdIndexingPointList
            Get
                Return Me.pointEventsField
            End Get
            Set
                Me.pointEventsField = value
            End Set
        End Property

        Public Property lineEvents() As waters_waters_NhdIndexingLineList
            Get
                Return Me.lineEventsField
            End Get
            Set
                Me.lineEventsField = value
            End Set
        End Property

        Public Property areaEvents() As waters_waters_NhdIndexingAreaList
            Get
                Return Me.areaEventsField
            End Get
            Set
                Me.areaEventsField = value
            End Set
        End Property

        Public Property evt2meta() As waters_waters_NhdIndexingEvt2metaList
            Get
                Return Me.evt2metaField
            End Get
            Set
                Me.evt2metaField = value
            End Set
        End Property

        Public Property metadata() As waters_waters_NhdIndexingMetadataList
            Get
                Return Me.metadataField
            End Get
            Set
                Me.metadataField = value
            End Set
        End Property

        Public Property errorCode() As Decimal
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
            End Set
        End Property

        Public Property errorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Groups four option members: traversalSummary and flowlinelist as single Strings, and
    ''' eventList and nearestEntityList as waters_waters_OwStringVry wrappers around String arrays.
    ''' Nothing here interprets the strings; they pass unchanged to and from the serializer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")> _
    Public Class waters_waters_UpdnRecoutputOptionsUser

        Private traversalSummaryField As String

        Private flowlinelistField As String

        ''' <summary>
        ''' A reference to a wrapper whose array may itself be Nothing, so callers check eventList
        ''' and then eventList.array before reading entries. For example, a wrapper holding {"x"}
        ''' gives one entry to read, and a Nothing reference gives none.
        ''' </summary>
        Private eventListField As waters_waters_OwStringVry

        Private nearestEntityListField As waters_waters_OwStringVry

        Public Property traversalSummary() As String
            Get
                Return Me.traversalSummaryField
            End Get
            Set
                Me.traversalSummaryField = value
            End Set
        End Property

        Public Property flowlinelist() As String
            Get
                Return Me.flowlinelistField
            End Get
            Set
                Me.flowlinelistField = value
            End Set
        End Property

        Public Property eventList() As waters_waters_OwStringVry
            Get
                Return Me.eventListField
            End Get
            Set
                Me.eventListField = value
            End Set
        End Property

        Public Property nearestEntityList() As waters_waters_OwStringVry
            Get
                Return Me.nearestEntityListField
            End Get
            Set
                Me.nearestEntityListField = value
            End Set
        End Property
    End Class
End Namespace
