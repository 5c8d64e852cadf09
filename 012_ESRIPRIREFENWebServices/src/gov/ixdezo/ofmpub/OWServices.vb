' Wraps a SOAP endpoint, read from application settings at construction, as a set of .NET calls
' sent over HTTP as RPC-style literal messages. For each remote operation, a blocking method packs
' its arguments by position into an object array, passes them with the operation's name to the
' base Invoke, and casts the single returned element to the result type. The Async overloads send
' the same array through InvokeAsync with a lazily cached callback, which later raises the
' matching Completed event. The Url and UseDefaultCredentials shadows share one flag that decides
' whether leaving a high-port localhost address turns default credentials off.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.ofmpub

    ''' <summary>
    ''' This is the SOAP client for the OWServices binding. Each operation has four members: a
    ''' blocking call, two Async overloads (with and without a caller state object), and a private
    ''' callback that raises the matching Completed event. The variants whose names end in Simple,
    ''' Simpl or SrvSimple take every argument as a String, including values the typed variants send
    ''' as Decimal, Date or arrays. XmlInclude makes each listed type known to the serializer even
    ''' where no method signature names it, so the list has to stay in step with the message types.
    ''' DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="OWServices", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecstopOptionsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecstartOptionsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecoutputOptionsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjinputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecflowlineinfoBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRectraversalSummaryBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnReceventEncounteredBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecentityEncounteredBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjoutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_TotalWatersServiceResultsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_TotalWatersServiceOutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_WatersGmlFlowlineBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdPointIndexingOutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnRecflowlineTraversedBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_UpdnObjnavigationoutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NamesrvResultsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NamesrvOutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceEvtResultsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceNhdResultsBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_IdentifyServiceOutputBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingMetadataBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingLineBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingPointBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingEvt2metaBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingAreaBase)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingOutputBase))>  _
    Public Class OWServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' There is one cached completion callback per operation. Each stays Nothing until the
        ''' first Async call for its operation creates it, and is then reused for every later call.
        ''' </summary>
        Private eventIndexingServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Holds the delegate to OneventIndexingServiceSimpleOperationCompleted. Both
        ''' eventIndexingServiceSimpleAsync overloads reach the code that fills it, because the
        ''' shorter one forwards to the longer one with a Nothing state.
        ''' </summary>
        Private eventIndexingServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for identifyService completions. It is filled only inside the
        ''' identifyServiceAsync overload that takes userState, and the other overload always passes
        ''' through that one.
        ''' </summary>
        Private identifyServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for identifyServiceSimple. It is kept apart from
        ''' identifyServiceOperationCompleted so that string-form calls raise
        ''' identifyServiceSimpleCompleted and never the typed event.
        ''' </summary>
        Private identifyServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for nameService completions. It is Nothing until the first
        ''' nameServiceAsync call and bound to OnnameServiceOperationCompleted after that.
        ''' </summary>
        Private nameServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for the all-string nameServiceSimple operation. It routes completions to
        ''' OnnameServiceSimpleOperationCompleted.
        ''' </summary>
        Private nameServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for navigationService. Its result type differs from the
        ''' upstream/downstream operations, so its completions need their own handler and event.
        ''' </summary>
        Private navigationServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for navigationServiceSimple, set on the first
        ''' navigationServiceSimpleAsync call and reused for every later one.
        ''' </summary>
        Private navigationServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for pointIndexingService, bound to
        ''' OnpointIndexingServiceOperationCompleted on first use.
        ''' </summary>
        Private pointIndexingServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for pointIndexingServiceSimple. It is separate from the typed field so
        ''' the two forms raise different events.
        ''' </summary>
        Private pointIndexingServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for totalWatersGeomService. Among the total-waters operations, only this
        ''' one has no string-only variant here, so it has no Simple partner field.
        ''' </summary>
        Private totalWatersGeomServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for totalWatersServiceBb, filled the first time
        ''' totalWatersServiceBbAsync runs with or without a state object.
        ''' </summary>
        Private totalWatersServiceBbOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for totalWatersServiceBbSimple. It routes to
        ''' OntotalWatersServiceBbSimpleOperationCompleted.
        ''' </summary>
        Private totalWatersServiceBbSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for totalWatersServiceShf, bound on the first call to its Async
        ''' overloads.
        ''' </summary>
        Private totalWatersServiceShfOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for the operation spelled totalWatersServiceShfSimpl. The field name
        ''' follows that spelling, so searches for "ShfSimple" will not find it.
        ''' </summary>
        Private totalWatersServiceShfSimplOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for the positional upstreamDownstreamService operation.
        ''' </summary>
        Private upstreamDownstreamServiceOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for upstreamDownstreamSrvSimple, whose name is shortened to Srv rather
        ''' than following the Service naming of its typed partner.
        ''' </summary>
        Private upstreamDownstreamSrvSimpleOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Cached delegate for the upstreamdownstream operation, which takes one structured input.
        ''' It is a different field from upstreamDownstreamServiceOperationCompleted despite the
        ''' similar name.
        ''' </summary>
        Private upstreamdownstreamOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' This is True once a caller has assigned UseDefaultCredentials, or when the constructor
        ''' saw a non-local address. While it is False, the Url setter may switch default
        ''' credentials off on its own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <summary>
        ''' The order of steps is required: the base constructor first, then Url, then the
        ''' credential decision. The test reads Me.Url, so it must follow the assignment, and the
        ''' flag write must follow UseDefaultCredentials because that setter sets the flag True.
        ''' Example: with a localhost endpoint on port 8080, UseDefaultCredentials ends True and the
        ''' flag False. With an endpoint on any other host, or on localhost port 80, the base
        ''' default stays and the flag ends True.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs before anything else, so when the Url setter below reads
            ' MyBase.Url it sees whatever the base class set. If that value is Nothing or not a
            ' high-port localhost address, the setter's first test fails and it only stores the
            ' new address.
            MyBase.New
            ' The endpoint comes from the project's My.Settings, so it can be changed in the
            ' application's configuration without editing this class. The assignment goes through
            ' the shadowing Url setter below.
            Me.Url = My.MySettings.Default.ESRI_PRIREFEN_WebServices_gov_ixdezo_iaspub_OWServices
            ' Only a localhost endpoint on port 1024 or above gets the process's default
            ' credentials here. Every other endpoint keeps the base class's default.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing property, which marks the setting as explicit.
                ' The next line must come after it to clear that mark, because this value was
                ' picked from the address and not by a caller.
                Me.UseDefaultCredentials = true
                ' Leaving the flag False lets a later Url change to a non-local address switch
                ' these default credentials off again.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other address the flag is set True even though no caller assigned
                ' credentials. From then on, Url changes never alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        ''' <summary>
        ''' Shadows hides the base member without overriding it. Code that holds this object as
        ''' SoapHttpClientProtocol sets the base Url directly and skips the credential check in this
        ''' setter.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reads the base value, so this getter and a read through a SoapHttpClientProtocol
                ' reference always agree. Only writes differ between the two paths.
                Return MyBase.Url
            End Get
            Set
                ' The test reads MyBase.Url before the new value is stored, so it compares the old
                ' address with the new one. Default credentials are switched off only when moving
                ' from a localhost address on port 1024 or above to any other address. It happens
                ' only if no caller has assigned UseDefaultCredentials; a value the caller chose
                ' is kept across address changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property rather than the shadowing one, so the
                    ' automatic change is not recorded as a caller's choice and the explicit flag
                    ' stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored last. Storing it before the check above would make the
                ' check compare the new address with itself, and the credential reset could never
                ' happen.
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' The same Shadows rule applies as for Url: assignments made through a base-class
        ''' reference bypass the explicit flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Returns the base value. The Url setter may have changed that value without going
                ' through this property's setter.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The base value is what the request code uses, so writing it here keeps requests
                ' in step with this getter. Example: assigning False on a localhost client still
                ' sets the flag True, so a later move to a remote host leaves credentials False as
                ' the caller chose, not through the setter's reset.
                MyBase.UseDefaultCredentials = value
                ' Any assignment, True or False, counts as the caller's choice. After it, address
                ' changes no longer touch credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        ''' <summary>
        ''' Raised when eventIndexingServiceAsync finishes. As with every Completed event in this
        ''' class, the base class posts the handler to the SynchronizationContext that was current
        ''' when the call started, so it runs on a form's UI thread when the call began there.
        ''' </summary>
        Public Event eventIndexingServiceCompleted As eventIndexingServiceCompletedEventHandler

        ''' <summary>
        ''' Raised by OneventIndexingServiceSimpleOperationCompleted with an
        ''' eventIndexingServiceSimpleCompletedEventArgs built from the base completion data.
        ''' </summary>
        Public Event eventIndexingServiceSimpleCompleted As eventIndexingServiceSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised once for each identifyServiceAsync call that finishes, fails or is cancelled,
        ''' provided a handler is attached when completion runs.
        ''' </summary>
        Public Event identifyServiceCompleted As identifyServiceCompletedEventHandler

        ''' <summary>
        ''' Raised for identifyServiceSimpleAsync completions only. Typed identifyService calls use
        ''' identifyServiceCompleted instead.
        ''' </summary>
        Public Event identifyServiceSimpleCompleted As identifyServiceSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised by OnnameServiceOperationCompleted. A handler attached after a call has completed
        ''' gets nothing for that call.
        ''' </summary>
        Public Event nameServiceCompleted As nameServiceCompletedEventHandler

        ''' <summary>
        ''' Raised by OnnameServiceSimpleOperationCompleted with a
        ''' nameServiceSimpleCompletedEventArgs.
        ''' </summary>
        Public Event nameServiceSimpleCompleted As nameServiceSimpleCompletedEventHandler

        ''' <summary>
        ''' Carries navigationService outcomes. Its result type is not the one used by the
        ''' upstreamDownstream events.
        ''' </summary>
        Public Event navigationServiceCompleted As navigationServiceCompletedEventHandler

        ''' <summary>
        ''' Carries navigationServiceSimple outcomes through
        ''' navigationServiceSimpleCompletedEventArgs.
        ''' </summary>
        Public Event navigationServiceSimpleCompleted As navigationServiceSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised for each completed pointIndexingServiceAsync call, failed or cancelled calls
        ''' included.
        ''' </summary>
        Public Event pointIndexingServiceCompleted As pointIndexingServiceCompletedEventHandler

        ''' <summary>
        ''' Raised for each completed pointIndexingServiceSimpleAsync call.
        ''' </summary>
        Public Event pointIndexingServiceSimpleCompleted As pointIndexingServiceSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised by OntotalWatersGeomServiceOperationCompleted. It is the only geometry-based
        ''' total-waters event.
        ''' </summary>
        Public Event totalWatersGeomServiceCompleted As totalWatersGeomServiceCompletedEventHandler

        ''' <summary>
        ''' Raised when a totalWatersServiceBbAsync call completes.
        ''' </summary>
        Public Event totalWatersServiceBbCompleted As totalWatersServiceBbCompletedEventHandler

        ''' <summary>
        ''' Raised when a totalWatersServiceBbSimpleAsync call completes. The Bb and BbSimple calls
        ''' report on separate events even though their result types match.
        ''' </summary>
        Public Event totalWatersServiceBbSimpleCompleted As totalWatersServiceBbSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised when a totalWatersServiceShfAsync call completes.
        ''' </summary>
        Public Event totalWatersServiceShfCompleted As totalWatersServiceShfCompletedEventHandler

        ''' <summary>
        ''' Raised when a totalWatersServiceShfSimplAsync call completes. The event name keeps the
        ''' Simpl spelling.
        ''' </summary>
        Public Event totalWatersServiceShfSimplCompleted As totalWatersServiceShfSimplCompletedEventHandler

        ''' <summary>
        ''' Raised for the positional upstreamDownstreamService calls.
        ''' </summary>
        Public Event upstreamDownstreamServiceCompleted As upstreamDownstreamServiceCompletedEventHandler

        ''' <summary>
        ''' Raised for upstreamDownstreamSrvSimple calls.
        ''' </summary>
        Public Event upstreamDownstreamSrvSimpleCompleted As upstreamDownstreamSrvSimpleCompletedEventHandler

        ''' <summary>
        ''' Raised for the structured-input upstreamdownstream calls. Its name differs from
        ''' upstreamDownstreamServiceCompleted by more than letter case, so VB treats them as
        ''' separate events.
        ''' </summary>
        Public Event upstreamdownstreamCompleted As upstreamdownstreamCompletedEventHandler

        ''' <summary>
        ''' Invoke looks up this method's SOAP metadata by the name string and matches the object
        ''' array to the parameters by position. The string must equal the method name, and the 31
        ''' values must follow the parameter list exactly. Decimal, Integer and Date parameters
        ''' cannot be left unset: Nothing becomes 0 or the minimum Date. Each array element is
        ''' written as an item named "array" in the types namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/eventIndexingService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function eventIndexingService(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pFcodeAllow() As System.Nullable(Of Decimal), <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pFcodeDeny() As System.Nullable(Of Decimal), ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pTraverseFcodeAllow() As System.Nullable(Of Decimal), <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pTraverseFcodeDeny() As System.Nullable(Of Decimal), ByVal pTolerance As Decimal) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NhdIndexingOutputUser
            ' Blocks the calling thread until the response is read or the base Timeout passes. A
            ' SOAP fault from the service is thrown here as SoapException, and a transport failure
            ' as WebException. The array holds 31 entries, indexes 0 to 30. The four Fcode arrays
            ' sit at indexes 22, 23, 28 and 29, and the three Date values at 2, 5, 13 and 14 hold
            ' the minimum Date when Nothing was passed.
            Dim results() As Object = Me.Invoke("eventIndexingService", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance})
            ' The response's "return" element is the only result and sits at index 0. A result of
            ' any other type makes CType throw InvalidCastException.
            Return CType(results(0),waters_waters_NhdIndexingOutputUser)
        End Function

        ''' <summary>
        ''' This overload passes Nothing as the state object. Use the next overload with a distinct
        ''' object when calls may overlap or when one call must be cancelled by itself, because the
        ''' base class tracks pending calls by that object.
        ''' </summary>
        Public Overloads Sub eventIndexingServiceAsync(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow() As System.Nullable(Of Decimal), ByVal pFcodeDeny() As System.Nullable(Of Decimal), ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, ByVal pTraverseFcodeAllow() As System.Nullable(Of Decimal), ByVal pTraverseFcodeDeny() As System.Nullable(Of Decimal), ByVal pTolerance As Decimal)
            ' Because Nothing is the state, CancelAsync(Nothing) is the only way to target a call
            ' started here. The handler sees UserState Nothing, so two such calls in flight cannot
            ' be told apart.
            Me.eventIndexingServiceAsync(pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance, Nothing)
        End Sub

        ''' <summary>
        ''' This overload has no XmlArrayItem attributes of its own. InvokeAsync finds the metadata
        ''' through the name "eventIndexingService", so the attributes on the blocking method govern
        ''' serialization here too.
        ''' </summary>
        Public Overloads Sub eventIndexingServiceAsync(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow() As System.Nullable(Of Decimal), ByVal pFcodeDeny() As System.Nullable(Of Decimal), ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, ByVal pTraverseFcodeAllow() As System.Nullable(Of Decimal), ByVal pTraverseFcodeDeny() As System.Nullable(Of Decimal), ByVal pTolerance As Decimal, ByVal userState As Object)
            ' The callback is created once and then reused. All concurrent calls share it and are
            ' told apart by their userState.
            If (Me.eventIndexingServiceOperationCompleted Is Nothing) Then
                ' AddressOf binds the delegate to this instance, so a completion always raises the
                ' event on the client object that started the call.
                Me.eventIndexingServiceOperationCompleted = AddressOf Me.OneventIndexingServiceOperationCompleted
            End If
            ' Returns at once. The exchange runs in the background, and its outcome, including any
            ' fault, reaches OneventIndexingServiceOperationCompleted through
            ' InvokeCompletedEventArgs rather than being thrown to this caller. The 31 values must
            ' keep the blocking call's order, because both use the same metadata.
            Me.InvokeAsync("eventIndexingService", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance}, Me.eventIndexingServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' The base class calls this when a call finishes, fails or is cancelled. The check reads
        ''' the backing field VB declares for the event, so no event args are built when nobody has
        ''' subscribed.
        ''' </summary>
        Private Sub OneventIndexingServiceOperationCompleted(ByVal arg As Object)
            ' Subscribers are checked when the call completes, not when it starts, so a handler
            ' attached in between still receives this result.
            If (Not (Me.eventIndexingServiceCompletedEvent) Is Nothing) Then
                ' The base class hands its callback an InvokeCompletedEventArgs; the cast fails
                ' for any other argument.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on exactly as the base class
                ' reported them. UserState is the object given to the Async overload, or Nothing.
                RaiseEvent eventIndexingServiceCompleted(Me, New eventIndexingServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Every one of the 31 arguments is sent as text in the same positions as the typed
        ''' version, so Nothing can be passed even where the typed version needs a Decimal or Date.
        ''' The list parameters are single strings here, not arrays.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/eventIndexingServiceSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function eventIndexingServiceSimple(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NhdIndexingOutputUser
            ' Sends the 31 strings under the Simple operation name, in the typed method's order. A
            ' Nothing stays Nothing instead of turning into 0 or the minimum Date. No text is
            ' parsed or checked here, so a malformed number reaches the service exactly as
            ' written.
            Dim results() As Object = Me.Invoke("eventIndexingServiceSimple", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance})
            ' Both eventIndexing forms return waters_waters_NhdIndexingOutputUser, so
            ' result-handling code can serve either call.
            Return CType(results(0),waters_waters_NhdIndexingOutputUser)
        End Function

        ''' <summary>
        ''' String counterpart of the first eventIndexingServiceAsync overload. It starts the call
        ''' without a state object.
        ''' </summary>
        Public Overloads Sub eventIndexingServiceSimpleAsync(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String)
            ' Forwards with Nothing as the 32nd argument, leaving all setup to the longer
            ' overload.
            Me.eventIndexingServiceSimpleAsync(pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance, Nothing)
        End Sub

        ''' <summary>
        ''' The name string selects the eventIndexingServiceSimple metadata, so the arguments are
        ''' serialized as the 31 strings of the blocking Simple method.
        ''' </summary>
        Public Overloads Sub eventIndexingServiceSimpleAsync(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String, ByVal userState As Object)
            ' A separate field from eventIndexingServiceOperationCompleted, so typed and Simple
            ' completions go to different events.
            If (Me.eventIndexingServiceSimpleOperationCompleted Is Nothing) Then
                ' Points at the Simple handler. Wiring it to the typed handler would raise
                ' eventIndexingServiceCompleted for Simple calls.
                Me.eventIndexingServiceSimpleOperationCompleted = AddressOf Me.OneventIndexingServiceSimpleOperationCompleted
            End If
            ' The name string, not the argument types, picks which method's metadata serializes
            ' the array, so it must stay "eventIndexingServiceSimple" for these 31 strings.
            Me.InvokeAsync("eventIndexingServiceSimple", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance}, Me.eventIndexingServiceSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs for every finished, failed or cancelled Simple call. Apart from the base class, it
        ''' shares nothing with the typed handler.
        ''' </summary>
        Private Sub OneventIndexingServiceSimpleOperationCompleted(ByVal arg As Object)
            ' With no subscriber the completion data is dropped. The Async methods return nothing,
            ' so the caller has no other way to read the result.
            If (Not (Me.eventIndexingServiceSimpleCompletedEvent) Is Nothing) Then
                ' Same cast as in the typed handler. The base class supplies this argument type
                ' for both.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is the whole object array from the base class, and the service result
                ' sits at index 0, as in the blocking method.
                RaiseEvent eventIndexingServiceSimpleCompleted(Me, New eventIndexingServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes four values in this order: reach type, reach code, measure, and the programs
        ''' array. pReachMeasure is a Decimal and cannot be left unset, because Nothing sends 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/identifyService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function identifyService(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPrograms() As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_IdentifyServiceOutputUser
            ' Packs four values. pPrograms is one entry at index 3, and its items are written
            ' according to the XmlArrayItem attribute on the parameter. Example: a programs array
            ' of two strings becomes two "array" item elements inside the pPrograms element.
            Dim results() As Object = Me.Invoke("identifyService", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms})
            ' Casts to waters_waters_IdentifyServiceOutputUser, the same type
            ' identifyServiceSimple returns.
            Return CType(results(0),waters_waters_IdentifyServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts identifyService with no state object. A second call made this way while the first
        ''' is still pending also carries Nothing.
        ''' </summary>
        Public Overloads Sub identifyServiceAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, ByVal pPrograms() As String)
            ' Supplies Nothing for userState and leaves the rest to the five-argument overload.
            Me.identifyServiceAsync(pReachType, pReachcode, pReachMeasure, pPrograms, Nothing)
        End Sub

        ''' <summary>
        ''' The array is serialized with the item settings of the blocking identifyService method,
        ''' which InvokeAsync finds by name.
        ''' </summary>
        Public Overloads Sub identifyServiceAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, ByVal pPrograms() As String, ByVal userState As Object)
            ' Tests only this operation's field. Each operation keeps its own cached delegate.
            If (Me.identifyServiceOperationCompleted Is Nothing) Then
                ' Binds to OnidentifyServiceOperationCompleted, the handler that builds
                ' identifyServiceCompletedEventArgs.
                Me.identifyServiceOperationCompleted = AddressOf Me.OnidentifyServiceOperationCompleted
            End If
            ' The four values go in the blocking method's order, with pReachMeasure boxed as a
            ' Decimal at index 2.
            Me.InvokeAsync("identifyService", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms}, Me.identifyServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Invoked by the base class once per identifyServiceAsync call, whatever the outcome.
        ''' </summary>
        Private Sub OnidentifyServiceOperationCompleted(ByVal arg As Object)
            ' Skips building event args when no handler is attached.
            If (Not (Me.identifyServiceCompletedEvent) Is Nothing) Then
                ' The base class passes InvokeCompletedEventArgs, so this cast matches what it
                ' sends.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the four base-class values unchanged, so a failed call reaches
                ' subscribers with Error set and the result empty.
                RaiseEvent identifyServiceCompleted(Me, New identifyServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' This is the string form of identifyService. The measure and the programs list each
        ''' travel as a single string, so either may be Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/identifyServiceSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function identifyServiceSimple(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_IdentifyServiceOutputUser
            ' The same four positions as identifyService, but index 2 now holds the measure as
            ' text and index 3 the programs as one string. The string is sent as given and is not
            ' split into items here.
            Dim results() As Object = Me.Invoke("identifyServiceSimple", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms})
            ' Shares its result type with identifyService.
            Return CType(results(0),waters_waters_IdentifyServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts identifyServiceSimple without a state object.
        ''' </summary>
        Public Overloads Sub identifyServiceSimpleAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String)
            ' Adds Nothing as the state and defers to the overload below.
            Me.identifyServiceSimpleAsync(pReachType, pReachcode, pReachMeasure, pPrograms, Nothing)
        End Sub

        Public Overloads Sub identifyServiceSimpleAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String, ByVal userState As Object)
            ' A separate field from identifyServiceOperationCompleted, so this call's completion
            ' raises the Simple event.
            If (Me.identifyServiceSimpleOperationCompleted Is Nothing) Then
                ' Binds to OnidentifyServiceSimpleOperationCompleted.
                Me.identifyServiceSimpleOperationCompleted = AddressOf Me.OnidentifyServiceSimpleOperationCompleted
            End If
            ' The name "identifyServiceSimple" selects the all-string metadata for these four
            ' values.
            Me.InvokeAsync("identifyServiceSimple", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms}, Me.identifyServiceSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs when an identifyServiceSimpleAsync call completes, fails or is cancelled.
        ''' </summary>
        Private Sub OnidentifyServiceSimpleOperationCompleted(ByVal arg As Object)
            ' The event is checked at completion time, not at the start of the call.
            If (Not (Me.identifyServiceSimpleCompletedEvent) Is Nothing) Then
                ' Reads the base-class completion data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes Results, Error, Cancelled and UserState to subscribers unchanged.
                RaiseEvent identifyServiceSimpleCompleted(Me, New identifyServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The 21 values must keep this exact order. pQueryLimit, pJwthreshold and pResolution are
        ''' Decimals, so passing Nothing sends 0 for them. The six array parameters are each written
        ''' with "array" item elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/nameService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function nameService(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pSourceTable() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pState() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pCountyFips5() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pSubbasin() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pGnisClass() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pFtype() As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NamesrvOutputUser
            ' Packs 21 values. The six arrays sit at indexes 13 to 18, the three Decimals at 10 to
            ' 12, and the two break flags at 19 and 20. Example: passing Nothing for pQueryLimit
            ' puts a boxed 0 at index 10, and the service receives that 0 as the limit.
            Dim results() As Object = Me.Invoke("nameService", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode})
            ' Casts to waters_waters_NamesrvOutputUser, which nameServiceSimple also returns.
            Return CType(results(0),waters_waters_NamesrvOutputUser)
        End Function

        ''' <summary>
        ''' Starts nameService without a state object.
        ''' </summary>
        Public Overloads Sub nameServiceAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, ByVal pSourceTable() As String, ByVal pState() As String, ByVal pCountyFips5() As String, ByVal pSubbasin() As String, ByVal pGnisClass() As String, ByVal pFtype() As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String)
            ' Forwards all 21 values and a Nothing state.
            Me.nameServiceAsync(pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode, Nothing)
        End Sub

        ''' <summary>
        ''' Serialization follows the blocking nameService method, selected by the name string,
        ''' including its array item settings.
        ''' </summary>
        Public Overloads Sub nameServiceAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, ByVal pSourceTable() As String, ByVal pState() As String, ByVal pCountyFips5() As String, ByVal pSubbasin() As String, ByVal pGnisClass() As String, ByVal pFtype() As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String, ByVal userState As Object)
            ' Only the first nameServiceAsync call creates the delegate.
            If (Me.nameServiceOperationCompleted Is Nothing) Then
                ' Binds to OnnameServiceOperationCompleted on this instance.
                Me.nameServiceOperationCompleted = AddressOf Me.OnnameServiceOperationCompleted
            End If
            ' The array order must match nameService exactly. For example, swapping pState and
            ' pSubbasin would send each list under the other's name.
            Me.InvokeAsync("nameService", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode}, Me.nameServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Receives the base-class completion data for nameService calls.
        ''' </summary>
        Private Sub OnnameServiceOperationCompleted(ByVal arg As Object)
            ' Without a subscriber nothing is raised and the result is discarded.
            If (Not (Me.nameServiceCompletedEvent) Is Nothing) Then
                ' Same cast as in every handler here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base-class values in nameServiceCompletedEventArgs.
                RaiseEvent nameServiceCompleted(Me, New nameServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The same 21 positions as nameService, all as strings. The six list parameters are single
        ''' strings here, and the three numeric ones may be Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/nameServiceSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function nameServiceSimple(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NamesrvOutputUser
            ' Sends the 21 values as strings under "nameServiceSimple". The six list positions, 13
            ' to 18, each carry one string instead of an array, and no splitting happens on the
            ' client.
            Dim results() As Object = Me.Invoke("nameServiceSimple", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode})
            ' Returns the same type as nameService.
            Return CType(results(0),waters_waters_NamesrvOutputUser)
        End Function

        ''' <summary>
        ''' Starts nameServiceSimple with no state object.
        ''' </summary>
        Public Overloads Sub nameServiceSimpleAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String)
            ' Adds Nothing as the 22nd argument.
            Me.nameServiceSimpleAsync(pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode, Nothing)
        End Sub

        Public Overloads Sub nameServiceSimpleAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String, ByVal userState As Object)
            ' Independent of nameServiceOperationCompleted, so typed and Simple completions stay
            ' on separate events.
            If (Me.nameServiceSimpleOperationCompleted Is Nothing) Then
                ' Binds to OnnameServiceSimpleOperationCompleted.
                Me.nameServiceSimpleOperationCompleted = AddressOf Me.OnnameServiceSimpleOperationCompleted
            End If
            ' The name string selects the all-string metadata for these 21 values.
            Me.InvokeAsync("nameServiceSimple", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode}, Me.nameServiceSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for nameServiceSimple completions.
        ''' </summary>
        Private Sub OnnameServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Checked at completion time.
            If (Not (Me.nameServiceSimpleCompletedEvent) Is Nothing) Then
                ' Takes the base-class argument type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds nameServiceSimpleCompletedEventArgs from the four base-class values.
                RaiseEvent nameServiceSimpleCompleted(Me, New nameServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The start and stop points are each given as a comid, a reach code and a measure,
        ''' followed by the distance and time limits. Every Decimal here defaults to 0 when Nothing
        ''' is passed, so an unused stop comid is sent as 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/navigationService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function navigationService(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_UpdnObjnavigationoutputUser
            ' Packs nine values with Decimals at indexes 1, 3, 4, 6, 7 and 8. Example: leaving out
            ' a stop point by passing Nothing for pStopComid puts a boxed 0 at index 4, and
            ' pStopReachcode at index 5 stays Nothing.
            Dim results() As Object = Me.Invoke("navigationService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime})
            ' Casts to waters_waters_UpdnObjnavigationoutputUser, a different type from the
            ' upstreamDownstream results.
            Return CType(results(0),waters_waters_UpdnObjnavigationoutputUser)
        End Function

        ''' <summary>
        ''' Starts navigationService without a state object.
        ''' </summary>
        Public Overloads Sub navigationServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal)
            ' Forwards the nine values with a Nothing state.
            Me.navigationServiceAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime, Nothing)
        End Sub

        Public Overloads Sub navigationServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal, ByVal userState As Object)
            ' Creates the navigationService delegate on first use.
            If (Me.navigationServiceOperationCompleted Is Nothing) Then
                ' Binds to OnnavigationServiceOperationCompleted.
                Me.navigationServiceOperationCompleted = AddressOf Me.OnnavigationServiceOperationCompleted
            End If
            ' The same nine values in the same order as the blocking call.
            Me.InvokeAsync("navigationService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime}, Me.navigationServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for navigationService completions.
        ''' </summary>
        Private Sub OnnavigationServiceOperationCompleted(ByVal arg As Object)
            ' Skips the work when nobody has subscribed.
            If (Not (Me.navigationServiceCompletedEvent) Is Nothing) Then
                ' Reads the base-class completion data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises navigationServiceCompleted with the base-class values unchanged.
                RaiseEvent navigationServiceCompleted(Me, New navigationServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The same nine positions as navigationService, all as strings, so any of them may be
        ''' Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/navigationServiceSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function navigationServiceSimple(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_UpdnObjnavigationoutputUser
            ' Sends the nine positions as strings. Unlike the typed form, a Nothing at index 4
            ' stays Nothing instead of becoming 0.
            Dim results() As Object = Me.Invoke("navigationServiceSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime})
            ' Returns the same type as navigationService.
            Return CType(results(0),waters_waters_UpdnObjnavigationoutputUser)
        End Function

        ''' <summary>
        ''' Starts navigationServiceSimple without a state object.
        ''' </summary>
        Public Overloads Sub navigationServiceSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String)
            ' Adds Nothing as the state.
            Me.navigationServiceSimpleAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime, Nothing)
        End Sub

        Public Overloads Sub navigationServiceSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String, ByVal userState As Object)
            ' Separate from navigationServiceOperationCompleted.
            If (Me.navigationServiceSimpleOperationCompleted Is Nothing) Then
                ' Binds to OnnavigationServiceSimpleOperationCompleted.
                Me.navigationServiceSimpleOperationCompleted = AddressOf Me.OnnavigationServiceSimpleOperationCompleted
            End If
            ' The name string selects the string-form metadata.
            Me.InvokeAsync("navigationServiceSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime}, Me.navigationServiceSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for navigationServiceSimple completions.
        ''' </summary>
        Private Sub OnnavigationServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Checked at completion.
            If (Not (Me.navigationServiceSimpleCompletedEvent) Is Nothing) Then
                ' Same cast as the other handlers.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the base-class values to navigationServiceSimpleCompleted.
                RaiseEvent navigationServiceSimpleCompleted(Me, New navigationServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes ten values. The input geometry is a string, paired with its SRID as a Decimal. The
        ''' two Fcode lists are arrays of Nullable(Of Decimal), so individual entries may be
        ''' Nothing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/pointIndexingService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function pointIndexingService(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPointIndexingFcodeAllow() As System.Nullable(Of Decimal), <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPointIndexingFcodeDeny() As System.Nullable(Of Decimal), ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NhdPointIndexingOutputUser
            ' Packs ten values. The two Fcode arrays sit at indexes 4 and 5, and the Decimals at
            ' 1, 2, 6, 7 and 9. Example: passing Nothing for pPointIndexingMaxDist sends 0 at
            ' index 6, not an absent value.
            Dim results() As Object = Me.Invoke("pointIndexingService", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance})
            ' Casts to waters_waters_NhdPointIndexingOutputUser, shared with
            ' pointIndexingServiceSimple.
            Return CType(results(0),waters_waters_NhdPointIndexingOutputUser)
        End Function

        ''' <summary>
        ''' Starts pointIndexingService without a state object.
        ''' </summary>
        Public Overloads Sub pointIndexingServiceAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow() As System.Nullable(Of Decimal), ByVal pPointIndexingFcodeDeny() As System.Nullable(Of Decimal), ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal)
            ' Forwards the ten values with a Nothing state.
            Me.pointIndexingServiceAsync(pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance, Nothing)
        End Sub

        ''' <summary>
        ''' Serialization follows the blocking pointIndexingService method, which InvokeAsync finds
        ''' by name.
        ''' </summary>
        Public Overloads Sub pointIndexingServiceAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow() As System.Nullable(Of Decimal), ByVal pPointIndexingFcodeDeny() As System.Nullable(Of Decimal), ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal, ByVal userState As Object)
            ' Creates the delegate once per client instance.
            If (Me.pointIndexingServiceOperationCompleted Is Nothing) Then
                ' Binds to OnpointIndexingServiceOperationCompleted.
                Me.pointIndexingServiceOperationCompleted = AddressOf Me.OnpointIndexingServiceOperationCompleted
            End If
            ' The same ten values in pointIndexingService's order.
            Me.InvokeAsync("pointIndexingService", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance}, Me.pointIndexingServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for pointIndexingService completions.
        ''' </summary>
        Private Sub OnpointIndexingServiceOperationCompleted(ByVal arg As Object)
            ' No subscriber means nothing is raised.
            If (Not (Me.pointIndexingServiceCompletedEvent) Is Nothing) Then
                ' Takes the base-class argument type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises pointIndexingServiceCompleted with the base-class values.
                RaiseEvent pointIndexingServiceCompleted(Me, New pointIndexingServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The same ten positions as pointIndexingService, with both Fcode lists passed as single
        ''' strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/pointIndexingServiceSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function pointIndexingServiceSimple(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_NhdPointIndexingOutputUser
            ' Sends ten strings. Indexes 4 and 5 hold the Fcode lists as single strings, which are
            ' passed on unsplit.
            Dim results() As Object = Me.Invoke("pointIndexingServiceSimple", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance})
            ' Returns the same type as the typed form.
            Return CType(results(0),waters_waters_NhdPointIndexingOutputUser)
        End Function

        ''' <summary>
        ''' Starts pointIndexingServiceSimple without a state object.
        ''' </summary>
        Public Overloads Sub pointIndexingServiceSimpleAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String)
            ' Adds Nothing as the state.
            Me.pointIndexingServiceSimpleAsync(pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance, Nothing)
        End Sub

        Public Overloads Sub pointIndexingServiceSimpleAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String, ByVal userState As Object)
            ' Separate from the typed pointIndexing field.
            If (Me.pointIndexingServiceSimpleOperationCompleted Is Nothing) Then
                ' Binds to OnpointIndexingServiceSimpleOperationCompleted.
                Me.pointIndexingServiceSimpleOperationCompleted = AddressOf Me.OnpointIndexingServiceSimpleOperationCompleted
            End If
            ' The name string selects the all-string metadata for these ten values.
            Me.InvokeAsync("pointIndexingServiceSimple", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance}, Me.pointIndexingServiceSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for pointIndexingServiceSimple completions.
        ''' </summary>
        Private Sub OnpointIndexingServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Checked when the call completes.
            If (Not (Me.pointIndexingServiceSimpleCompletedEvent) Is Nothing) Then
                ' Same cast as elsewhere.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the four base-class values on.
                RaiseEvent pointIndexingServiceSimpleCompleted(Me, New pointIndexingServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' This variant selects by an input geometry string and its SRID. The programs array comes
        ''' first, unlike pointIndexingService, where the geometry leads.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/totalWatersGeomService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function totalWatersGeomService(<System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPrograms() As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Packs eight values: programs at index 0, geometry at 1, its SRID as a Decimal at 2,
            ' then five option strings. Nothing for the SRID sends 0.
            Dim results() As Object = Me.Invoke("totalWatersGeomService", New Object() {pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Casts to waters_waters_TotalWatersServiceOutputUser, the result type of every
            ' total-waters operation here.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts totalWatersGeomService without a state object.
        ''' </summary>
        Public Overloads Sub totalWatersGeomServiceAsync(ByVal pPrograms() As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as the ninth argument.
            Me.totalWatersGeomServiceAsync(pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub

        Public Overloads Sub totalWatersGeomServiceAsync(ByVal pPrograms() As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Creates the delegate on the first call.
            If (Me.totalWatersGeomServiceOperationCompleted Is Nothing) Then
                ' Binds to OntotalWatersGeomServiceOperationCompleted.
                Me.totalWatersGeomServiceOperationCompleted = AddressOf Me.OntotalWatersGeomServiceOperationCompleted
            End If
            ' The same eight values in the blocking call's order, serialized with its array item
            ' settings.
            Me.InvokeAsync("totalWatersGeomService", New Object() {pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersGeomServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for totalWatersGeomService completions.
        ''' </summary>
        Private Sub OntotalWatersGeomServiceOperationCompleted(ByVal arg As Object)
            ' Checked at completion time.
            If (Not (Me.totalWatersGeomServiceCompletedEvent) Is Nothing) Then
                ' Reads the base-class completion data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersGeomServiceCompleted with those values unchanged.
                RaiseEvent totalWatersGeomServiceCompleted(Me, New totalWatersGeomServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The coordinates go in the order pLong1, pLat1, pLong2, pLat2, placed between the
        ''' programs array and the grouping options. All four are Decimals, so Nothing sends 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/totalWatersServiceBb", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function totalWatersServiceBb(<System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPrograms() As String, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Packs ten values: programs at 0, the four coordinates at 1 to 4, and the five
            ' options at 5 to 9. Swapping pLong1 and pLat1 would not fail here, because both are
            ' Decimals; the service would just receive the values in the other order.
            Dim results() As Object = Me.Invoke("totalWatersServiceBb", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Same result type as the other total-waters calls.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts totalWatersServiceBb without a state object.
        ''' </summary>
        Public Overloads Sub totalWatersServiceBbAsync(ByVal pPrograms() As String, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Adds Nothing as the state.
            Me.totalWatersServiceBbAsync(pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub

        Public Overloads Sub totalWatersServiceBbAsync(ByVal pPrograms() As String, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Creates this operation's delegate once.
            If (Me.totalWatersServiceBbOperationCompleted Is Nothing) Then
                ' Binds to OntotalWatersServiceBbOperationCompleted.
                Me.totalWatersServiceBbOperationCompleted = AddressOf Me.OntotalWatersServiceBbOperationCompleted
            End If
            ' The same ten values in the blocking call's order.
            Me.InvokeAsync("totalWatersServiceBb", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceBbOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for totalWatersServiceBb completions.
        ''' </summary>
        Private Sub OntotalWatersServiceBbOperationCompleted(ByVal arg As Object)
            ' Skips the work when no handler is attached.
            If (Not (Me.totalWatersServiceBbCompletedEvent) Is Nothing) Then
                ' Same cast as the other handlers.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceBbCompleted with the base-class values.
                RaiseEvent totalWatersServiceBbCompleted(Me, New totalWatersServiceBbCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The same ten positions as totalWatersServiceBb, all as strings. The programs list is a
        ''' single string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/totalWatersServiceBbSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function totalWatersServiceBbSimple(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Sends ten strings. The coordinates at indexes 1 to 4 are text here, so Nothing stays
            ' Nothing instead of becoming 0.
            Dim results() As Object = Me.Invoke("totalWatersServiceBbSimple", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Returns the shared total-waters result type.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts totalWatersServiceBbSimple without a state object.
        ''' </summary>
        Public Overloads Sub totalWatersServiceBbSimpleAsync(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with a Nothing state.
            Me.totalWatersServiceBbSimpleAsync(pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub

        Public Overloads Sub totalWatersServiceBbSimpleAsync(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Separate from totalWatersServiceBbOperationCompleted.
            If (Me.totalWatersServiceBbSimpleOperationCompleted Is Nothing) Then
                ' Binds to OntotalWatersServiceBbSimpleOperationCompleted.
                Me.totalWatersServiceBbSimpleOperationCompleted = AddressOf Me.OntotalWatersServiceBbSimpleOperationCompleted
            End If
            ' The name string selects the string-form metadata.
            Me.InvokeAsync("totalWatersServiceBbSimple", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceBbSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for totalWatersServiceBbSimple completions.
        ''' </summary>
        Private Sub OntotalWatersServiceBbSimpleOperationCompleted(ByVal arg As Object)
            ' Checked at completion.
            If (Not (Me.totalWatersServiceBbSimpleCompletedEvent) Is Nothing) Then
                ' Reads the base-class data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes it on to totalWatersServiceBbSimpleCompleted.
                RaiseEvent totalWatersServiceBbSimpleCompleted(Me, New totalWatersServiceBbSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes three arrays first (programs, states, hucs), then the same five option strings as
        ''' the other total-waters calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/totalWatersServiceShf", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function totalWatersServiceShf(<System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pPrograms() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pStates() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pHucs() As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Packs eight values: the three arrays at indexes 0 to 2, each written with its own
            ' "array" item elements, then the five option strings at 3 to 7.
            Dim results() As Object = Me.Invoke("totalWatersServiceShf", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Same result type as the other total-waters calls.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts totalWatersServiceShf without a state object.
        ''' </summary>
        Public Overloads Sub totalWatersServiceShfAsync(ByVal pPrograms() As String, ByVal pStates() As String, ByVal pHucs() As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Adds Nothing as the state.
            Me.totalWatersServiceShfAsync(pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub

        ''' <summary>
        ''' All three arrays use the item settings of the blocking totalWatersServiceShf method.
        ''' </summary>
        Public Overloads Sub totalWatersServiceShfAsync(ByVal pPrograms() As String, ByVal pStates() As String, ByVal pHucs() As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Creates the delegate on first use.
            If (Me.totalWatersServiceShfOperationCompleted Is Nothing) Then
                ' Binds to OntotalWatersServiceShfOperationCompleted.
                Me.totalWatersServiceShfOperationCompleted = AddressOf Me.OntotalWatersServiceShfOperationCompleted
            End If
            ' The same eight values in the blocking call's order.
            Me.InvokeAsync("totalWatersServiceShf", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceShfOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for totalWatersServiceShf completions.
        ''' </summary>
        Private Sub OntotalWatersServiceShfOperationCompleted(ByVal arg As Object)
            ' Checked at completion time.
            If (Not (Me.totalWatersServiceShfCompletedEvent) Is Nothing) Then
                ' Same cast as elsewhere.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceShfCompleted.
                RaiseEvent totalWatersServiceShfCompleted(Me, New totalWatersServiceShfCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The operation name ends in "Simpl", and the string passed to Invoke must match it
        ''' exactly. The three lists are single strings here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/totalWatersServiceShfSimpl", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function totalWatersServiceShfSimpl(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Sends eight strings. The three lists at indexes 0 to 2 are single strings, passed on
            ' unsplit.
            Dim results() As Object = Me.Invoke("totalWatersServiceShfSimpl", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Returns the shared total-waters result type.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function

        ''' <summary>
        ''' Starts totalWatersServiceShfSimpl without a state object.
        ''' </summary>
        Public Overloads Sub totalWatersServiceShfSimplAsync(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with a Nothing state.
            Me.totalWatersServiceShfSimplAsync(pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub

        Public Overloads Sub totalWatersServiceShfSimplAsync(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Separate from the typed Shf field.
            If (Me.totalWatersServiceShfSimplOperationCompleted Is Nothing) Then
                ' Binds to OntotalWatersServiceShfSimplOperationCompleted.
                Me.totalWatersServiceShfSimplOperationCompleted = AddressOf Me.OntotalWatersServiceShfSimplOperationCompleted
            End If
            ' The name string uses the Simpl spelling, which must match the blocking method.
            Me.InvokeAsync("totalWatersServiceShfSimpl", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceShfSimplOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for totalWatersServiceShfSimpl completions.
        ''' </summary>
        Private Sub OntotalWatersServiceShfSimplOperationCompleted(ByVal arg As Object)
            ' Checked at completion.
            If (Not (Me.totalWatersServiceShfSimplCompletedEvent) Is Nothing) Then
                ' Reads the base-class data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceShfSimplCompleted.
                RaiseEvent totalWatersServiceShfSimplCompleted(Me, New totalWatersServiceShfSimplCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes 18 values. The start and stop points each carry a comid, a reach code, a measure,
        ''' a source feature id and a source program. The limits, option flags and two list arrays
        ''' follow. The comid, measure, distance and time values are Decimals and send 0 when
        ''' Nothing is passed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/upstreamDownstreamService", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function upstreamDownstreamService(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pEventList() As String, <System.Xml.Serialization.XmlArrayItemAttribute("array", [Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")> ByVal pNearestEntityList() As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' Packs 18 values. The Decimals sit at indexes 1, 3, 6, 8, 11 and 12, and the two
            ' arrays at 16 and 17. Example: passing Nothing for pStopDistancekm sends 0 at index
            ' 11 rather than leaving the limit out.
            Dim results() As Object = Me.Invoke("upstreamDownstreamService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList})
            ' Casts to waters_waters_UpdnObjoutputUser, which the SrvSimple and structured
            ' upstreamdownstream calls also return.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function

        ''' <summary>
        ''' Starts upstreamDownstreamService without a state object.
        ''' </summary>
        Public Overloads Sub upstreamDownstreamServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList() As String, ByVal pNearestEntityList() As String)
            ' Forwards the 18 values with Nothing as the state.
            Me.upstreamDownstreamServiceAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList, Nothing)
        End Sub

        Public Overloads Sub upstreamDownstreamServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList() As String, ByVal pNearestEntityList() As String, ByVal userState As Object)
            ' Creates the delegate on the first call.
            If (Me.upstreamDownstreamServiceOperationCompleted Is Nothing) Then
                ' Binds to OnupstreamDownstreamServiceOperationCompleted.
                Me.upstreamDownstreamServiceOperationCompleted = AddressOf Me.OnupstreamDownstreamServiceOperationCompleted
            End If
            ' The same 18 values in the blocking call's order.
            Me.InvokeAsync("upstreamDownstreamService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList}, Me.upstreamDownstreamServiceOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for upstreamDownstreamService completions.
        ''' </summary>
        Private Sub OnupstreamDownstreamServiceOperationCompleted(ByVal arg As Object)
            ' Skips the work with no subscriber.
            If (Not (Me.upstreamDownstreamServiceCompletedEvent) Is Nothing) Then
                ' Same cast as the other handlers.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises upstreamDownstreamServiceCompleted with the base-class values.
                RaiseEvent upstreamDownstreamServiceCompleted(Me, New upstreamDownstreamServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The operation name is "upstreamDownstreamSrvSimple", not
        ''' "upstreamDownstreamServiceSimple". The same 18 positions as upstreamDownstreamService
        ''' are used, all as strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/upstreamDownstreamSrvSimple", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function upstreamDownstreamSrvSimple(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' Sends 18 strings. The two lists at indexes 16 and 17 are single strings, and the six
            ' numeric positions may stay Nothing.
            Dim results() As Object = Me.Invoke("upstreamDownstreamSrvSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList})
            ' Returns the same type as upstreamDownstreamService.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function

        ''' <summary>
        ''' Starts upstreamDownstreamSrvSimple without a state object.
        ''' </summary>
        Public Overloads Sub upstreamDownstreamSrvSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String)
            ' Adds Nothing as the state.
            Me.upstreamDownstreamSrvSimpleAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList, Nothing)
        End Sub

        Public Overloads Sub upstreamDownstreamSrvSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String, ByVal userState As Object)
            ' Separate from upstreamDownstreamServiceOperationCompleted.
            If (Me.upstreamDownstreamSrvSimpleOperationCompleted Is Nothing) Then
                ' Binds to OnupstreamDownstreamSrvSimpleOperationCompleted.
                Me.upstreamDownstreamSrvSimpleOperationCompleted = AddressOf Me.OnupstreamDownstreamSrvSimpleOperationCompleted
            End If
            ' The name string must be the shortened "upstreamDownstreamSrvSimple".
            Me.InvokeAsync("upstreamDownstreamSrvSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList}, Me.upstreamDownstreamSrvSimpleOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for upstreamDownstreamSrvSimple completions.
        ''' </summary>
        Private Sub OnupstreamDownstreamSrvSimpleOperationCompleted(ByVal arg As Object)
            ' Checked at completion.
            If (Not (Me.upstreamDownstreamSrvSimpleCompletedEvent) Is Nothing) Then
                ' Reads the base-class data.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises upstreamDownstreamSrvSimpleCompleted.
                RaiseEvent upstreamDownstreamSrvSimpleCompleted(Me, New upstreamDownstreamSrvSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' This is the only operation whose request is a single structured object. The input's
        ''' field layout is fixed by waters_waters_UpdnObjinputUser, not by a parameter list.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/upstreamdownstream", RequestNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", ResponseNamespace:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function upstreamdownstream(ByVal pInput As waters_waters_UpdnObjinputUser) As <System.Xml.Serialization.XmlElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' The array has a single entry, so the service receives one structured part instead of
            ' the 18 positional values of upstreamDownstreamService.
            Dim results() As Object = Me.Invoke("upstreamdownstream", New Object() {pInput})
            ' Shares its result type with the two other upstream/downstream calls, so one result
            ' handler can serve all three.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function

        ''' <summary>
        ''' Starts upstreamdownstream without a state object.
        ''' </summary>
        Public Overloads Sub upstreamdownstreamAsync(ByVal pInput As waters_waters_UpdnObjinputUser)
            ' Forwards pInput with a Nothing state.
            Me.upstreamdownstreamAsync(pInput, Nothing)
        End Sub

        ''' <summary>
        ''' pInput is serialized when the request is built. Changing its fields after this call
        ''' returns and before completion may or may not affect what is sent.
        ''' </summary>
        Public Overloads Sub upstreamdownstreamAsync(ByVal pInput As waters_waters_UpdnObjinputUser, ByVal userState As Object)
            ' Creates this operation's delegate on first use.
            If (Me.upstreamdownstreamOperationCompleted Is Nothing) Then
                ' Binds to OnupstreamdownstreamOperationCompleted.
                Me.upstreamdownstreamOperationCompleted = AddressOf Me.OnupstreamdownstreamOperationCompleted
            End If
            ' Sends the one-element array under "upstreamdownstream".
            Me.InvokeAsync("upstreamdownstream", New Object() {pInput}, Me.upstreamdownstreamOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Handler for upstreamdownstream completions.
        ''' </summary>
        Private Sub OnupstreamdownstreamOperationCompleted(ByVal arg As Object)
            ' Checked at completion time.
            If (Not (Me.upstreamdownstreamCompletedEvent) Is Nothing) Then
                ' Same cast as elsewhere.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises upstreamdownstreamCompleted with the base-class values unchanged.
                RaiseEvent upstreamdownstreamCompleted(Me, New upstreamdownstreamCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Forwards to the base class, which matches the pending call by the userState given to the
        ''' Async overload. Calls started without a state object were given Nothing.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This member shadows rather than overrides, so a call through a
            ' SoapHttpClientProtocol reference reaches the base method directly. This body only
            ' forwards, so both paths behave the same.
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Decides by the address text alone: the host must be the literal name localhost and the
        ''' port 1024 or above. No name lookup happens, so a loopback IP address gives False.
        ''' Example: localhost on port 8080 gives True, while an http localhost address with no port
        ''' reports Port 80 and gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing gives False without building a Uri.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Both the constructor and the Url setter read this False as not local, so a
                ' missing address never turns default credentials on.
                Return false
            End If
            ' A string that System.Uri cannot parse as an absolute URI, such as a relative path,
            ' throws UriFormatException here. That exception then surfaces from the constructor or
            ' from the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Ports below 1024 are excluded, so localhost on port 80 or 443 is treated like a
            ' remote address. The host name match ignores case, so LOCALHOST also matches.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' This is the only True result. On it, the constructor turns default credentials
                ' on, and the setter may later turn them off.
                Return true
            End If
            ' Every other parsed address ends here, including a high port on another host.
            Return false
        End Function
    End Class

End Namespace
