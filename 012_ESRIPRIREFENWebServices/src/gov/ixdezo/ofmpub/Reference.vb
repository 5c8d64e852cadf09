' Declares the XML data types exchanged with a web service: identify results, indexing metadata,
' and indexed line and point features. Most are split into two classes. An empty base class names
' its derived class through XmlInclude, and the derived class holds the fields. This lets
' XmlSerializer accept the derived object wherever the base is declared and tag it with xsi:type.
' Every property only stores or returns its private backing field, with no checks or conversion,
' so values pass unchanged between the serializer and callers. The output class links the two
' result kinds through one array each, and no member depends on another being set first.
Option Strict On
Option Explicit On


Namespace gov.ixdezo.ofmpub
    
    ''' <summary>
    ''' Holds one event result of an identify request. Serializable lets runtime formatters copy the
    ''' private fields directly, DebuggerStepThrough makes the debugger skip the trivial accessors,
    ''' and DesignerCategory("code") keeps the class opening in the code editor. XmlType ties the
    ''' class to the service's types namespace. Incoming elements whose namespace does not match are
    ''' ignored by XmlSerializer as unknown, which leaves the matching properties at Nothing instead
    ''' of raising an error.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_IdentifyServiceEvtResultsUser
        Inherits waters_waters_IdentifyServiceEvtResultsBase
        
        ''' <summary>
        ''' Nullable(Of Date) keeps a date that the response left out or marked nil as Nothing,
        ''' distinct from a real value. A plain Date field would read as Date.MinValue in that case
        ''' and look like an actual date.
        ''' </summary>
        Private startDateField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' The identifier is kept as Decimal so large values stay exact. Reading .Value while the
        ''' field holds Nothing throws InvalidOperationException, so callers test HasValue first.
        ''' Under Option Strict, using it as an Integer needs an explicit CInt or CLng.
        ''' </summary>
        Private comidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Strings need no Nullable wrapper because Nothing already means absent. With IsNullable
        ''' set on the property, a Nothing value is written as an element carrying xsi:nil="true"
        ''' rather than being dropped from the output.
        ''' </summary>
        Private sourceOriginatorField As String
        
        ''' <summary>
        ''' A single measure value kept alongside the fmeasure and tmeasure pair below. The class
        ''' does not relate the three or check any range, so any Decimal, including a negative one,
        ''' is accepted and sent back unchanged.
        ''' </summary>
        Private measureField As System.Nullable(Of Decimal)
        
        Private sourceDatadescField As String
        
        Private featuredetailurlField As String
        
        ''' <summary>
        ''' fmeasure and tmeasure are independent fields. An object with fmeasure 80 and tmeasure 20
        ''' serializes exactly as given, since no setter compares or orders the two.
        ''' </summary>
        Private fmeasureField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Decimal here, but the line and point classes below declare reachresolution as
        ''' Nullable(Of Integer). Copying from this class into those needs CInt under Option Strict,
        ''' which rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. Values beyond the Integer
        ''' range throw OverflowException.
        ''' </summary>
        Private reachresolutionField As System.Nullable(Of Decimal)
        
        Private tmeasureField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' XmlSerializer writes Decimal values in invariant culture, so 12.5 appears as 12.5 in the
        ''' XML even on a machine whose local settings use a comma as the decimal separator.
        ''' </summary>
        Private shapeAreaField As System.Nullable(Of Decimal)
        
        Private reachcodeField As String
        
        Private geogstateField As String
        
        Private tableFormatField As String
        
        ''' <summary>
        ''' No DataType is given on the element attribute, so XmlSerializer writes this Date as
        ''' xs:dateTime, time of day included, and converts incoming text by the same rule.
        ''' </summary>
        Private eventdateField As System.Nullable(Of Date)
        
        Private sourceFeatureidField As String
        
        Private offsetField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' The year is kept as a String, so comparisons are textual. "2009" sorts before "2010",
        ''' but "999" sorts after "1000" because the first characters are compared before length.
        ''' </summary>
        Private cycleYearField As String
        
        Private eventtypeField As String
        
        ''' <summary>
        ''' Like the other Date members, Nothing here is written as an xsi:nil element, so a
        ''' receiver sees an explicit nil rather than a missing element.
        ''' </summary>
        Private reachsmdateField As System.Nullable(Of Date)
        
        Private shapeLengthField As System.Nullable(Of Decimal)
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property startDate() As System.Nullable(Of Date)
            Get
                ' Returns the stored Nullable as is, with no default substituted, so callers check
                ' HasValue before reading .Value.
                Return Me.startDateField
            End Get
            Set
                ' Accepts any value, including Nothing. During deserialization XmlSerializer calls
                ' this setter for the matching element, and an element marked xsi:nil sets
                ' Nothing.
                Me.startDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property comid() As System.Nullable(Of Decimal)
            Get
                Return Me.comidField
            End Get
            Set
                ' Assigning an Integer works implicitly because widening to Decimal is allowed
                ' under Option Strict. Assigning a Double needs CDec, since Double to Decimal is a
                ' narrowing conversion.
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceOriginator() As String
            Get
                ' Returns the stored string reference. Strings are immutable, so callers cannot
                ' change the stored value through what they receive.
                Return Me.sourceOriginatorField
            End Get
            Set
                ' No trimming or length check is applied. Whitespace and empty strings are stored
                ' and serialized exactly as assigned, with an empty string written as an empty
                ' element rather than as nil.
                Me.sourceOriginatorField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property measure() As System.Nullable(Of Decimal)
            Get
                Return Me.measureField
            End Get
            Set
                ' The setter does not compare against fmeasure or tmeasure, so assigning the three
                ' in any order leaves the object in the same final state.
                Me.measureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachresolution() As System.Nullable(Of Decimal)
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shapeArea() As System.Nullable(Of Decimal)
            Get
                Return Me.shapeAreaField
            End Get
            Set
                Me.shapeAreaField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachcode() As String
            Get
                ' The code is returned exactly as stored and never converted to a number, so
                ' leading zeros survive: a code beginning "01" stays "01" rather than becoming 1.
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tableFormat() As String
            Get
                ' The value is returned without interpretation, and nothing in this class changes
                ' behaviour based on it.
                Return Me.tableFormatField
            End Get
            Set
                Me.tableFormatField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventdate() As System.Nullable(Of Date)
            Get
                ' Returns the value exactly as deserialized; this class applies no time zone
                ' adjustment of its own.
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property offset() As System.Nullable(Of Decimal)
            Get
                ' May be Nothing even when measure holds a value, because XmlSerializer reads each
                ' element independently and fills only those present.
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property cycleYear() As String
            Get
                ' Callers that need a number must parse the text. Integer.TryParse returns False
                ' for Nothing or non-numeric text rather than throwing.
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventtype() As String
            Get
                Return Me.eventtypeField
            End Get
            Set
                Me.eventtypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachsmdate() As System.Nullable(Of Date)
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shapeLength() As System.Nullable(Of Decimal)
            Get
                ' Decimal keeps lengths free of binary rounding. For example, 0.1D + 0.2D gives
                ' exactly 0.3, which Double arithmetic would not.
                Return Me.shapeLengthField
            End Get
            Set
                ' Like every setter here, it raises no change notification, so data-bound controls
                ' will not refresh on their own after an assignment.
                Me.shapeLengthField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceNhdResultsUser))>  _
    Public Class waters_waters_IdentifyServiceNhdResultsBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_IdentifyServiceNhdResultsUser
        Inherits waters_waters_IdentifyServiceNhdResultsBase
        
        ''' <summary>
        ''' Fields of one Nhd result from the identify call. The class derives from the empty base
        ''' above, whose XmlInclude lets a member typed as that base carry this class, written with
        ''' xsi:type naming it. The measure pair here is exposed as FMeas and TMeas rather than
        ''' fmeasure and tmeasure.
        ''' </summary>
        Private gnisNameField As String
        
        ''' <summary>
        ''' Same name and Decimal type as comid in the event result, so values copy between the two
        ''' classes without conversion.
        ''' </summary>
        Private comidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Zero and Nothing are distinct in a Nullable Decimal, so an elevation of 0 is written as
        ''' 0, not as nil.
        ''' </summary>
        Private elevationField As System.Nullable(Of Decimal)
        
        Private resolutionField As System.Nullable(Of Decimal)
        
        Private areasqkmField As System.Nullable(Of Decimal)
        
        Private wbareacomiField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' The backing field starts lowercase while the property is TMeas. The XML element takes
        ''' the property name, so the element is TMeas, and renaming the property changes what is
        ''' read and written.
        ''' </summary>
        Private tMeasField As System.Nullable(Of Decimal)
        
        Private lengthkmField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Nothing after deserialization means the response either had no fdate element or marked
        ''' it nil; the object does not record which of the two happened.
        ''' </summary>
        Private fdateField As System.Nullable(Of Date)
        
        Private reachcodeField As String
        
        ''' <summary>
        ''' Backs the property FMeas. XML names are case sensitive, so an incoming element spelled
        ''' fMeas would not bind to it.
        ''' </summary>
        Private fMeasField As System.Nullable(Of Decimal)
        
        Private tableFormatField As String
        
        Private gnisIdField As String
        
        ''' <summary>
        ''' The code is held as Decimal, while ftype below is a String. In "If fcode = 5 Then" the
        ''' branch is skipped both when fcode is 7 and when it is Nothing. A comparison with Nothing
        ''' yields Nothing, which If treats as False.
        ''' </summary>
        Private fcodeField As System.Nullable(Of Decimal)
        
        Private ftypeField As String
        
        ''' <summary>
        ''' Stored as received; the class does not restrict it to any set of values.
        ''' </summary>
        Private flowdirField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisName() As String
            Get
                Return Me.gnisNameField
            End Get
            Set
                Me.gnisNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property comid() As System.Nullable(Of Decimal)
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property elevation() As System.Nullable(Of Decimal)
            Get
                Return Me.elevationField
            End Get
            Set
                Me.elevationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property resolution() As System.Nullable(Of Decimal)
            Get
                Return Me.resolutionField
            End Get
            Set
                Me.resolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property areasqkm() As System.Nullable(Of Decimal)
            Get
                Return Me.areasqkmField
            End Get
            Set
                Me.areasqkmField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property wbareacomi() As System.Nullable(Of Decimal)
            Get
                Return Me.wbareacomiField
            End Get
            Set
                Me.wbareacomiField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property TMeas() As System.Nullable(Of Decimal)
            Get
                ' Returns the value bound to the TMeas element. No relation to FMeas is enforced,
                ' so either may be set without the other.
                Return Me.tMeasField
            End Get
            Set
                Me.tMeasField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property lengthkm() As System.Nullable(Of Decimal)
            Get
                Return Me.lengthkmField
            End Get
            Set
                Me.lengthkmField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fdate() As System.Nullable(Of Date)
            Get
                Return Me.fdateField
            End Get
            Set
                Me.fdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property FMeas() As System.Nullable(Of Decimal)
            Get
                Return Me.fMeasField
            End Get
            Set
                Me.fMeasField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tableFormat() As String
            Get
                Return Me.tableFormatField
            End Get
            Set
                Me.tableFormatField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisId() As String
            Get
                Return Me.gnisIdField
            End Get
            Set
                Me.gnisIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fcode() As System.Nullable(Of Decimal)
            Get
                ' Returns the Nullable itself. GetValueOrDefault() turns Nothing into 0, which a
                ' caller cannot then tell apart from a real code of 0.
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ftype() As String
            Get
                Return Me.ftypeField
            End Get
            Set
                Me.ftypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property flowdir() As String
            Get
                Return Me.flowdirField
            End Get
            Set
                ' Last Nhd result member. An assignment of Nothing is kept and later written as
                ' xsi:nil, not skipped.
                Me.flowdirField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceOutputUser))>  _
    Public Class waters_waters_IdentifyServiceOutputBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_IdentifyServiceOutputUser
        Inherits waters_waters_IdentifyServiceOutputBase
        
        ''' <summary>
        ''' Carries one identify response as two independent arrays, one per result kind. No count
        ''' or order relation is enforced between them, so either may be Nothing, empty or filled
        ''' regardless of the other.
        ''' </summary>
        Private nhdResultsField() As waters_waters_IdentifyServiceNhdResultsUser
        
        ''' <summary>
        ''' These are arrays, not lists. A caller adding results must build a larger array, for
        ''' example with ReDim Preserve, and assign it through the property.
        ''' </summary>
        Private evtResultsField() As waters_waters_IdentifyServiceEvtResultsUser
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array", NestingLevel:=0)>  _
        Public Property nhdResults() As waters_waters_IdentifyServiceNhdResultsUser()
            Get
                ' Returns the stored array reference, not a copy, so writing to an element of the
                ' returned array changes this object too.
                Return Me.nhdResultsField
            End Get
            Set
                ' XmlArray with IsNullable distinguishes three cases on output. Nothing writes the
                ' wrapper with xsi:nil, a zero-length array writes an empty wrapper, and otherwise
                ' each element becomes a child named array. Reading reverses the same mapping.
                Me.nhdResultsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array", NestingLevel:=0)>  _
        Public Property evtResults() As waters_waters_IdentifyServiceEvtResultsUser()
            Get
                ' An empty wrapper element comes back as a zero-length array rather than Nothing,
                ' so code that tests only for Nothing must still check Length before indexing
                ' element 0.
                Return Me.evtResultsField
            End Get
            Set
                ' NestingLevel:=0 attaches the item name "array" to the items of this array
                ' itself, not to any deeper array level.
                Me.evtResultsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingMetadataUser))>  _
    Public Class waters_waters_NhdIndexingMetadataBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_NhdIndexingMetadataUser
        Inherits waters_waters_NhdIndexingMetadataBase
        
        ''' <summary>
        ''' One set of indexing metadata. Every member is a String, Date or Decimal passed through
        ''' unchanged, so formats such as phone numbers or postal codes are whatever the service
        ''' supplies.
        ''' </summary>
        Private postalcodeField As String
        
        Private addresstypeField As String
        
        Private datasetcreditField As String
        
        Private contactorganizationField As String
        
        Private metadatastandardnameField As String
        
        Private contactemailaddressField As String
        
        Private vertpositionalaccuracyreportField As String
        
        ''' <summary>
        ''' The only numeric member of the metadata. It is a nullable Decimal, so an identifier
        ''' above Long.MaxValue still fits exactly.
        ''' </summary>
        Private duuidField As System.Nullable(Of Decimal)
        
        Private stateorprovinceField As String
        
        ''' <summary>
        ''' metadatadate and processdate are independent nullable dates, and no check ensures that
        ''' one precedes the other.
        ''' </summary>
        Private metadatadateField As System.Nullable(Of Date)
        
        Private processdateField As System.Nullable(Of Date)
        
        Private contactvoicetelephoneField As String
        
        Private processdescriptionField As String
        
        Private attributeaccuracyreportField As String
        
        Private completenessreportField As String
        
        Private cityField As String
        
        Private addressField As String
        
        Private horizpositionalaccuracyreportField As String
        
        Private contactinstructionsField As String
        
        Private logicalconsistencyreportField As String
        
        Private metadatastandardversionField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property postalcode() As String
            Get
                Return Me.postalcodeField
            End Get
            Set
                Me.postalcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property addresstype() As String
            Get
                Return Me.addresstypeField
            End Get
            Set
                Me.addresstypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property datasetcredit() As String
            Get
                Return Me.datasetcreditField
            End Get
            Set
                Me.datasetcreditField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property contactorganization() As String
            Get
                Return Me.contactorganizationField
            End Get
            Set
                Me.contactorganizationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property metadatastandardname() As String
            Get
                Return Me.metadatastandardnameField
            End Get
            Set
                Me.metadatastandardnameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property contactemailaddress() As String
            Get
                Return Me.contactemailaddressField
            End Get
            Set
                Me.contactemailaddressField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property vertpositionalaccuracyreport() As String
            Get
                Return Me.vertpositionalaccuracyreportField
            End Get
            Set
                Me.vertpositionalaccuracyreportField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property duuid() As System.Nullable(Of Decimal)
            Get
                ' Test HasValue before converting. CLng of a value above Long.MaxValue throws
                ' OverflowException.
                Return Me.duuidField
            End Get
            Set
                Me.duuidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property stateorprovince() As String
            Get
                Return Me.stateorprovinceField
            End Get
            Set
                Me.stateorprovinceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property metadatadate() As System.Nullable(Of Date)
            Get
                Return Me.metadatadateField
            End Get
            Set
                Me.metadatadateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property processdate() As System.Nullable(Of Date)
            Get
                Return Me.processdateField
            End Get
            Set
                Me.processdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property contactvoicetelephone() As String
            Get
                Return Me.contactvoicetelephoneField
            End Get
            Set
                Me.contactvoicetelephoneField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property processdescription() As String
            Get
                Return Me.processdescriptionField
            End Get
            Set
                Me.processdescriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property attributeaccuracyreport() As String
            Get
                Return Me.attributeaccuracyreportField
            End Get
            Set
                Me.attributeaccuracyreportField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property completenessreport() As String
            Get
                Return Me.completenessreportField
            End Get
            Set
                Me.completenessreportField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property city() As String
            Get
                ' Returned exactly as stored. Combining city, stateorprovince and postalcode into
                ' one line is left to callers.
                Return Me.cityField
            End Get
            Set
                Me.cityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property horizpositionalaccuracyreport() As String
            Get
                Return Me.horizpositionalaccuracyreportField
            End Get
            Set
                Me.horizpositionalaccuracyreportField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property contactinstructions() As String
            Get
                Return Me.contactinstructionsField
            End Get
            Set
                Me.contactinstructionsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property logicalconsistencyreport() As String
            Get
                Return Me.logicalconsistencyreportField
            End Get
            Set
                Me.logicalconsistencyreportField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property metadatastandardversion() As String
            Get
                Return Me.metadatastandardversionField
            End Get
            Set
                ' Last metadata setter. The standard name and version are separate strings, so
                ' updating one leaves the other unchanged.
                Me.metadatastandardversionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingLineUser))>  _
    Public Class waters_waters_NhdIndexingLineBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_NhdIndexingLineUser
        Inherits waters_waters_NhdIndexingLineBase
        
        ''' <summary>
        ''' One indexed line feature. Compared with the event result it adds featurecomid,
        ''' featureclassref, endDate, shape and objectid, and drops measure, shapeArea and
        ''' tableFormat. Its reachresolution is Integer instead of Decimal.
        ''' </summary>
        Private startDateField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' featurecomid is Integer while comid stays Decimal. Assigning comid here needs CInt under
        ''' Option Strict and throws OverflowException above 2147483647.
        ''' </summary>
        Private featurecomidField As System.Nullable(Of Integer)
        
        ''' <summary>
        ''' A nullable Integer stored exactly as assigned or read, with no lookup or range check.
        ''' </summary>
        Private featureclassrefField As System.Nullable(Of Integer)
        
        Private comidField As System.Nullable(Of Decimal)
        
        Private sourceOriginatorField As String
        
        Private sourceDatadescField As String
        
        Private featuredetailurlField As String
        
        ''' <summary>
        ''' endDate is not compared with startDate, so an end earlier than the start is stored and
        ''' serialized as given.
        ''' </summary>
        Private endDateField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' The shape value is carried as a single String. This class neither parses nor validates
        ''' it, so it round-trips through serialization unchanged.
        ''' </summary>
        Private shapeField As String
        
        Private fmeasureField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Integer here, so fractional text such as 2.5 in the XML makes XmlSerializer throw while
        ''' reading. The Decimal reachresolution of the event result accepts the same text.
        ''' </summary>
        Private reachresolutionField As System.Nullable(Of Integer)
        
        Private tmeasureField As System.Nullable(Of Decimal)
        
        Private reachcodeField As String
        
        Private geogstateField As String
        
        Private eventdateField As System.Nullable(Of Date)
        
        Private sourceFeatureidField As String
        
        ''' <summary>
        ''' Set only from the XML or by callers. Nothing here assigns, increments or checks it for
        ''' uniqueness.
        ''' </summary>
        Private objectidField As System.Nullable(Of Integer)
        
        Private offsetField As System.Nullable(Of Decimal)
        
        Private cycleYearField As String
        
        Private eventtypeField As String
        
        Private reachsmdateField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Decimal length of the line; unlike the event result, there is no shapeArea counterpart
        ''' in this class.
        ''' </summary>
        Private shapeLengthField As System.Nullable(Of Decimal)
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property startDate() As System.Nullable(Of Date)
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featurecomid() As System.Nullable(Of Integer)
            Get
                Return Me.featurecomidField
            End Get
            Set
                Me.featurecomidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureclassref() As System.Nullable(Of Integer)
            Get
                Return Me.featureclassrefField
            End Get
            Set
                Me.featureclassrefField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property comid() As System.Nullable(Of Decimal)
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property endDate() As System.Nullable(Of Date)
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shape() As String
            Get
                ' Returns the stored string reference. Because strings are immutable, large shape
                ' text is shared rather than copied, and callers cannot alter it.
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachresolution() As System.Nullable(Of Integer)
            Get
                ' Can be compared directly with the event result's Decimal value, since Integer
                ' widens to Decimal; for example, 3 = 3.0D is True.
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventdate() As System.Nullable(Of Date)
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property objectid() As System.Nullable(Of Integer)
            Get
                Return Me.objectidField
            End Get
            Set
                Me.objectidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property offset() As System.Nullable(Of Decimal)
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventtype() As String
            Get
                Return Me.eventtypeField
            End Get
            Set
                Me.eventtypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachsmdate() As System.Nullable(Of Date)
            Get
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shapeLength() As System.Nullable(Of Decimal)
            Get
                Return Me.shapeLengthField
            End Get
            Set
                ' Negative or zero lengths are accepted unchanged; no range check is applied.
                Me.shapeLengthField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingPointUser))>  _
    Public Class waters_waters_NhdIndexingPointBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_NhdIndexingPointUser
        Inherits waters_waters_NhdIndexingPointBase
        
        ''' <summary>
        ''' One indexed point feature. It has the line feature's members, but a single measure
        ''' replaces fmeasure and tmeasure, and there is no shapeLength. The line and point base
        ''' classes are separate and empty, so code handling both must branch on the concrete type.
        ''' </summary>
        Private startDateField As System.Nullable(Of Date)
        
        Private featurecomidField As System.Nullable(Of Integer)
        
        Private featureclassrefField As System.Nullable(Of Integer)
        
        Private comidField As System.Nullable(Of Decimal)
        
        Private sourceOriginatorField As String
        
        ''' <summary>
        ''' The point's only measure value; no member computes it from other values.
        ''' </summary>
        Private measureField As System.Nullable(Of Decimal)
        
        Private sourceDatadescField As String
        
        Private featuredetailurlField As String
        
        Private endDateField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' Same String type as shape in the line class, so shape text copies across without
        ''' conversion.
        ''' </summary>
        Private shapeField As String
        
        ''' <summary>
        ''' Integer, matching the line class, so the value copies between point and line directly.
        ''' Copying from the Decimal event result needs CInt.
        ''' </summary>
        Private reachresolutionField As System.Nullable(Of Integer)
        
        Private reachcodeField As String
        
        Private geogstateField As String
        
        Private eventdateField As System.Nullable(Of Date)
        
        Private sourceFeatureidField As String
        
        Private objectidField As System.Nullable(Of Integer)
        
        Private offsetField As System.Nullable(Of Decimal)
        
        Private cycleYearField As String
        
        Private eventtypeField As String
        
        ''' <summary>
        ''' Last member of the point class; unlike the line class, no shapeLength follows it.
        ''' </summary>
        Private reachsmdateField As System.Nullable(Of Date)
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property startDate() As System.Nullable(Of Date)
            Get
                ' Returns Nothing when the startDate element was absent or marked nil.
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featurecomid() As System.Nullable(Of Integer)
            Get
                Return Me.featurecomidField
            End Get
            Set
                Me.featurecomidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureclassref() As System.Nullable(Of Integer)
            Get
                Return Me.featureclassrefField
            End Get
            Set
                Me.featureclassrefField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property comid() As System.Nullable(Of Decimal)
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceOriginator() As String
            Get
                Return Me.sourceOriginatorField
            End Get
            Set
                Me.sourceOriginatorField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property measure() As System.Nullable(Of Decimal)
            Get
                ' Returns the stored Decimal with no rounding or scaling applied by this class.
                Return Me.measureField
            End Get
            Set
                Me.measureField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceDatadesc() As String
            Get
                Return Me.sourceDatadescField
            End Get
            Set
                Me.sourceDatadescField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featuredetailurl() As String
            Get
                Return Me.featuredetailurlField
            End Get
            Set
                Me.featuredetailurlField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property endDate() As System.Nullable(Of Date)
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shape() As String
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachresolution() As System.Nullable(Of Integer)
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property geogstate() As String
            Get
                Return Me.geogstateField
            End Get
            Set
                Me.geogstateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventdate() As System.Nullable(Of Date)
            Get
                Return Me.eventdateField
            End Get
            Set
                Me.eventdateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property objectid() As System.Nullable(Of Integer)
            Get
                Return Me.objectidField
            End Get
            Set
                Me.objectidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property offset() As System.Nullable(Of Decimal)
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property cycleYear() As String
            Get
                Return Me.cycleYearField
            End Get
            Set
                Me.cycleYearField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property eventtype() As String
            Get
                Return Me.eventtypeField
            End Get
            Set
                Me.eventtypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachsmdate() As System.Nullable(Of Date)
            Get
                Return Me.reachsmdateField
            End Get
            Set
                ' Final setter in the point class. It only assigns the value and raises nothing,
                ' so no other member changes as a side effect.
                Me.reachsmdateField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingEvt2metaUser))>  _
    Public Class waters_waters_NhdIndexingEvt2metaBase
    End Class
    
End Namespace
