' Defines the data records exchanged with a SOAP-encoded web service: option records that make up
' a request, result records that come back, and wrapper classes whose only member is an array of
' those records. Every class is a passive holder. Each public property reads and writes its own
' private backing field with no validation, conversion or side effect, and no class declares a
' constructor or any other method. A request is built by hanging start and stop option objects off
' an input object. A response is reached by walking from an output object through a list wrapper's
' array property to the individual records. The XmlSerializer maps public properties and class
' names to SOAP-encoded XML in the namespace given by each SoapTypeAttribute, and no member
' carries its own name override, so renaming a property or class changes the wire format.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.iaspub
    
    ''' <summary>
    ''' The attributes apply to the class and the same block precedes every class below.
    ''' SerializableAttribute lets runtime serializers copy the private fields, SoapTypeAttribute
    ''' puts the SOAP-encoded type in the given XML namespace, DesignerCategory("code") makes the
    ''' component designer open the file as code, and DebuggerStepThrough makes the debugger step
    ''' over the accessors. This class holds the stop settings of a request and is reached through
    ''' waters_waters_UpdnObjinputUser.stopOptions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRecstopOptionsUser
        
        ''' <summary>
        ''' A Decimal starts at 0, and the class has no companion Specified flag for it. The member
        ''' is therefore written on every request even if the caller never sets it, and a receiver
        ''' cannot tell an unset value from an explicit 0.
        ''' </summary>
        Private stopComidField As Decimal
        
        ''' <summary>
        ''' String members start as Nothing. The setter stores whatever it is given, including
        ''' Nothing or an empty string, with no trimming, length limit or format check.
        ''' </summary>
        Private stopReachcodeField As String
        
        ''' <summary>
        ''' stopMeasure follows the same Decimal rule as stopComid: 0 is both the default and a
        ''' value that is sent. Nothing here ties it to the reach held in stopReachcode.
        ''' </summary>
        Private stopMeasureField As Decimal
        
        ''' <summary>
        ''' stopSourceFeatureid and stopSourceProgram are set independently. Neither setter looks at
        ''' the other, so a caller can fill one and leave its partner as Nothing without any
        ''' complaint from this class.
        ''' </summary>
        Private stopSourceFeatureidField As String
        
        Private stopSourceProgramField As String
        
        ''' <summary>
        ''' Decimal holds the value exactly in base ten. A limit such as 12.5 goes into the XML text
        ''' as 12.5 and comes back as 12.5, with none of the drift a binary Double can show. No
        ''' bound is enforced, so a negative value is stored and sent unchanged.
        ''' </summary>
        Private stopDistancekmField As Decimal
        
        ''' <summary>
        ''' stopTimeOfTravel has no bound in this class. When left unset it is sent as 0, which
        ''' cannot be told apart from a real limit of zero.
        ''' </summary>
        Private stopTimeOfTravelField As Decimal
        
        ''' <summary>
        ''' stopBottomOfPath is typed String, not Boolean, so any text is accepted and sent
        ''' verbatim. The class enforces no fixed set of values.
        ''' </summary>
        Private stopBottomOfPathField As String
        
        '''<remarks/>
        Public Property stopComid() As Decimal
            Get
                ' Getters in these classes return the field exactly as stored, with no
                ' substitution of defaults. A read before any assignment yields 0 for a Decimal
                ' and Nothing for a String.
                Return Me.stopComidField
            End Get
            Set
                ' The setter keeps no history and raises no change notification. Only the last
                ' value assigned before serialization is sent.
                Me.stopComidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopReachcode() As String
            Get
                Return Me.stopReachcodeField
            End Get
            Set
                Me.stopReachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopMeasure() As Decimal
            Get
                Return Me.stopMeasureField
            End Get
            Set
                Me.stopMeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopSourceFeatureid() As String
            Get
                Return Me.stopSourceFeatureidField
            End Get
            Set
                Me.stopSourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopSourceProgram() As String
            Get
                Return Me.stopSourceProgramField
            End Get
            Set
                Me.stopSourceProgramField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopDistancekm() As Decimal
            Get
                Return Me.stopDistancekmField
            End Get
            Set
                Me.stopDistancekmField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopTimeOfTravel() As Decimal
            Get
                Return Me.stopTimeOfTravelField
            End Get
            Set
                Me.stopTimeOfTravelField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopBottomOfPath() As String
            Get
                ' Returns Nothing until a string is assigned, so code that concatenates or
                ' compares this value should allow for that case.
                Return Me.stopBottomOfPathField
            End Get
            Set
                Me.stopBottomOfPathField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRecstartOptionsUser
        
        ''' <summary>
        ''' Start-side counterpart of the stop options record, reached through
        ''' waters_waters_UpdnObjinputUser.startOptions. It has the same first five members as the
        ''' stop record under start-prefixed names but lacks the distance, time and bottom-of-path
        ''' members, so those limits can be expressed only on the stop side.
        ''' </summary>
        Private startComidField As Decimal
        
        Private startReachcodeField As String
        
        Private startMeasureField As Decimal
        
        ''' <summary>
        ''' As on the stop side, the feature id and program are two free-text members with no check
        ''' that they are set together.
        ''' </summary>
        Private startSourceFeatureidField As String
        
        Private startSourceProgramField As String
        
        '''<remarks/>
        Public Property startComid() As Decimal
            Get
                Return Me.startComidField
            End Get
            Set
                Me.startComidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startReachcode() As String
            Get
                Return Me.startReachcodeField
            End Get
            Set
                Me.startReachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startMeasure() As Decimal
            Get
                Return Me.startMeasureField
            End Get
            Set
                ' Stores any Decimal, including negatives or zero, without comparing it to the
                ' reach or flowline it may refer to.
                Me.startMeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startSourceFeatureid() As String
            Get
                Return Me.startSourceFeatureidField
            End Get
            Set
                Me.startSourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startSourceProgram() As String
            Get
                Return Me.startSourceProgramField
            End Get
            Set
                Me.startSourceProgramField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnObjinputUser
        
        ''' <summary>
        ''' Top-level request record. Its four members each hold either text or a reference to
        ''' another record, and the serializer walks into each non-Nothing reference to write the
        ''' nested record. navigationType is a plain String, so the allowed values are not enforced
        ''' here; a misspelt value is sent as is and only the receiver can reject it.
        ''' </summary>
        Private navigationTypeField As String
        
        ''' <summary>
        ''' Starts as Nothing. If the caller never assigns a start options object, the request
        ''' carries no start settings from this member, so it must be set before the input is
        ''' serialized whenever the receiver needs a start point.
        ''' </summary>
        Private startOptionsField As waters_waters_UpdnRecstartOptionsUser
        
        ''' <summary>
        ''' The property holds a reference, not a copy. Assigning one stop options object to two
        ''' input objects links them, and a later change to its fields appears in both requests.
        ''' </summary>
        Private stopOptionsField As waters_waters_UpdnRecstopOptionsUser
        
        ''' <summary>
        ''' Another nested record held by reference, with the same Nothing default and the same
        ''' sharing behaviour as the start and stop members.
        ''' </summary>
        Private outputOptionsField As waters_waters_UpdnRecoutputOptionsUser
        
        '''<remarks/>
        Public Property navigationType() As String
            Get
                Return Me.navigationTypeField
            End Get
            Set
                Me.navigationTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startOptions() As waters_waters_UpdnRecstartOptionsUser
            Get
                ' Returns the stored reference itself. Changing a field through it changes this
                ' input directly, with no need to assign it back.
                Return Me.startOptionsField
            End Get
            Set
                Me.startOptionsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property stopOptions() As waters_waters_UpdnRecstopOptionsUser
            Get
                Return Me.stopOptionsField
            End Get
            Set
                Me.stopOptionsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property outputOptions() As waters_waters_UpdnRecoutputOptionsUser
            Get
                Return Me.outputOptionsField
            End Get
            Set
                Me.outputOptionsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_WatersGmlFlowlineUser
        
        ''' <summary>
        ''' One flowline record. Instances arrive inside the array of
        ''' waters_waters_WatersGmlFlowlineList, which the point-indexing output exposes through
        ''' aryFlowlines. Of its eighteen members, seven are String, nine are Decimal, one is a Date
        ''' and one is an Integer; the type of each decides what text the deserializer can accept
        ''' for it.
        ''' </summary>
        Private comidField As Decimal
        
        Private reachcodeField As String
        
        Private nhdplusRegionField As String
        
        Private nhdplusVersionField As String
        
        ''' <summary>
        ''' A Date starts at Date.MinValue (1 January 0001). If the response omits this member, the
        ''' record keeps that value, so a reader seeing that date is looking at the default rather
        ''' than a received one.
        ''' </summary>
        Private reachsmdateField As Date
        
        ''' <summary>
        ''' Held as Decimal so any fractional part in the received text is kept exactly.
        ''' </summary>
        Private reachresolutionField As Decimal
        
        Private gnisIdField As String
        
        ''' <summary>
        ''' Text is stored as received. A record whose name is absent keeps Nothing, which differs
        ''' from an empty string.
        ''' </summary>
        Private gnisNameField As String
        
        Private wbareacomiField As Decimal
        
        ''' <summary>
        ''' Stored as Decimal even though its name suggests a code, so it is compared numerically. A
        ''' received value of 46006 and one of 46006.0 are equal here.
        ''' </summary>
        Private fcodeField As Decimal
        
        Private offsetField As Decimal
        
        ''' <summary>
        ''' fmeasure and tmeasure are separate members with no check of their order. A record where
        ''' fmeasure exceeds tmeasure is stored as received.
        ''' </summary>
        Private fmeasureField As Decimal
        
        Private tmeasureField As Decimal
        
        Private wbdHuc12Field As String
        
        ''' <summary>
        ''' No range is enforced, so a percentage above 100 or below 0 is kept as received.
        ''' </summary>
        Private wbdHuc12PercentField As Decimal
        
        ''' <summary>
        ''' vertices is Decimal while waterbodies below is Integer. A fractional count would be
        ''' accepted here but not there.
        ''' </summary>
        Private verticesField As Decimal
        
        ''' <summary>
        ''' Held as plain text. No parsing or geometry check happens in this class, so any consumer
        ''' must interpret the string itself.
        ''' </summary>
        Private shapeField As String
        
        ''' <summary>
        ''' Integer member. Received text beyond Int32 range, or with a fraction such as 2.5, cannot
        ''' be read into it and makes deserialization of the whole response fail.
        ''' </summary>
        Private waterbodiesField As Integer
        
        '''<remarks/>
        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property nhdplusRegion() As String
            Get
                Return Me.nhdplusRegionField
            End Get
            Set
                Me.nhdplusRegionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property nhdplusVersion() As String
            Get
                Return Me.nhdplusVersionField
            End Get
            Set
                Me.nhdplusVersionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachsmdate() As Date
            Get
                ' Returns Date.MinValue when no date was received or assigned.
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachresolution() As Decimal
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisId() As String
            Get
                Return Me.gnisIdField
            End Get
            Set
                Me.gnisIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisName() As String
            Get
                Return Me.gnisNameField
            End Get
            Set
                Me.gnisNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property wbareacomi() As Decimal
            Get
                Return Me.wbareacomiField
            End Get
            Set
                Me.wbareacomiField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property fcode() As Decimal
            Get
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property offset() As Decimal
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property fmeasure() As Decimal
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property tmeasure() As Decimal
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property wbdHuc12() As String
            Get
                Return Me.wbdHuc12Field
            End Get
            Set
                Me.wbdHuc12Field = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property wbdHuc12Percent() As Decimal
            Get
                Return Me.wbdHuc12PercentField
            End Get
            Set
                Me.wbdHuc12PercentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property vertices() As Decimal
            Get
                Return Me.verticesField
            End Get
            Set
                Me.verticesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property shape() As String
            Get
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property waterbodies() As Integer
            Get
                Return Me.waterbodiesField
            End Get
            Set
                Me.waterbodiesField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_WatersGmlFlowlineList
        
        ''' <summary>
        ''' Wrapper whose only member is the array. An absent result and an empty one differ: the
        ''' field is Nothing in the first case and a zero-length array in the second, so a loop over
        ''' array must test for Nothing before reading Length.
        ''' </summary>
        Private arrayField() As waters_waters_WatersGmlFlowlineUser
        
        '''<remarks/>
        Public Property array() As waters_waters_WatersGmlFlowlineUser()
            Get
                ' Returns the stored array itself. Replacing an element through it changes this
                ' wrapper's contents, and the setter shares rather than copies any array it is
                ' given.
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_NhdPointIndexingOutputUser
        
        ''' <summary>
        ''' Output record of the point-indexing call. It carries summary numbers, text members and
        ''' the list of flowlines in one object, together with its own error code and message. A
        ''' caller reaches the flowlines as aryFlowlines.array(i); for example, with two flowlines
        ''' returned, the valid indexes are 0 and 1.
        ''' </summary>
        Private tidField As Decimal
        
        ''' <summary>
        ''' totalDistance and pathDistance are independent Decimals. The class does not check that
        ''' one is no greater than the other.
        ''' </summary>
        Private totalDistanceField As Decimal
        
        Private pathDistanceField As Decimal
        
        ''' <summary>
        ''' startPoint, endPoint and indexingPath are held as text and never parsed here.
        ''' </summary>
        Private startPointField As String
        
        Private endPointField As String
        
        Private indexingPathField As String
        
        ''' <summary>
        ''' Starts as Nothing, and the array inside it can be Nothing too, so reading a flowline
        ''' needs two checks: this member, then its array.
        ''' </summary>
        Private aryFlowlinesField As waters_waters_WatersGmlFlowlineList
        
        ''' <summary>
        ''' errorCode and errorMessage travel in the same object as the result members. Nothing in
        ''' this class inspects them or changes the other members because of them.
        ''' </summary>
        Private errorCodeField As Decimal
        
        ''' <summary>
        ''' Stored as received. Nothing here ties it to the value in errorCode.
        ''' </summary>
        Private errorMessageField As String
        
        '''<remarks/>
        Public Property tid() As Decimal
            Get
                Return Me.tidField
            End Get
            Set
                Me.tidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property totalDistance() As Decimal
            Get
                Return Me.totalDistanceField
            End Get
            Set
                Me.totalDistanceField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property pathDistance() As Decimal
            Get
                Return Me.pathDistanceField
            End Get
            Set
                Me.pathDistanceField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startPoint() As String
            Get
                Return Me.startPointField
            End Get
            Set
                Me.startPointField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property endPoint() As String
            Get
                Return Me.endPointField
            End Get
            Set
                Me.endPointField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property indexingPath() As String
            Get
                Return Me.indexingPathField
            End Get
            Set
                Me.indexingPathField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property aryFlowlines() As waters_waters_WatersGmlFlowlineList
            Get
                ' Callers must check this for Nothing before reading .array from it.
                Return Me.aryFlowlinesField
            End Get
            Set
                Me.aryFlowlinesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property errorCode() As Decimal
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property errorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_OwNumberVry
        
        ''' <summary>
        ''' Wraps a Decimal array in its own SOAP type. The Nothing-versus-empty rule of the other
        ''' list wrappers applies here as well.
        ''' </summary>
        Private arrayField() As Decimal
        
        '''<remarks/>
        Public Property array() As Decimal()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_TotalWatersServiceResultsUser
        
        ''' <summary>
        ''' One result row of the total-waters call, reached as results.array(i) from
        ''' waters_waters_TotalWatersServiceOutputUser. Most members are text; two are Integer flags
        ''' and one is a Decimal total.
        ''' </summary>
        Private stField As String
        
        Private nhdStField As String
        
        Private hucField As String
        
        Private pgmSysField As String
        
        Private fcodeGroupField As String
        
        ''' <summary>
        ''' Integer, so the same rule as waterbodies applies: a fractional or out-of-range value in
        ''' the response stops deserialization.
        ''' </summary>
        Private borderFlagField As Integer
        
        Private nhdFlagField As Integer
        
        Private featureClassField As String
        
        ''' <summary>
        ''' featureTotal is Decimal, so a fractional total such as 3.75 is kept exactly rather than
        ''' truncated.
        ''' </summary>
        Private featureTotalField As Decimal
        
        '''<remarks/>
        Public Property st() As String
            Get
                Return Me.stField
            End Get
            Set
                Me.stField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property nhdSt() As String
            Get
                Return Me.nhdStField
            End Get
            Set
                Me.nhdStField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property huc() As String
            Get
                Return Me.hucField
            End Get
            Set
                Me.hucField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property pgmSys() As String
            Get
                Return Me.pgmSysField
            End Get
            Set
                Me.pgmSysField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property fcodeGroup() As String
            Get
                Return Me.fcodeGroupField
            End Get
            Set
                Me.fcodeGroupField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property borderFlag() As Integer
            Get
                Return Me.borderFlagField
            End Get
            Set
                Me.borderFlagField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property nhdFlag() As Integer
            Get
                Return Me.nhdFlagField
            End Get
            Set
                Me.nhdFlagField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property featureClass() As String
            Get
                Return Me.featureClassField
            End Get
            Set
                Me.featureClassField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property featureTotal() As Decimal
            Get
                Return Me.featureTotalField
            End Get
            Set
                Me.featureTotalField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_TotalWatersServiceList
        
        ''' <summary>
        ''' List wrapper for the total-waters rows. Test array for Nothing before reading its
        ''' length.
        ''' </summary>
        Private arrayField() As waters_waters_TotalWatersServiceResultsUser
        
        '''<remarks/>
        Public Property array() As waters_waters_TotalWatersServiceResultsUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_TotalWatersServiceOutputUser
        
        ''' <summary>
        ''' The output record holds only this reference, so reaching a row takes two hops: results,
        ''' then array. Either hop can be Nothing.
        ''' </summary>
        Private resultsField As waters_waters_TotalWatersServiceList
        
        '''<remarks/>
        Public Property results() As waters_waters_TotalWatersServiceList
            Get
                Return Me.resultsField
            End Get
            Set
                Me.resultsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_NamesrvResultsUser
        
        ''' <summary>
        ''' One row of the name-service result, reached as results.array(i) from
        ''' waters_waters_NamesrvOutputUser. Of its twenty-one members, only resolution and fcode
        ''' are Decimal; every other member is a String stored as received.
        ''' </summary>
        Private featureIdField As String
        
        Private featureNameField As String
        
        Private featureClassField As String
        
        Private primaryStateField As String
        
        ''' <summary>
        ''' Held as String, not a number, so a code with leading zeros such as "01" keeps both
        ''' characters.
        ''' </summary>
        Private primaryStateFipsField As String
        
        Private primaryCountyField As String
        
        Private primaryCountyFipsField As String
        
        ''' <summary>
        ''' The primary and secondary groups each hold three parallel text members. The class does
        ''' not check that a group is filled consistently.
        ''' </summary>
        Private gnisPrimaryStemField As String
        
        Private gnisPrimaryHydroField As String
        
        Private gnisPrimaryDirField As String
        
        Private gnisSecondaryStemField As String
        
        Private gnisSecondaryHydroField As String
        
        Private gnisSecondaryDirField As String
        
        ''' <summary>
        ''' gnisCentroidGeom and mbrGeom carry geometry as plain text; this class neither parses nor
        ''' validates it.
        ''' </summary>
        Private gnisCentroidGeomField As String
        
        ''' <summary>
        ''' resolution and fcode are the only numeric members of this record, so they are the only
        ''' ones where malformed numeric text in the response can make deserialization fail.
        ''' </summary>
        Private resolutionField As Decimal
        
        Private sourceSchemaField As String
        
        Private sourceTableField As String
        
        Private subbasinField As String
        
        Private ftypeField As String
        
        Private fcodeField As Decimal
        
        Private mbrGeomField As String
        
        '''<remarks/>
        Public Property featureId() As String
            Get
                Return Me.featureIdField
            End Get
            Set
                Me.featureIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property featureName() As String
            Get
                Return Me.featureNameField
            End Get
            Set
                Me.featureNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property featureClass() As String
            Get
                Return Me.featureClassField
            End Get
            Set
                Me.featureClassField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property primaryState() As String
            Get
                Return Me.primaryStateField
            End Get
            Set
                Me.primaryStateField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property primaryStateFips() As String
            Get
                Return Me.primaryStateFipsField
            End Get
            Set
                Me.primaryStateFipsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property primaryCounty() As String
            Get
                Return Me.primaryCountyField
            End Get
            Set
                Me.primaryCountyField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property primaryCountyFips() As String
            Get
                Return Me.primaryCountyFipsField
            End Get
            Set
                Me.primaryCountyFipsField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisPrimaryStem() As String
            Get
                Return Me.gnisPrimaryStemField
            End Get
            Set
                Me.gnisPrimaryStemField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisPrimaryHydro() As String
            Get
                Return Me.gnisPrimaryHydroField
            End Get
            Set
                Me.gnisPrimaryHydroField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisPrimaryDir() As String
            Get
                Return Me.gnisPrimaryDirField
            End Get
            Set
                Me.gnisPrimaryDirField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisSecondaryStem() As String
            Get
                Return Me.gnisSecondaryStemField
            End Get
            Set
                Me.gnisSecondaryStemField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisSecondaryHydro() As String
            Get
                Return Me.gnisSecondaryHydroField
            End Get
            Set
                Me.gnisSecondaryHydroField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisSecondaryDir() As String
            Get
                Return Me.gnisSecondaryDirField
            End Get
            Set
                Me.gnisSecondaryDirField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gnisCentroidGeom() As String
            Get
                Return Me.gnisCentroidGeomField
            End Get
            Set
                Me.gnisCentroidGeomField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property resolution() As Decimal
            Get
                Return Me.resolutionField
            End Get
            Set
                Me.resolutionField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property sourceSchema() As String
            Get
                Return Me.sourceSchemaField
            End Get
            Set
                Me.sourceSchemaField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property sourceTable() As String
            Get
                Return Me.sourceTableField
            End Get
            Set
                Me.sourceTableField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property subbasin() As String
            Get
                Return Me.subbasinField
            End Get
            Set
                Me.subbasinField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ftype() As String
            Get
                Return Me.ftypeField
            End Get
            Set
                Me.ftypeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property fcode() As Decimal
            Get
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property mbrGeom() As String
            Get
                Return Me.mbrGeomField
            End Get
            Set
                Me.mbrGeomField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_NamesrvList
        
        ''' <summary>
        ''' List wrapper for the name-service rows, with the same Nothing-versus-empty rule as the
        ''' other wrappers.
        ''' </summary>
        Private arrayField() As waters_waters_NamesrvResultsUser
        
        '''<remarks/>
        Public Property array() As waters_waters_NamesrvResultsUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_NamesrvOutputUser
        
        ''' <summary>
        ''' Only member of the name-service output. Reaching a row takes results, then array, and
        ''' either hop can be Nothing.
        ''' </summary>
        Private resultsField As waters_waters_NamesrvList
        
        '''<remarks/>
        Public Property results() As waters_waters_NamesrvList
            Get
                Return Me.resultsField
            End Get
            Set
                Me.resultsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnObjnavigationoutputUser
        
        ''' <summary>
        ''' Output record of the navigation call. It holds a numeric return code, a status message
        ''' and a reference to the list of traversed flowlines. The return code is Decimal, so it is
        ''' compared numerically.
        ''' </summary>
        Private numreturncodeField As Decimal
        
        ''' <summary>
        ''' Stored as received. Nothing here links its text to the value in numreturncode.
        ''' </summary>
        Private strstatusmessageField As String
        
        ''' <summary>
        ''' Leads to the traversed records as ntnavresultsstandard.array(i). Both this reference and
        ''' the array can be Nothing.
        ''' </summary>
        Private ntnavresultsstandardField As waters_waters_UpdnNttypeflowlinesTraversed
        
        '''<remarks/>
        Public Property numreturncode() As Decimal
            Get
                Return Me.numreturncodeField
            End Get
            Set
                Me.numreturncodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property strstatusmessage() As String
            Get
                Return Me.strstatusmessageField
            End Get
            Set
                Me.strstatusmessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ntnavresultsstandard() As waters_waters_UpdnNttypeflowlinesTraversed
            Get
                ' Returns the stored list reference, not a copy.
                Return Me.ntnavresultsstandardField
            End Get
            Set
                Me.ntnavresultsstandardField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnNttypeflowlinesTraversed
        
        ''' <summary>
        ''' List wrapper for traversed flowline records. An empty traversal and an absent one differ
        ''' as Nothing versus a zero-length array.
        ''' </summary>
        Private arrayField() As waters_waters_UpdnRecflowlineTraversedUser
        
        '''<remarks/>
        Public Property array() As waters_waters_UpdnRecflowlineTraversedUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRecflowlineTraversedUser
        
        ''' <summary>
        ''' One traversed flowline. Each record carries both startcomid and comid, plus from and to
        ''' measures and running totals. This class does not compute or check any relation between
        ''' them.
        ''' </summary>
        Private startcomidField As Decimal
        
        Private comidField As Decimal
        
        Private reachcodeField As String
        
        ''' <summary>
        ''' frommeas and tomeas are not checked for order. A reversed pair is stored as received.
        ''' </summary>
        Private frommeasField As Decimal
        
        Private tomeasField As Decimal
        
        ''' <summary>
        ''' totaldist and totaltime are held as received. The record does not derive them from other
        ''' members, and no running sum is kept across records.
        ''' </summary>
        Private totaldistField As Decimal
        
        Private totaltimeField As Decimal
        
        ''' <summary>
        ''' hydroseq is Decimal like the other numeric members, so any ordering by it is numeric.
        ''' For example, 10 sorts after 9, as it would not if compared as text.
        ''' </summary>
        Private hydroseqField As Decimal
        
        '''<remarks/>
        Public Property startcomid() As Decimal
            Get
                Return Me.startcomidField
            End Get
            Set
                Me.startcomidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property frommeas() As Decimal
            Get
                Return Me.frommeasField
            End Get
            Set
                Me.frommeasField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property tomeas() As Decimal
            Get
                Return Me.tomeasField
            End Get
            Set
                Me.tomeasField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property totaldist() As Decimal
            Get
                Return Me.totaldistField
            End Get
            Set
                Me.totaldistField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property totaltime() As Decimal
            Get
                Return Me.totaltimeField
            End Get
            Set
                Me.totaltimeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property hydroseq() As Decimal
            Get
                Return Me.hydroseqField
            End Get
            Set
                Me.hydroseqField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRecentityEncounteredUser
        
        ''' <summary>
        ''' One encountered entity. It pairs a feature id and program with a reach position and the
        ''' distance and time traveled to reach it. Instances arrive in the array of
        ''' waters_waters_UpdnNttypeentitiesEncounter.
        ''' </summary>
        Private sourceFeatureidField As String
        
        Private sourceProgramField As String
        
        Private reachcodeField As String
        
        ''' <summary>
        ''' Decimal position along the reach. It is not checked against any range.
        ''' </summary>
        Private measureField As Decimal
        
        Private startcomidField As Decimal
        
        ''' <summary>
        ''' traveledDistancekm and traveledTime are stored as received; the class does not derive
        ''' one from the other.
        ''' </summary>
        Private traveledDistancekmField As Decimal
        
        Private traveledTimeField As Decimal
        
        '''<remarks/>
        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property sourceProgram() As String
            Get
                Return Me.sourceProgramField
            End Get
            Set
                Me.sourceProgramField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property measure() As Decimal
            Get
                Return Me.measureField
            End Get
            Set
                Me.measureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startcomid() As Decimal
            Get
                Return Me.startcomidField
            End Get
            Set
                Me.startcomidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property traveledDistancekm() As Decimal
            Get
                Return Me.traveledDistancekmField
            End Get
            Set
                Me.traveledDistancekmField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property traveledTime() As Decimal
            Get
                Return Me.traveledTimeField
            End Get
            Set
                Me.traveledTimeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnNttypeentitiesEncounter
        
        ''' <summary>
        ''' List wrapper for encountered entities. Test array for Nothing before indexing.
        ''' </summary>
        Private arrayField() As waters_waters_UpdnRecentityEncounteredUser
        
        '''<remarks/>
        Public Property array() As waters_waters_UpdnRecentityEncounteredUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnReceventEncounteredUser
        
        ''' <summary>
        ''' One encountered event. It has eleven members: three Decimal identifiers, three text
        ''' members, three Decimal measures and the traveled distance and time. Instances arrive in
        ''' the array of waters_waters_UpdnNttypeeventsEncountered.
        ''' </summary>
        Private startcomidField As Decimal
        
        ''' <summary>
        ''' startcomid, flcomid and evtcomid are three separate Decimals, and the class does not
        ''' check that any of them match each other.
        ''' </summary>
        Private flcomidField As Decimal
        
        Private evtcomidField As Decimal
        
        Private reachcodeField As String
        
        Private sourceFeatureidField As String
        
        Private sourceProgramField As String
        
        ''' <summary>
        ''' fromMeasure, toMeasure and startMeasure are independent. The class does not check that
        ''' startMeasure falls between the other two or that fromMeasure is the smaller.
        ''' </summary>
        Private fromMeasureField As Decimal
        
        Private toMeasureField As Decimal
        
        Private startMeasureField As Decimal
        
        ''' <summary>
        ''' Same as for entities: distance and time are held as received, with no link between them
        ''' enforced.
        ''' </summary>
        Private traveledDistancekmField As Decimal
        
        Private traveledTimeField As Decimal
        
        '''<remarks/>
        Public Property startcomid() As Decimal
            Get
                Return Me.startcomidField
            End Get
            Set
                Me.startcomidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property flcomid() As Decimal
            Get
                Return Me.flcomidField
            End Get
            Set
                Me.flcomidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property evtcomid() As Decimal
            Get
                Return Me.evtcomidField
            End Get
            Set
                Me.evtcomidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reachcode() As String
            Get
                Return Me.reachcodeField
            End Get
            Set
                Me.reachcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property sourceFeatureid() As String
            Get
                Return Me.sourceFeatureidField
            End Get
            Set
                Me.sourceFeatureidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property sourceProgram() As String
            Get
                Return Me.sourceProgramField
            End Get
            Set
                Me.sourceProgramField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property fromMeasure() As Decimal
            Get
                Return Me.fromMeasureField
            End Get
            Set
                Me.fromMeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property toMeasure() As Decimal
            Get
                Return Me.toMeasureField
            End Get
            Set
                Me.toMeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startMeasure() As Decimal
            Get
                Return Me.startMeasureField
            End Get
            Set
                Me.startMeasureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property traveledDistancekm() As Decimal
            Get
                Return Me.traveledDistancekmField
            End Get
            Set
                Me.traveledDistancekmField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property traveledTime() As Decimal
            Get
                Return Me.traveledTimeField
            End Get
            Set
                Me.traveledTimeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnNttypeeventsEncountered
        
        ''' <summary>
        ''' List wrapper for encountered events, with the same Nothing-versus-empty rule.
        ''' </summary>
        Private arrayField() As waters_waters_UpdnReceventEncounteredUser
        
        '''<remarks/>
        Public Property array() As waters_waters_UpdnReceventEncounteredUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRectraversalSummaryUser
        
        ''' <summary>
        ''' Summary of a traversal as two Decimal totals. Both start at 0 and neither is computed
        ''' from any list in this file.
        ''' </summary>
        Private totalKmNavigatedField As Decimal
        
        ''' <summary>
        ''' Decimal rather than Integer, so a count is accepted even with a fractional part, and an
        ''' out-of-Int32-range value still deserializes.
        ''' </summary>
        Private totalFlowlinesTraversedField As Decimal
        
        '''<remarks/>
        Public Property totalKmNavigated() As Decimal
            Get
                Return Me.totalKmNavigatedField
            End Get
            Set
                Me.totalKmNavigatedField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property totalFlowlinesTraversed() As Decimal
            Get
                Return Me.totalFlowlinesTraversedField
            End Get
            Set
                Me.totalFlowlinesTraversedField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnNttypestopFlowlines
        
        ''' <summary>
        ''' Wraps the same element type as waters_waters_UpdnNttypestartFlowlines but is a distinct
        ''' class with its own SOAP type name. Passing one where the other is expected is a compile
        ''' error, not a silent mix-up.
        ''' </summary>
        Private arrayField() As waters_waters_UpdnRecflowlineinfoUser
        
        '''<remarks/>
        Public Property array() As waters_waters_UpdnRecflowlineinfoUser()
            Get
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnRecflowlineinfoUser
        
        ''' <summary>
        ''' A comid and measure pair, used as the element of both the start and stop flowline lists.
        ''' Both members default to 0 and have no range check.
        ''' </summary>
        Private comidField As Decimal
        
        Private measureField As Decimal
        
        '''<remarks/>
        Public Property comid() As Decimal
            Get
                Return Me.comidField
            End Get
            Set
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property measure() As Decimal
            Get
                Return Me.measureField
            End Get
            Set
                Me.measureField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class waters_waters_UpdnNttypestartFlowlines
        
        ''' <summary>
        ''' Start-side twin of waters_waters_UpdnNttypestopFlowlines. The structure is the same, but
        ''' the class is kept separate so the two lists map to different SOAP types.
        ''' </summary>
        Private arrayField() As waters_waters_UpdnRecflowlineinfoUser
        
        '''<remarks/>
        Public Property array() As waters_waters_UpdnRecflowlineinfoUser()
            Get
                ' Returns the stored array, or Nothing if none was received or assigned.
                Return Me.arrayField
            End Get
            Set
                Me.arrayField = value
            End Set
        End Property
    End Class
End Namespace
