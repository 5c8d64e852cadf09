' Holds the results of several web service operations as XML-serializable classes:
' upstream/downstream navigation output, totals results, flowline geometry records, point-indexing
' output and name search results. Most record shapes come as a pair. An empty Base class carries
' an XmlInclude attribute naming its User subclass, so XmlSerializer can read or write the User
' type wherever the Base type is declared. Every public property on a User class reads or writes
' one private field with no checks, so values pass unchanged between the XML and the caller. Outer
' output classes hold inner record classes through arrays or single nested properties, so one
' response deserializes into a single object graph.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports ESRI.PRIREFEN.WebServices.gov.ixdezo.ofmpub
Namespace gov.ixdezo.ofmpub
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_UpdnObjoutputUser
        Inherits waters_waters_UpdnObjoutputBase
        
        ''' <summary>
        ''' The class is marked Serializable, and binary serialization works on private fields like
        ''' this one, so renaming a field breaks reading of data saved before the rename. Nullable
        ''' lets a nil or absent returnCode element come back as Nothing, which stays distinct from
        ''' a real code of 0.
        ''' </summary>
        Private returnCodeField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' The getter returns this same array reference and does not copy it. A caller that edits
        ''' an element of the returned array therefore changes this object's state.
        ''' </summary>
        Private nearestEntitiesEncounteredField() As waters_waters_UpdnRecentityEncounteredUser
        
        ''' <summary>
        ''' Like the other array fields, this stays Nothing until a value is assigned or a response
        ''' containing the element is deserialized.
        ''' </summary>
        Private eventsEncounteredField() As waters_waters_UpdnReceventEncounteredUser
        
        Private flowlinesTraversedField() As waters_waters_UpdnRecflowlineTraversedUser
        
        ''' <summary>
        ''' This is a single nested record, not an array, so it serializes as one element with its
        ''' own child elements rather than as a wrapper holding "array" items.
        ''' </summary>
        Private updnTraversalSummaryField As waters_waters_UpdnRectraversalSummaryUser
        
        ''' <summary>
        ''' This field and resolvedStartsField share one item type. On the wire, the two lists can
        ''' only be told apart by their wrapper element names.
        ''' </summary>
        Private resolvedStopsField() As waters_waters_UpdnRecflowlineinfoUser
        
        Private resolvedStartsField() As waters_waters_UpdnRecflowlineinfoUser
        
        ''' <summary>
        ''' String is already a reference type, so no Nullable wrapper is needed. With IsNullable on
        ''' the property, Nothing is written as an element marked xsi:nil rather than being left
        ''' out.
        ''' </summary>
        Private statusMessageField As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property returnCode() As System.Nullable(Of Decimal)
            Get
                ' The value is returned as stored, with no default. Reading .Value throws when the
                ' element was nil or absent, so callers should test HasValue first.
                Return Me.returnCodeField
            End Get
            Set
                ' XmlSerializer calls this setter for each element it reads, so any check added
                ' here would run on every deserialized response.
                Me.returnCodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlArray together with XmlArrayItem("array") means two entries serialize as a
        ''' nearestEntitiesEncountered element holding two child elements, each named array. The
        ''' wrapper name comes from the property name, so renaming the property changes the XML it
        ''' reads and writes.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property nearestEntitiesEncountered() As waters_waters_UpdnRecentityEncounteredUser()
            Get
                ' A nil wrapper element deserializes to Nothing, while a present but empty wrapper
                ' gives a zero-length array. Loops over this value need a null check first.
                Return Me.nearestEntitiesEncounteredField
            End Get
            Set
                ' The caller's array is stored without copying, so later edits the caller makes to
                ' that array show up here.
                Me.nearestEntitiesEncounteredField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The item element name is fixed to "array" by the attribute, not taken from the item
        ''' type. Items are read back only from child elements with that name.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property eventsEncountered() As waters_waters_UpdnReceventEncounteredUser()
            Get
                Return Me.eventsEncounteredField
            End Get
            Set
                ' No length limit or element validation is applied, so an array containing Nothing
                ' entries is stored as given.
                Me.eventsEncounteredField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The item type here is the same traversed-flowline record that navigation output carries
        ''' in ntnavresultsstandard. A change to that record class therefore affects both outputs.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property flowlinesTraversed() As waters_waters_UpdnRecflowlineTraversedUser()
            Get
                Return Me.flowlinesTraversedField
            End Get
            Set
                Me.flowlinesTraversedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Nothing summary is written as an explicit nil element. A reader sees that as a present
        ''' but empty value rather than a missing one.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property updnTraversalSummary() As waters_waters_UpdnRectraversalSummaryUser
            Get
                Return Me.updnTraversalSummaryField
            End Get
            Set
                ' Replacing the summary swaps the whole nested object. No individual fields are
                ' merged.
                Me.updnTraversalSummaryField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The wrapper element is named resolvedStops after this property. Swapping this name with
        ''' resolvedStarts would silently swap the two lists on read, because both hold the same
        ''' item type.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property resolvedStops() As waters_waters_UpdnRecflowlineinfoUser()
            Get
                Return Me.resolvedStopsField
            End Get
            Set
                Me.resolvedStopsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This property is serialized exactly like resolvedStops but under its own wrapper element
        ''' name.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property resolvedStarts() As waters_waters_UpdnRecflowlineinfoUser()
            Get
                Return Me.resolvedStartsField
            End Get
            Set
                Me.resolvedStartsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This class does not tie the message to returnCode. Both are copied straight from the
        ''' response, so an object can hold a message with no code, or the reverse.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property statusMessage() As String
            Get
                Return Me.statusMessageField
            End Get
            Set
                Me.statusMessageField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_UpdnRecflowlineTraversedUser
        Inherits waters_waters_UpdnRecflowlineTraversedBase
        
        ''' <summary>
        ''' Decimal keeps numeric text from the XML without binary floating-point rounding. For
        ''' example, 12.345 reads back as exactly 12.345, not the nearest Double.
        ''' </summary>
        Private totaldistField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' When two comid values are compared with = in VB and either one is Nothing, the result is
        ''' Nothing rather than True or False. An If treats that result as False.
        ''' </summary>
        Private comidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' frommeas and tomeas are independent nullable fields. Nothing here checks that both are
        ''' set together or how they relate in size.
        ''' </summary>
        Private frommeasField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' reachcode is held as a String, so its text, including any leading zeros, is kept exactly
        ''' as received.
        ''' </summary>
        Private reachcodeField As String
        
        ''' <summary>
        ''' No unit or range is enforced for totaltime or totaldist, so a negative value in the
        ''' response is stored unchanged.
        ''' </summary>
        Private totaltimeField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' startcomid has the same Nullable Decimal type as comid, so the two compare without
        ''' conversion as long as both have values.
        ''' </summary>
        Private startcomidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' hydroseq is stored unchanged. Any ordering of traversed records by it must be done by
        ''' the caller, because the array keeps the order it was read in.
        ''' </summary>
        Private hydroseqField As System.Nullable(Of Decimal)
        
        Private tomeasField As System.Nullable(Of Decimal)
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property totaldist() As System.Nullable(Of Decimal)
            Get
                ' The getter and setter pass values through unchanged, with no caching or
                ' conversion, so a read returns the last value stored.
                Return Me.totaldistField
            End Get
            Set
                Me.totaldistField = value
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
        Public Property frommeas() As System.Nullable(Of Decimal)
            Get
                Return Me.frommeasField
            End Get
            Set
                Me.frommeasField = value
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
        Public Property totaltime() As System.Nullable(Of Decimal)
            Get
                Return Me.totaltimeField
            End Get
            Set
                Me.totaltimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property startcomid() As System.Nullable(Of Decimal)
            Get
                Return Me.startcomidField
            End Get
            Set
                ' Setting this value does not touch comid or any other field. Each property in
                ' this class is independent.
                Me.startcomidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property hydroseq() As System.Nullable(Of Decimal)
            Get
                Return Me.hydroseqField
            End Get
            Set
                Me.hydroseqField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tomeas() As System.Nullable(Of Decimal)
            Get
                ' tomeas can hold a value while frommeas is Nothing. Code that uses both should
                ' check each one's HasValue.
                Return Me.tomeasField
            End Get
            Set
                Me.tomeasField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecflowlineTraversedUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_UpdnRecflowlineTraversedBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_TotalWatersServiceResultsUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_TotalWatersServiceResultsBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_TotalWatersServiceResultsUser
        Inherits waters_waters_TotalWatersServiceResultsBase
        
        ''' <summary>
        ''' The fields of this results record mix Strings with Nullable Integer and Nullable
        ''' Decimal. Only nhdFlag and borderFlag are Integer.
        ''' </summary>
        Private pgmSysField As String
        
        Private nhdStField As String
        
        ''' <summary>
        ''' nhdFlag is parsed as an xs:int. Text with a fractional part, such as 1.5, or a value
        ''' outside Int32 range makes deserialization throw instead of being stored.
        ''' </summary>
        Private nhdFlagField As System.Nullable(Of Integer)
        
        ''' <summary>
        ''' featureClass, huc, fcodeGroup and st are Strings, so a code such as "0101" keeps its
        ''' leading zero. A numeric type would turn it into 101.
        ''' </summary>
        Private featureClassField As String
        
        Private hucField As String
        
        Private fcodeGroupField As String
        
        Private stField As String
        
        ''' <summary>
        ''' featureTotal is Decimal while the two flags are Integer, so a fractional total is
        ''' accepted here but would fail in the flag fields.
        ''' </summary>
        Private featureTotalField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' borderFlag follows the same xs:int parsing rule as nhdFlag.
        ''' </summary>
        Private borderFlagField As System.Nullable(Of Integer)
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property pgmSys() As String
            Get
                Return Me.pgmSysField
            End Get
            Set
                Me.pgmSysField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nhdSt() As String
            Get
                Return Me.nhdStField
            End Get
            Set
                Me.nhdStField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nhdFlag() As System.Nullable(Of Integer)
            Get
                Return Me.nhdFlagField
            End Get
            Set
                Me.nhdFlagField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureClass() As String
            Get
                Return Me.featureClassField
            End Get
            Set
                Me.featureClassField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property huc() As String
            Get
                ' huc is returned exactly as received. Trimming or padding, if callers need it,
                ' happens outside this class.
                Return Me.hucField
            End Get
            Set
                Me.hucField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fcodeGroup() As String
            Get
                Return Me.fcodeGroupField
            End Get
            Set
                Me.fcodeGroupField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property st() As String
            Get
                Return Me.stField
            End Get
            Set
                Me.stField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureTotal() As System.Nullable(Of Decimal)
            Get
                Return Me.featureTotalField
            End Get
            Set
                Me.featureTotalField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property borderFlag() As System.Nullable(Of Integer)
            Get
                Return Me.borderFlagField
            End Get
            Set
                Me.borderFlagField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_TotalWatersServiceOutputUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_TotalWatersServiceOutputBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_TotalWatersServiceOutputUser
        Inherits waters_waters_TotalWatersServiceOutputBase
        
        ''' <summary>
        ''' Each entry is one totals record. The outer object adds no count or summary field, so the
        ''' array length is the number of records returned.
        ''' </summary>
        Private resultsField() As waters_waters_TotalWatersServiceResultsUser
        
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property results() As waters_waters_TotalWatersServiceResultsUser()
            Get
                ' This can be Nothing for a nil wrapper or a zero-length array for an empty one,
                ' so callers must handle both before indexing.
                Return Me.resultsField
            End Get
            Set
                Me.resultsField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_WatersGmlFlowlineUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_WatersGmlFlowlineBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_WatersGmlFlowlineUser
        Inherits waters_waters_WatersGmlFlowlineBase
        
        ''' <summary>
        ''' This flowline record and the traversed-flowline record share no base type. Moving data
        ''' between them means copying each field by hand.
        ''' </summary>
        Private gnisNameField As String
        
        ''' <summary>
        ''' This comid is unrelated in code to the comid on the traversed-flowline record. Only the
        ''' values can link them.
        ''' </summary>
        Private comidField As System.Nullable(Of Decimal)
        
        Private wbdHuc12Field As String
        
        ''' <summary>
        ''' vertices is a Decimal, not an Integer, so a non-whole value in the response is accepted
        ''' and stored.
        ''' </summary>
        Private verticesField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' shape is kept as raw text and no geometry parsing happens here. Callers that need
        ''' coordinates must parse this string themselves.
        ''' </summary>
        Private shapeField As String
        
        Private reachresolutionField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' fmeasure and tmeasure are unchecked in the same way as frommeas and tomeas on the
        ''' traversed record.
        ''' </summary>
        Private fmeasureField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' No range is enforced, so a value such as 150 is stored as given.
        ''' </summary>
        Private wbdHuc12PercentField As System.Nullable(Of Decimal)
        
        Private wbareacomiField As System.Nullable(Of Decimal)
        
        Private tmeasureField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' waterbodies uses xs:int parsing, so a fractional value in the XML makes deserialization
        ''' fail.
        ''' </summary>
        Private waterbodiesField As System.Nullable(Of Integer)
        
        ''' <summary>
        ''' nhdplusVersion and nhdplusRegion are plain Strings. No comparison or lookup is done on
        ''' them here.
        ''' </summary>
        Private nhdplusVersionField As String
        
        Private nhdplusRegionField As String
        
        Private reachcodeField As String
        
        Private gnisIdField As String
        
        ''' <summary>
        ''' fcode is Decimal here and also Decimal on the name search record, so the two can be
        ''' compared directly.
        ''' </summary>
        Private fcodeField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' offset is stored as received, with no sign or range check.
        ''' </summary>
        Private offsetField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' reachsmdate is read from xs:dateTime text. Text that does not parse as a date makes
        ''' deserialization throw rather than yield Nothing.
        ''' </summary>
        Private reachsmdateField As System.Nullable(Of Date)
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisName() As String
            Get
                ' The getter returns the same String instance that was stored. Because Strings are
                ' immutable, a caller cannot change this record through it.
                Return Me.gnisNameField
            End Get
            Set
                Me.gnisNameField = value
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
        Public Property wbdHuc12() As String
            Get
                Return Me.wbdHuc12Field
            End Get
            Set
                Me.wbdHuc12Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property vertices() As System.Nullable(Of Decimal)
            Get
                Return Me.verticesField
            End Get
            Set
                Me.verticesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property shape() As String
            Get
                ' Geometry strings can be long, and the getter returns the stored reference
                ' without copying.
                Return Me.shapeField
            End Get
            Set
                Me.shapeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachresolution() As System.Nullable(Of Decimal)
            Get
                Return Me.reachresolutionField
            End Get
            Set
                Me.reachresolutionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.fmeasureField
            End Get
            Set
                Me.fmeasureField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property wbdHuc12Percent() As System.Nullable(Of Decimal)
            Get
                Return Me.wbdHuc12PercentField
            End Get
            Set
                Me.wbdHuc12PercentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property wbareacomi() As System.Nullable(Of Decimal)
            Get
                Return Me.wbareacomiField
            End Get
            Set
                Me.wbareacomiField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tmeasure() As System.Nullable(Of Decimal)
            Get
                Return Me.tmeasureField
            End Get
            Set
                Me.tmeasureField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property waterbodies() As System.Nullable(Of Integer)
            Get
                Return Me.waterbodiesField
            End Get
            Set
                Me.waterbodiesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nhdplusVersion() As String
            Get
                Return Me.nhdplusVersionField
            End Get
            Set
                Me.nhdplusVersionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nhdplusRegion() As String
            Get
                Return Me.nhdplusRegionField
            End Get
            Set
                Me.nhdplusRegionField = value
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
        Public Property gnisId() As String
            Get
                Return Me.gnisIdField
            End Get
            Set
                Me.gnisIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fcode() As System.Nullable(Of Decimal)
            Get
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property offset() As System.Nullable(Of Decimal)
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property reachsmdate() As System.Nullable(Of Date)
            Get
                ' Nothing is returned when the element was nil, so date arithmetic on this value
                ' needs a HasValue check first.
                Return Me.reachsmdateField
            End Get
            Set
                Me.reachsmdateField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdPointIndexingOutputUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NhdPointIndexingOutputBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NhdPointIndexingOutputUser
        Inherits waters_waters_NhdPointIndexingOutputBase
        
        ''' <summary>
        ''' errorMessage and errorCode are independent fields. An object can carry a message with no
        ''' code, or the reverse.
        ''' </summary>
        Private errorMessageField As String
        
        ''' <summary>
        ''' indexingPath, endPoint and startPoint are Strings that this class never parses or
        ''' validates.
        ''' </summary>
        Private indexingPathField As String
        
        Private endPointField As String
        
        ''' <summary>
        ''' totalDistance and pathDistance are stored separately. No relation between them, such as
        ''' one not exceeding the other, is checked.
        ''' </summary>
        Private totalDistanceField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' errorCode is Nullable Decimal, so a missing code reads as Nothing rather than 0. Testing
        ''' errorCode = 0 on a Nothing value gives Nothing, which an If treats as False.
        ''' </summary>
        Private errorCodeField As System.Nullable(Of Decimal)
        
        Private pathDistanceField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' tid is stored and returned unchanged.
        ''' </summary>
        Private tidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' aryFlowlines is the only array in this class. Each item is a full flowline record, so
        ''' all flowline data for one indexing result arrives inside this object.
        ''' </summary>
        Private aryFlowlinesField() As waters_waters_WatersGmlFlowlineUser
        
        Private startPointField As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property errorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property indexingPath() As String
            Get
                Return Me.indexingPathField
            End Get
            Set
                Me.indexingPathField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property endPoint() As String
            Get
                Return Me.endPointField
            End Get
            Set
                Me.endPointField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property totalDistance() As System.Nullable(Of Decimal)
            Get
                Return Me.totalDistanceField
            End Get
            Set
                Me.totalDistanceField = value
            End Set
        End Property
        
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
        Public Property pathDistance() As System.Nullable(Of Decimal)
            Get
                Return Me.pathDistanceField
            End Get
            Set
                Me.pathDistanceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tid() As System.Nullable(Of Decimal)
            Get
                Return Me.tidField
            End Get
            Set
                Me.tidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property aryFlowlines() As waters_waters_WatersGmlFlowlineUser()
            Get
                ' The array is returned by reference. Sorting it in place reorders this object's
                ' own data.
                Return Me.aryFlowlinesField
            End Get
            Set
                Me.aryFlowlinesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property startPoint() As String
            Get
                Return Me.startPointField
            End Get
            Set
                Me.startPointField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjnavigationoutputUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_UpdnObjnavigationoutputBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_UpdnObjnavigationoutputUser
        Inherits waters_waters_UpdnObjnavigationoutputBase
        
        ''' <summary>
        ''' This array holds the same traversed-flowline type as flowlinesTraversed on the first
        ''' output class, so shared code written over that type can process both outputs.
        ''' </summary>
        Private ntnavresultsstandardField() As waters_waters_UpdnRecflowlineTraversedUser
        
        ''' <summary>
        ''' numreturncode and strstatusmessage play the same role as returnCode and statusMessage on
        ''' the other navigation output, but under different element names. Code that reads both
        ''' outputs must map the names by hand.
        ''' </summary>
        Private numreturncodeField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Nothing is written as a nil element because of IsNullable on the property, so a consumer
        ''' of re-serialized output sees the element even when it is empty.
        ''' </summary>
        Private strstatusmessageField As String
        
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property ntnavresultsstandard() As waters_waters_UpdnRecflowlineTraversedUser()
            Get
                Return Me.ntnavresultsstandardField
            End Get
            Set
                Me.ntnavresultsstandardField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property numreturncode() As System.Nullable(Of Decimal)
            Get
                Return Me.numreturncodeField
            End Get
            Set
                Me.numreturncodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property strstatusmessage() As String
            Get
                Return Me.strstatusmessageField
            End Get
            Set
                Me.strstatusmessageField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NamesrvResultsUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NamesrvResultsBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NamesrvResultsUser
        Inherits waters_waters_NamesrvResultsBase
        
        ''' <summary>
        ''' Only resolution and fcode in this record are numeric. All the other fields are Strings,
        ''' including primaryStateFips and primaryCountyFips, which keeps their text exactly as
        ''' received.
        ''' </summary>
        Private featureNameField As String
        
        Private gnisPrimaryHydroField As String
        
        Private gnisSecondaryStemField As String
        
        Private sourceSchemaField As String
        
        Private featureClassField As String
        
        ''' <summary>
        ''' resolution is parsed as xs:decimal. Non-numeric text makes the whole deserialization
        ''' fail, not just this field.
        ''' </summary>
        Private resolutionField As System.Nullable(Of Decimal)
        
        Private gnisPrimaryStemField As String
        
        Private gnisSecondaryDirField As String
        
        Private primaryStateFipsField As String
        
        ''' <summary>
        ''' gnisCentroidGeom and mbrGeom carry geometry as text, like shape on the flowline record,
        ''' with no parsing in this class.
        ''' </summary>
        Private gnisCentroidGeomField As String
        
        Private primaryCountyFipsField As String
        
        Private gnisPrimaryDirField As String
        
        Private mbrGeomField As String
        
        Private gnisSecondaryHydroField As String
        
        ''' <summary>
        ''' featureId is a String, unlike the Decimal comid fields elsewhere in this code. Comparing
        ''' it with those fields requires a conversion in the caller.
        ''' </summary>
        Private featureIdField As String
        
        Private primaryCountyField As String
        
        ''' <summary>
        ''' fcode is the same numeric type as fcode on the flowline record, so values from both can
        ''' be compared directly.
        ''' </summary>
        Private fcodeField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' ftype is a free String with no check against fcode. The two can disagree, and both are
        ''' stored anyway.
        ''' </summary>
        Private ftypeField As String
        
        Private subbasinField As String
        
        Private primaryStateField As String
        
        ''' <summary>
        ''' sourceSchema and sourceTable are stored as received. This class does not use them for
        ''' any lookup.
        ''' </summary>
        Private sourceTableField As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureName() As String
            Get
                Return Me.featureNameField
            End Get
            Set
                Me.featureNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisPrimaryHydro() As String
            Get
                Return Me.gnisPrimaryHydroField
            End Get
            Set
                Me.gnisPrimaryHydroField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisSecondaryStem() As String
            Get
                Return Me.gnisSecondaryStemField
            End Get
            Set
                Me.gnisSecondaryStemField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceSchema() As String
            Get
                Return Me.sourceSchemaField
            End Get
            Set
                Me.sourceSchemaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureClass() As String
            Get
                Return Me.featureClassField
            End Get
            Set
                Me.featureClassField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property resolution() As System.Nullable(Of Decimal)
            Get
                Return Me.resolutionField
            End Get
            Set
                Me.resolutionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisPrimaryStem() As String
            Get
                Return Me.gnisPrimaryStemField
            End Get
            Set
                Me.gnisPrimaryStemField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisSecondaryDir() As String
            Get
                Return Me.gnisSecondaryDirField
            End Get
            Set
                Me.gnisSecondaryDirField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property primaryStateFips() As String
            Get
                Return Me.primaryStateFipsField
            End Get
            Set
                Me.primaryStateFipsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisCentroidGeom() As String
            Get
                Return Me.gnisCentroidGeomField
            End Get
            Set
                Me.gnisCentroidGeomField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property primaryCountyFips() As String
            Get
                Return Me.primaryCountyFipsField
            End Get
            Set
                Me.primaryCountyFipsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisPrimaryDir() As String
            Get
                Return Me.gnisPrimaryDirField
            End Get
            Set
                Me.gnisPrimaryDirField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property mbrGeom() As String
            Get
                Return Me.mbrGeomField
            End Get
            Set
                Me.mbrGeomField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property gnisSecondaryHydro() As String
            Get
                Return Me.gnisSecondaryHydroField
            End Get
            Set
                Me.gnisSecondaryHydroField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property featureId() As String
            Get
                Return Me.featureIdField
            End Get
            Set
                Me.featureIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property primaryCounty() As String
            Get
                Return Me.primaryCountyField
            End Get
            Set
                Me.primaryCountyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fcode() As System.Nullable(Of Decimal)
            Get
                Return Me.fcodeField
            End Get
            Set
                Me.fcodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ftype() As String
            Get
                Return Me.ftypeField
            End Get
            Set
                Me.ftypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property subbasin() As String
            Get
                Return Me.subbasinField
            End Get
            Set
                Me.subbasinField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property primaryState() As String
            Get
                Return Me.primaryStateField
            End Get
            Set
                Me.primaryStateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sourceTable() As String
            Get
                Return Me.sourceTableField
            End Get
            Set
                Me.sourceTableField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NamesrvOutputUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NamesrvOutputBase
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_NamesrvOutputUser
        Inherits waters_waters_NamesrvOutputBase
        
        ''' <summary>
        ''' Each entry is one name search record. The output object has no status or count field of
        ''' its own, so the results array is all it carries.
        ''' </summary>
        Private resultsField() As waters_waters_NamesrvResultsUser
        
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("array")>  _
        Public Property results() As waters_waters_NamesrvResultsUser()
            Get
                ' A nil wrapper gives Nothing and an empty wrapper gives a zero-length array.
                ' Callers should treat both as "no results".
                Return Me.resultsField
            End Get
            Set
                ' The assigned array is kept as is. Setting Nothing serializes as a nil results
                ' element rather than omitting it.
                Me.resultsField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceEvtResultsUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Partial Public Class waters_waters_IdentifyServiceEvtResultsBase
    End Class
    
End Namespace
