' Calls a remote SOAP service that offers eighteen RPC-style operations. Each operation is exposed
' three ways: a blocking function, an ...Async overload without user state, and an ...Async
' overload with user state. The blocking function passes its arguments, in declared order, to the
' base Invoke and casts the first result. The async path lazily caches one SendOrPostCallback per
' operation; that callback's private handler wraps the base InvokeCompletedEventArgs in a typed
' args object and raises the matching Completed event. The constructor reads the endpoint from
' application settings, and the shadowed Url and UseDefaultCredentials properties share one flag
' that decides whether leaving a localhost endpoint switches default credentials back off. Option
' Strict Off permits implicit narrowing and late binding, although every conversion here goes
' through an explicit CType.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.iaspub
    
    ''' <summary>
    ''' The binding name and namespace, together with each method's RequestNamespace and
    ''' ResponseNamespace of OWServices, shape the SOAP envelopes, so they must stay in step with
    ''' what the service expects. Each SoapInclude names a type that the XmlSerializer must know in
    ''' order to read or write it as encoded SOAP. If a type that a response can carry, and that is
    ''' not reachable from the method signatures, is left out of this list, the serializer does not
    ''' recognise it. DebuggerStepThrough makes the debugger step over these members rather than
    ''' into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="OWServicesBinding", [Namespace]:="http://waters_waters/OWServices.wsdl"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NhdIndexingAreaUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_UpdnReceventEncounteredUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_WatersGmlFlowlineUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NhdIndexingPointUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NhdIndexingLineUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NhdIndexingEvt2metaUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NhdIndexingMetadataUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_IdentifyServiceNhdResultsUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_IdentifyServiceEvtResultsUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_UpdnRecflowlineTraversedUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_UpdnRecentityEncounteredUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_NamesrvResultsUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_TotalWatersServiceResultsUser)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(waters_waters_UpdnRecflowlineinfoUser))>  _
    Public Class OWServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one cached completion delegate per operation, eighteen in all. The matching
        ''' ...Async overload builds each one on its first call, and every later asynchronous call
        ''' of that operation on this instance reuses it. Each delegate points at the private
        ''' On...OperationCompleted handler of the same operation. InvokeAsync hands the delegate to
        ''' the base class, which calls it back with an InvokeCompletedEventArgs when the call ends.
        ''' </summary>
        Private upstreamDownstreamServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private navigationServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private nameServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Belongs to totalWatersServiceShfSimpl. The spelling Simpl recurs in the method, event
        ''' and handler names and in the operation string sent to the service, so all of them must
        ''' stay identical.
        ''' </summary>
        Private totalWatersServiceShfSimplOperationCompleted As System.Threading.SendOrPostCallback
        
        Private totalWatersServiceShfOperationCompleted As System.Threading.SendOrPostCallback
        
        Private pointIndexingServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private navigationServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Serves the single-argument upstreamdownstream operation, not upstreamDownstreamService.
        ''' VB ignores case in identifiers, so no two names in this class may differ only by letter
        ''' case.
        ''' </summary>
        Private upstreamdownstreamOperationCompleted As System.Threading.SendOrPostCallback
        
        Private nameServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private eventIndexingServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private totalWatersServiceBbSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private eventIndexingServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private pointIndexingServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private totalWatersServiceBbOperationCompleted As System.Threading.SendOrPostCallback
        
        Private upstreamDownstreamSrvSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private totalWatersGeomServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private identifyServiceSimpleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private identifyServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen credentials, or from the start when the constructor
        ''' found a non-localhost endpoint. It is False only while UseDefaultCredentials was turned
        ''' on automatically for a localhost endpoint. The Url setter reads it to decide whether
        ''' moving away from localhost should undo that automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' VB requires the base constructor call first, so the base protocol is initialised
            ' before Url and UseDefaultCredentials are touched below.
            MyBase.New
            ' The endpoint comes from an application settings entry, so changing that setting
            ' redirects every new instance. Assigning Me.Url goes through the shadowed setter. The
            ' flag still holds its Boolean default of False here, and the credential decision is
            ' made afresh in the next step.
            Me.Url = Global.ESRI.PRIREFEN.WebServices.My.MySettings.Default.ESRI_PRIREFEN_WebServices_gov_ixdezo_iaspub_OWServices
            ' A localhost endpoint on port 1024 or above, for example host localhost on port 8080,
            ' automatically gets the default credentials of the current security context.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed property, which marks the choice as
                ' explicit. The next line must therefore reset the flag to False; otherwise the
                ' Url setter would never undo this automatic choice when the endpoint later moves
                ' off localhost.
                Me.UseDefaultCredentials = true
                ' Order matters: this reset has to come after the assignment above, because that
                ' assignment set the flag to True.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other endpoint counts as explicit from the start, including localhost on a
                ' port below 1024 or a host written as a numeric address. UseDefaultCredentials is
                ' left as the base class set it, and later Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared with Shadows, not Overrides, so this logic runs only when the property is
        ''' reached through an OWServices reference. Code that holds the instance as a base protocol
        ''' type sets the base Url directly and skips the credential handling.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, its default
                ' credentials were switched on automatically rather than chosen, and the new URL
                ' is not local. Example: constructed on localhost port 8080, then given a remote
                ' host, the credentials are dropped; given localhost port 9090 instead, nothing
                ' changes. When the first two tests pass, the new value is parsed as a Uri, so a
                ' malformed value throws before anything is assigned.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes MyBase directly so the flag stays False. Going through
                    ' Me.UseDefaultCredentials would mark the choice as explicit and stop any
                    ' later automatic handling.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned only after the check, because the check must inspect the old value
                ' still held in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment, True or False, is recorded as an
        ''' explicit choice. After that, the Url setter leaves credentials alone whatever endpoint
        ''' is assigned. As with Url, this applies only through an OWServices reference.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Set after the base assignment. No member here resets the flag to False
                ' afterwards, so once a caller has chosen, the automatic localhost behaviour never
                ' returns on this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event upstreamDownstreamServiceCompleted As upstreamDownstreamServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event navigationServiceSimpleCompleted As navigationServiceSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event nameServiceSimpleCompleted As nameServiceSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event totalWatersServiceShfSimplCompleted As totalWatersServiceShfSimplCompletedEventHandler
        
        '''<remarks/>
        Public Event totalWatersServiceShfCompleted As totalWatersServiceShfCompletedEventHandler
        
        '''<remarks/>
        Public Event pointIndexingServiceCompleted As pointIndexingServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event navigationServiceCompleted As navigationServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event upstreamdownstreamCompleted As upstreamdownstreamCompletedEventHandler
        
        '''<remarks/>
        Public Event nameServiceCompleted As nameServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event eventIndexingServiceCompleted As eventIndexingServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event totalWatersServiceBbSimpleCompleted As totalWatersServiceBbSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event eventIndexingServiceSimpleCompleted As eventIndexingServiceSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event pointIndexingServiceSimpleCompleted As pointIndexingServiceSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event totalWatersServiceBbCompleted As totalWatersServiceBbCompletedEventHandler
        
        '''<remarks/>
        Public Event upstreamDownstreamSrvSimpleCompleted As upstreamDownstreamSrvSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event totalWatersGeomServiceCompleted As totalWatersGeomServiceCompletedEventHandler
        
        '''<remarks/>
        Public Event identifyServiceSimpleCompleted As identifyServiceSimpleCompletedEventHandler
        
        '''<remarks/>
        Public Event identifyServiceCompleted As identifyServiceCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function upstreamDownstreamService(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As waters_waters_OwStringVry, ByVal pNearestEntityList As waters_waters_OwStringVry) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' Blocks until the reply arrives or the base Timeout elapses. Invoke looks up this
            ' method's SOAP metadata by the name string, so the string must match the method name
            ' exactly. It serialises the array by position, so the eighteen values must keep the
            ' declared parameter order. The six Decimal arguments, such as pStartMeasure and
            ' pStopDistancekm, are value types and always carry a number. Only the String
            ' arguments and the two waters_waters_OwStringVry arguments can be Nothing.
            Dim results() As Object = Me.Invoke("upstreamDownstreamService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList})
            ' With no ByRef parameters, the reply holds only the return value, in slot 0. A SOAP
            ' fault surfaces as an exception from Invoke and never reaches this line. A reply of
            ' another type makes CType throw InvalidCastException, while a Nothing result is
            ' returned as Nothing.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub upstreamDownstreamServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As waters_waters_OwStringVry, ByVal pNearestEntityList As waters_waters_OwStringVry)
            ' Passes Nothing as userState, so completions of calls started this way cannot be told
            ' apart by UserState. Use the overload that takes userState when several calls may
            ' overlap.
            Me.upstreamDownstreamServiceAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub upstreamDownstreamServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As Decimal, ByVal pStopTimeOfTravel As Decimal, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As waters_waters_OwStringVry, ByVal pNearestEntityList As waters_waters_OwStringVry, ByVal userState As Object)
            ' The delegate is created once per instance, on the first asynchronous call of this
            ' operation, and is never cleared. Later calls reuse it instead of allocating a new
            ' one.
            If (Me.upstreamDownstreamServiceOperationCompleted Is Nothing) Then
                Me.upstreamDownstreamServiceOperationCompleted = AddressOf Me.OnupstreamDownstreamServiceOperationCompleted
            End If
            ' Returns at once while the request runs in the background. The base class later posts
            ' the cached callback, with this userState, through the synchronization context
            ' captured when the call started, so in a UI application the event fires on that UI
            ' thread. The argument array mirrors the blocking call's array slot for slot.
            Me.InvokeAsync("upstreamDownstreamService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList}, Me.upstreamDownstreamServiceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion argument as Object. Only this operation's delegate
        ''' points here, so the handler runs only for upstreamDownstreamService calls.
        ''' </summary>
        Private Sub OnupstreamDownstreamServiceOperationCompleted(ByVal arg As Object)
            ' Tests VB's implicit backing field of the event, which is Nothing while nobody has
            ' subscribed. With no subscriber, the reply, and any error it carries, is dropped
            ' without being read.
            If (Not (Me.upstreamDownstreamServiceCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs to the callback supplied to
                ' InvokeAsync, so this cast matches what arrives.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies Results, Error, Cancelled and UserState unchanged into the typed args.
                ' Handlers should check Error and Cancelled before reading the reply.
                RaiseEvent upstreamDownstreamServiceCompleted(Me, New upstreamDownstreamServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function navigationServiceSimple(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_UpdnObjnavigationoutputUser
            ' Unlike navigationService, all nine arguments are Strings. Callers can therefore send
            ' Nothing or free text for the start, stop and limit values instead of a Decimal, and
            ' no conversion or checking happens in this method.
            Dim results() As Object = Me.Invoke("navigationServiceSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime})
            ' Returns the same type as navigationService,
            ' waters_waters_UpdnObjnavigationoutputUser, so callers can switch between the two
            ' without changing how they read the reply.
            Return CType(results(0),waters_waters_UpdnObjnavigationoutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub navigationServiceSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String)
            ' Convenience overload: forwards every argument with Nothing as userState.
            Me.navigationServiceSimpleAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub navigationServiceSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pMaxDistance As String, ByVal pMaxTime As String, ByVal userState As Object)
            ' This field is separate from the one for navigationService, which keeps each
            ' completion routed to its own event even though the two operations return the same
            ' type.
            If (Me.navigationServiceSimpleOperationCompleted Is Nothing) Then
                Me.navigationServiceSimpleOperationCompleted = AddressOf Me.OnnavigationServiceSimpleOperationCompleted
            End If
            ' The operation name string selects both the service method and the client method
            ' whose metadata drives serialisation. "navigationServiceSimple" and
            ' "navigationService" must not be swapped: both take nine arguments, so a swap would
            ' not fail at compile time.
            Me.InvokeAsync("navigationServiceSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime}, Me.navigationServiceSimpleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises only navigationServiceSimpleCompleted, never navigationServiceCompleted, so
        ''' subscribers of one event do not see the other operation's replies.
        ''' </summary>
        Private Sub OnnavigationServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Skips building event args when no handler is attached. RaiseEvent would be a no-op
            ' in that case anyway.
            If (Not (Me.navigationServiceSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args carry UserState, which lets a handler match this completion to
                ' the call that started it when several are in flight.
                RaiseEvent navigationServiceSimpleCompleted(Me, New navigationServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function nameServiceSimple(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NamesrvOutputUser
            ' Sends twenty-one Strings. The filters pSourceTable through pFtype go as single
            ' Strings here, whereas nameService sends them as waters_waters_OwStringVry objects.
            ' pQueryLimit, pJwthreshold and pResolution are text here but Decimals there.
            Dim results() As Object = Me.Invoke("nameServiceSimple", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode})
            ' Returns waters_waters_NamesrvOutputUser, the same type nameService returns.
            Return CType(results(0),waters_waters_NamesrvOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub nameServiceSimpleAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String)
            ' Forwards all twenty-one arguments unchanged, adding Nothing as userState.
            Me.nameServiceSimpleAsync(pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub nameServiceSimpleAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As String, ByVal pJwthreshold As String, ByVal pResolution As String, ByVal pSourceTable As String, ByVal pState As String, ByVal pCountyFips5 As String, ByVal pSubbasin As String, ByVal pGnisClass As String, ByVal pFtype As String, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String, ByVal userState As Object)
            ' Bound on first use to OnnameServiceSimpleOperationCompleted and reused by every
            ' later nameServiceSimpleAsync call on this instance.
            If (Me.nameServiceSimpleOperationCompleted Is Nothing) Then
                Me.nameServiceSimpleOperationCompleted = AddressOf Me.OnnameServiceSimpleOperationCompleted
            End If
            ' Because every argument is a String, a misordered array still compiles and even
            ' serialises. For example, swapping pFulltextRegex and pBasename would send each value
            ' under the other's name, so keep this order identical to the declaration.
            Me.InvokeAsync("nameServiceSimple", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode}, Me.nameServiceSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OnnameServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Without a subscriber, the completed reply is discarded here.
            If (Not (Me.nameServiceSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the untyped Results array from the base class together with
                ' the error, cancellation and userState values.
                RaiseEvent nameServiceSimpleCompleted(Me, New nameServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function totalWatersServiceShfSimpl(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' pPrograms, pStates and pHucs go as single Strings here, against
            ' waters_waters_OwStringVry objects in totalWatersServiceShf. The other five arguments
            ' are Strings in both.
            Dim results() As Object = Me.Invoke("totalWatersServiceShfSimpl", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Shares waters_waters_TotalWatersServiceOutputUser with the four other totalWaters
            ' operations.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceShfSimplAsync(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as userState.
            Me.totalWatersServiceShfSimplAsync(pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceShfSimplAsync(ByVal pPrograms As String, ByVal pStates As String, ByVal pHucs As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Lazily assigned; the check means the AddressOf delegate is built only once.
            If (Me.totalWatersServiceShfSimplOperationCompleted Is Nothing) Then
                Me.totalWatersServiceShfSimplOperationCompleted = AddressOf Me.OntotalWatersServiceShfSimplOperationCompleted
            End If
            ' The operation string must keep the Simpl spelling used by the method name, unlike
            ' totalWatersServiceBbSimple, which spells out Simple.
            Me.InvokeAsync("totalWatersServiceShfSimpl", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceShfSimplOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handles only totalWatersServiceShfSimpl completions, because only that operation's
        ''' delegate is bound here.
        ''' </summary>
        Private Sub OntotalWatersServiceShfSimplOperationCompleted(ByVal arg As Object)
            If (Not (Me.totalWatersServiceShfSimplCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the base results through untouched. Any typed access to the reply happens
                ' in the event args, not here.
                RaiseEvent totalWatersServiceShfSimplCompleted(Me, New totalWatersServiceShfSimplCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function totalWatersServiceShf(ByVal pPrograms As waters_waters_OwStringVry, ByVal pStates As waters_waters_OwStringVry, ByVal pHucs As waters_waters_OwStringVry, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' pPrograms, pStates and pHucs are waters_waters_OwStringVry reference types, so any
            ' of them may be Nothing. This method passes them on without checking.
            Dim results() As Object = Me.Invoke("totalWatersServiceShf", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Slot 0 holds the whole reply; nothing else comes back because there are no ByRef
            ' parameters.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceShfAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pStates As waters_waters_OwStringVry, ByVal pHucs As waters_waters_OwStringVry, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as userState, so callers of this overload cannot tell
            ' overlapping completions apart.
            Me.totalWatersServiceShfAsync(pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceShfAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pStates As waters_waters_OwStringVry, ByVal pHucs As waters_waters_OwStringVry, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Bound on first use to OntotalWatersServiceShfOperationCompleted.
            If (Me.totalWatersServiceShfOperationCompleted Is Nothing) Then
                Me.totalWatersServiceShfOperationCompleted = AddressOf Me.OntotalWatersServiceShfOperationCompleted
            End If
            ' Same eight values, in the same order, as the blocking totalWatersServiceShf call.
            ' The two must stay aligned with the declared parameters.
            Me.InvokeAsync("totalWatersServiceShf", New Object() {pPrograms, pStates, pHucs, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceShfOperationCompleted, userState)
        End Sub
        
        Private Sub OntotalWatersServiceShfOperationCompleted(ByVal arg As Object)
            ' No subscriber means the result is dropped, including any error it carries.
            If (Not (Me.totalWatersServiceShfCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceShfCompleted with the base class's four completion
                ' values.
                RaiseEvent totalWatersServiceShfCompleted(Me, New totalWatersServiceShfCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function pointIndexingService(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As waters_waters_OwNumberVry, ByVal pPointIndexingFcodeDeny As waters_waters_OwNumberVry, ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NhdPointIndexingOutputUser
            ' Mixes five Decimals (pInputGeometrySrid, pReachresolution, pPointIndexingMaxDist,
            ' pPointIndexingRaindropDist, pTolerance), three Strings and two
            ' waters_waters_OwNumberVry lists for the allow and deny codes. pInputGeometry travels
            ' as plain text; no geometry is parsed on this side.
            Dim results() As Object = Me.Invoke("pointIndexingService", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance})
            ' Returns waters_waters_NhdPointIndexingOutputUser, the same type
            ' pointIndexingServiceSimple returns.
            Return CType(results(0),waters_waters_NhdPointIndexingOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub pointIndexingServiceAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As waters_waters_OwNumberVry, ByVal pPointIndexingFcodeDeny As waters_waters_OwNumberVry, ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal)
            ' Forwards with Nothing as userState.
            Me.pointIndexingServiceAsync(pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub pointIndexingServiceAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachresolution As Decimal, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As waters_waters_OwNumberVry, ByVal pPointIndexingFcodeDeny As waters_waters_OwNumberVry, ByVal pPointIndexingMaxDist As Decimal, ByVal pPointIndexingRaindropDist As Decimal, ByVal pOutputPathFlag As String, ByVal pTolerance As Decimal, ByVal userState As Object)
            ' Bound once to OnpointIndexingServiceOperationCompleted and reused afterwards.
            If (Me.pointIndexingServiceOperationCompleted Is Nothing) Then
                Me.pointIndexingServiceOperationCompleted = AddressOf Me.OnpointIndexingServiceOperationCompleted
            End If
            ' The Decimal slots are boxed into the Object array. The serializer writes them from
            ' their runtime type, so passing a Double into one of these slots would change what is
            ' sent.
            Me.InvokeAsync("pointIndexingService", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance}, Me.pointIndexingServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnpointIndexingServiceOperationCompleted(ByVal arg As Object)
            ' Checks for subscribers before doing any work on the completion.
            If (Not (Me.pointIndexingServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises pointIndexingServiceCompleted, not the Simple variant's event.
                RaiseEvent pointIndexingServiceCompleted(Me, New pointIndexingServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function navigationService(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_UpdnObjnavigationoutputUser
            ' pStartComid, pStartMeasure, pStopComid, pStopMeasure, pMaxDistance and pMaxTime are
            ' Decimals, so they are always sent with a value, 0 if the caller sets nothing. Only
            ' pNavigationType, pStartReachcode and pStopReachcode can be Nothing.
            Dim results() As Object = Me.Invoke("navigationService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime})
            ' Same return type as navigationServiceSimple.
            Return CType(results(0),waters_waters_UpdnObjnavigationoutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub navigationServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal)
            ' Forwards with Nothing as userState.
            Me.navigationServiceAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub navigationServiceAsync(ByVal pNavigationType As String, ByVal pStartComid As Decimal, ByVal pStartReachcode As String, ByVal pStartMeasure As Decimal, ByVal pStopComid As Decimal, ByVal pStopReachcode As String, ByVal pStopMeasure As Decimal, ByVal pMaxDistance As Decimal, ByVal pMaxTime As Decimal, ByVal userState As Object)
            ' The field is per operation, so navigationService completions never reach the
            ' navigationServiceSimple handler.
            If (Me.navigationServiceOperationCompleted Is Nothing) Then
                Me.navigationServiceOperationCompleted = AddressOf Me.OnnavigationServiceOperationCompleted
            End If
            ' The name string must stay exactly "navigationService". Invoke and InvokeAsync
            ' resolve the method by this name, and the Simple variant has the same argument count.
            Me.InvokeAsync("navigationService", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStopComid, pStopReachcode, pStopMeasure, pMaxDistance, pMaxTime}, Me.navigationServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnnavigationServiceOperationCompleted(ByVal arg As Object)
            ' Skips the completion entirely when nobody listens.
            If (Not (Me.navigationServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the four base completion values in navigationServiceCompletedEventArgs.
                RaiseEvent navigationServiceCompleted(Me, New navigationServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function upstreamdownstream(ByVal pInput As waters_waters_UpdnObjinputUser) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' The only operation here that takes one composite argument. Every navigation setting
            ' travels inside pInput, so the array holds a single element. It returns the same type
            ' as upstreamDownstreamService.
            Dim results() As Object = Me.Invoke("upstreamdownstream", New Object() {pInput})
            ' A Nothing reply comes back as Nothing; a reply of another type throws from CType.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub upstreamdownstreamAsync(ByVal pInput As waters_waters_UpdnObjinputUser)
            ' Forwards pInput with Nothing as userState.
            Me.upstreamdownstreamAsync(pInput, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub upstreamdownstreamAsync(ByVal pInput As waters_waters_UpdnObjinputUser, ByVal userState As Object)
            ' Bound on first use to OnupstreamdownstreamOperationCompleted, which is distinct from
            ' the upstreamDownstreamService handler.
            If (Me.upstreamdownstreamOperationCompleted Is Nothing) Then
                Me.upstreamdownstreamOperationCompleted = AddressOf Me.OnupstreamdownstreamOperationCompleted
            End If
            ' Only the reference to pInput is placed in the array, and serialisation happens later
            ' on the background call. Changing pInput's contents right after this returns can
            ' therefore race with the request being written.
            Me.InvokeAsync("upstreamdownstream", New Object() {pInput}, Me.upstreamdownstreamOperationCompleted, userState)
        End Sub
        
        Private Sub OnupstreamdownstreamOperationCompleted(ByVal arg As Object)
            ' The handler does nothing unless upstreamdownstreamCompleted has a subscriber.
            If (Not (Me.upstreamdownstreamCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises upstreamdownstreamCompleted; this is the only event fed by this
                ' operation.
                RaiseEvent upstreamdownstreamCompleted(Me, New upstreamdownstreamCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function nameService(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, ByVal pSourceTable As waters_waters_OwStringVry, ByVal pState As waters_waters_OwStringVry, ByVal pCountyFips5 As waters_waters_OwStringVry, ByVal pSubbasin As waters_waters_OwStringVry, ByVal pGnisClass As waters_waters_OwStringVry, ByVal pFtype As waters_waters_OwStringVry, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NamesrvOutputUser
            ' Mixes ten Strings, three Decimals (pQueryLimit, pJwthreshold, pResolution), six
            ' waters_waters_OwStringVry lists and two closing Strings. The Decimal limits are
            ' always sent, 0 included, because a Decimal cannot be Nothing.
            Dim results() As Object = Me.Invoke("nameService", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode})
            ' Returns waters_waters_NamesrvOutputUser, as nameServiceSimple does.
            Return CType(results(0),waters_waters_NamesrvOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub nameServiceAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, ByVal pSourceTable As waters_waters_OwStringVry, ByVal pState As waters_waters_OwStringVry, ByVal pCountyFips5 As waters_waters_OwStringVry, ByVal pSubbasin As waters_waters_OwStringVry, ByVal pGnisClass As waters_waters_OwStringVry, ByVal pFtype As waters_waters_OwStringVry, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String)
            ' Forwards all twenty-one arguments with Nothing as userState.
            Me.nameServiceAsync(pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub nameServiceAsync(ByVal pFulltext As String, ByVal pFulltextRegex As String, ByVal pBasename As String, ByVal pBasenameRegex As String, ByVal pHydrography As String, ByVal pHydrographyRegex As String, ByVal pDirectional As String, ByVal pDirectionalRegex As String, ByVal pOperator As String, ByVal pQueryType As String, ByVal pQueryLimit As Decimal, ByVal pJwthreshold As Decimal, ByVal pResolution As Decimal, ByVal pSourceTable As waters_waters_OwStringVry, ByVal pState As waters_waters_OwStringVry, ByVal pCountyFips5 As waters_waters_OwStringVry, ByVal pSubbasin As waters_waters_OwStringVry, ByVal pGnisClass As waters_waters_OwStringVry, ByVal pFtype As waters_waters_OwStringVry, ByVal pBreakBySubbasin As String, ByVal pBreakByFcode As String, ByVal userState As Object)
            ' Lazily bound to OnnameServiceOperationCompleted.
            If (Me.nameServiceOperationCompleted Is Nothing) Then
                Me.nameServiceOperationCompleted = AddressOf Me.OnnameServiceOperationCompleted
            End If
            ' The array is typed Object, so the compiler checks neither order nor types. A list
            ' object placed in a String slot fails in the serializer at run time rather than at
            ' compile time.
            Me.InvokeAsync("nameService", New Object() {pFulltext, pFulltextRegex, pBasename, pBasenameRegex, pHydrography, pHydrographyRegex, pDirectional, pDirectionalRegex, pOperator, pQueryType, pQueryLimit, pJwthreshold, pResolution, pSourceTable, pState, pCountyFips5, pSubbasin, pGnisClass, pFtype, pBreakBySubbasin, pBreakByFcode}, Me.nameServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnnameServiceOperationCompleted(ByVal arg As Object)
            ' No subscriber, no work: the reply is discarded.
            If (Not (Me.nameServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises nameServiceCompleted with the base completion values.
                RaiseEvent nameServiceCompleted(Me, New nameServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function eventIndexingService(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As waters_waters_OwNumberVry, ByVal pFcodeDeny As waters_waters_OwNumberVry, ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, ByVal pTraverseFcodeAllow As waters_waters_OwNumberVry, ByVal pTraverseFcodeDeny As waters_waters_OwNumberVry, ByVal pTolerance As Decimal) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NhdIndexingOutputUser
            ' The widest call here, with thirty-one arguments: eleven Decimals, four Dates, eleven
            ' Strings, four waters_waters_OwNumberVry lists, and pBatchProgram, the only Integer
            ' parameter in this class. Dates are value types too, so an unset Date goes out as
            ' Date's default value rather than being omitted.
            Dim results() As Object = Me.Invoke("eventIndexingService", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance})
            ' Returns waters_waters_NhdIndexingOutputUser, as eventIndexingServiceSimple does.
            Return CType(results(0),waters_waters_NhdIndexingOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub eventIndexingServiceAsync(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As waters_waters_OwNumberVry, ByVal pFcodeDeny As waters_waters_OwNumberVry, ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, ByVal pTraverseFcodeAllow As waters_waters_OwNumberVry, ByVal pTraverseFcodeDeny As waters_waters_OwNumberVry, ByVal pTolerance As Decimal)
            ' Forwards all thirty-one arguments with Nothing as userState.
            Me.eventIndexingServiceAsync(pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub eventIndexingServiceAsync(ByVal pBatchId As Decimal, ByVal pBatchName As String, ByVal pBatchDate As Date, ByVal pBatchProgram As Integer, ByVal pBatchComments As String, ByVal pBatchSmdate As Date, ByVal pBatchResolution As Decimal, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As Decimal, ByVal pCycleYear As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pReachSelectionLower As Decimal, ByVal pReachSelectionUpper As Decimal, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As waters_waters_OwNumberVry, ByVal pFcodeDeny As waters_waters_OwNumberVry, ByVal pFlowDistance As Decimal, ByVal pFlowTime As Decimal, ByVal pTraverseDistance As Decimal, ByVal pTraverseTolerance As Decimal, ByVal pTraverseFcodeAllow As waters_waters_OwNumberVry, ByVal pTraverseFcodeDeny As waters_waters_OwNumberVry, ByVal pTolerance As Decimal, ByVal userState As Object)
            ' Bound on first use to OneventIndexingServiceOperationCompleted.
            If (Me.eventIndexingServiceOperationCompleted Is Nothing) Then
                Me.eventIndexingServiceOperationCompleted = AddressOf Me.OneventIndexingServiceOperationCompleted
            End If
            ' A value in the wrong slot either fails in the serializer, when its type does not
            ' match the declared parameter, or, when the types agree, is silently sent under the
            ' wrong name. An example is pFlowDistance swapped with pFlowTime, both Decimals.
            Me.InvokeAsync("eventIndexingService", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance}, Me.eventIndexingServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OneventIndexingServiceOperationCompleted(ByVal arg As Object)
            ' Drops the completion when no handler is attached.
            If (Not (Me.eventIndexingServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises eventIndexingServiceCompleted with the four base completion values.
                RaiseEvent eventIndexingServiceCompleted(Me, New eventIndexingServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function totalWatersServiceBbSimple(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Takes pLong1, pLat1, pLong2 and pLat2 as Strings, where totalWatersServiceBb takes
            ' them as Decimals. The order is long, lat, long, lat in both.
            Dim results() As Object = Me.Invoke("totalWatersServiceBbSimple", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Same reply type as the other totalWaters operations.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceBbSimpleAsync(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as userState.
            Me.totalWatersServiceBbSimpleAsync(pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceBbSimpleAsync(ByVal pPrograms As String, ByVal pLong1 As String, ByVal pLat1 As String, ByVal pLong2 As String, ByVal pLat2 As String, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Lazily bound to OntotalWatersServiceBbSimpleOperationCompleted.
            If (Me.totalWatersServiceBbSimpleOperationCompleted Is Nothing) Then
                Me.totalWatersServiceBbSimpleOperationCompleted = AddressOf Me.OntotalWatersServiceBbSimpleOperationCompleted
            End If
            ' Sends ten Strings in the declared order. Any String can be Nothing here, unlike the
            ' coordinates in totalWatersServiceBb.
            Me.InvokeAsync("totalWatersServiceBbSimple", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceBbSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OntotalWatersServiceBbSimpleOperationCompleted(ByVal arg As Object)
            ' Skips all work when nobody subscribes.
            If (Not (Me.totalWatersServiceBbSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceBbSimpleCompleted with the base values.
                RaiseEvent totalWatersServiceBbSimpleCompleted(Me, New totalWatersServiceBbSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function eventIndexingServiceSimple(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NhdIndexingOutputUser
            ' All thirty-one arguments are Strings, including the four dates and pBatchProgram.
            ' Date text is sent exactly as the caller formats it, with no conversion on this side,
            ' whereas eventIndexingService passes Date values to the serializer.
            Dim results() As Object = Me.Invoke("eventIndexingServiceSimple", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance})
            ' Same reply type as eventIndexingService.
            Return CType(results(0),waters_waters_NhdIndexingOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub eventIndexingServiceSimpleAsync(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String)
            ' Forwards all thirty-one Strings with Nothing as userState.
            Me.eventIndexingServiceSimpleAsync(pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub eventIndexingServiceSimpleAsync(ByVal pBatchId As String, ByVal pBatchName As String, ByVal pBatchDate As String, ByVal pBatchProgram As String, ByVal pBatchComments As String, ByVal pBatchSmdate As String, ByVal pBatchResolution As String, ByVal pSourceOriginator As String, ByVal pSourceDatadesc As String, ByVal pSourceFeatureid As String, ByVal pFeaturedetailurl As String, ByVal pComidBase As String, ByVal pCycleYear As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIndexingType As String, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachSelectionLower As String, ByVal pReachSelectionUpper As String, ByVal pFeatureSelection As String, ByVal pFeatureType As String, ByVal pFcodeAllow As String, ByVal pFcodeDeny As String, ByVal pFlowDistance As String, ByVal pFlowTime As String, ByVal pTraverseDistance As String, ByVal pTraverseTolerance As String, ByVal pTraverseFcodeAllow As String, ByVal pTraverseFcodeDeny As String, ByVal pTolerance As String, ByVal userState As Object)
            ' Bound once to OneventIndexingServiceSimpleOperationCompleted.
            If (Me.eventIndexingServiceSimpleOperationCompleted Is Nothing) Then
                Me.eventIndexingServiceSimpleOperationCompleted = AddressOf Me.OneventIndexingServiceSimpleOperationCompleted
            End If
            ' With thirty-one String slots, a misplaced value always serialises, just under the
            ' wrong name. This array must track the declaration one for one.
            Me.InvokeAsync("eventIndexingServiceSimple", New Object() {pBatchId, pBatchName, pBatchDate, pBatchProgram, pBatchComments, pBatchSmdate, pBatchResolution, pSourceOriginator, pSourceDatadesc, pSourceFeatureid, pFeaturedetailurl, pComidBase, pCycleYear, pStartDate, pEndDate, pIndexingType, pInputGeometry, pInputGeometrySrid, pReachSelectionLower, pReachSelectionUpper, pFeatureSelection, pFeatureType, pFcodeAllow, pFcodeDeny, pFlowDistance, pFlowTime, pTraverseDistance, pTraverseTolerance, pTraverseFcodeAllow, pTraverseFcodeDeny, pTolerance}, Me.eventIndexingServiceSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OneventIndexingServiceSimpleOperationCompleted(ByVal arg As Object)
            ' Nothing happens here while eventIndexingServiceSimpleCompleted has no subscriber.
            If (Not (Me.eventIndexingServiceSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises eventIndexingServiceSimpleCompleted with the base completion values.
                RaiseEvent eventIndexingServiceSimpleCompleted(Me, New eventIndexingServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function pointIndexingServiceSimple(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_NhdPointIndexingOutputUser
            ' All ten arguments are Strings. pPointIndexingFcodeAllow and pPointIndexingFcodeDeny
            ' are single Strings here instead of waters_waters_OwNumberVry lists.
            Dim results() As Object = Me.Invoke("pointIndexingServiceSimple", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance})
            ' Returns waters_waters_NhdPointIndexingOutputUser.
            Return CType(results(0),waters_waters_NhdPointIndexingOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub pointIndexingServiceSimpleAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String)
            ' Forwards with Nothing as userState.
            Me.pointIndexingServiceSimpleAsync(pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub pointIndexingServiceSimpleAsync(ByVal pInputGeometry As String, ByVal pInputGeometrySrid As String, ByVal pReachresolution As String, ByVal pPointIndexingMethod As String, ByVal pPointIndexingFcodeAllow As String, ByVal pPointIndexingFcodeDeny As String, ByVal pPointIndexingMaxDist As String, ByVal pPointIndexingRaindropDist As String, ByVal pOutputPathFlag As String, ByVal pTolerance As String, ByVal userState As Object)
            ' Lazily bound to OnpointIndexingServiceSimpleOperationCompleted.
            If (Me.pointIndexingServiceSimpleOperationCompleted Is Nothing) Then
                Me.pointIndexingServiceSimpleOperationCompleted = AddressOf Me.OnpointIndexingServiceSimpleOperationCompleted
            End If
            ' Same ten slots, in the same order, as pointIndexingService, but all text.
            Me.InvokeAsync("pointIndexingServiceSimple", New Object() {pInputGeometry, pInputGeometrySrid, pReachresolution, pPointIndexingMethod, pPointIndexingFcodeAllow, pPointIndexingFcodeDeny, pPointIndexingMaxDist, pPointIndexingRaindropDist, pOutputPathFlag, pTolerance}, Me.pointIndexingServiceSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OnpointIndexingServiceSimpleOperationCompleted(ByVal arg As Object)
            ' The completion is dropped without a subscriber.
            If (Not (Me.pointIndexingServiceSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises pointIndexingServiceSimpleCompleted.
                RaiseEvent pointIndexingServiceSimpleCompleted(Me, New pointIndexingServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function totalWatersServiceBb(ByVal pPrograms As waters_waters_OwStringVry, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' pPrograms is a waters_waters_OwStringVry list and the four coordinates are Decimals.
            ' A Decimal keeps exact decimal digits, so a value such as 12.375 is sent as written
            ' rather than as a binary floating-point approximation.
            Dim results() As Object = Me.Invoke("totalWatersServiceBb", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Same reply type as totalWatersServiceBbSimple.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceBbAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as userState.
            Me.totalWatersServiceBbAsync(pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub totalWatersServiceBbAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pLong1 As Decimal, ByVal pLat1 As Decimal, ByVal pLong2 As Decimal, ByVal pLat2 As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Bound on first use to OntotalWatersServiceBbOperationCompleted.
            If (Me.totalWatersServiceBbOperationCompleted Is Nothing) Then
                Me.totalWatersServiceBbOperationCompleted = AddressOf Me.OntotalWatersServiceBbOperationCompleted
            End If
            ' The four Decimal coordinates sit in slots two to five, between pPrograms and
            ' pBorderPolicy, matching the declaration.
            Me.InvokeAsync("totalWatersServiceBb", New Object() {pPrograms, pLong1, pLat1, pLong2, pLat2, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersServiceBbOperationCompleted, userState)
        End Sub
        
        Private Sub OntotalWatersServiceBbOperationCompleted(ByVal arg As Object)
            ' No subscriber means no event args are built.
            If (Not (Me.totalWatersServiceBbCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersServiceBbCompleted with the base values.
                RaiseEvent totalWatersServiceBbCompleted(Me, New totalWatersServiceBbCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function upstreamDownstreamSrvSimple(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_UpdnObjoutputUser
            ' String counterpart of upstreamDownstreamService: the same eighteen names in the same
            ' order. pEventList and pNearestEntityList are Strings here instead of
            ' waters_waters_OwStringVry, and the six numeric values, such as pStopDistancekm, are
            ' sent as text.
            Dim results() As Object = Me.Invoke("upstreamDownstreamSrvSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList})
            ' Returns waters_waters_UpdnObjoutputUser, as upstreamDownstreamService and
            ' upstreamdownstream do.
            Return CType(results(0),waters_waters_UpdnObjoutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub upstreamDownstreamSrvSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String)
            ' Forwards all eighteen Strings with Nothing as userState.
            Me.upstreamDownstreamSrvSimpleAsync(pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub upstreamDownstreamSrvSimpleAsync(ByVal pNavigationType As String, ByVal pStartComid As String, ByVal pStartReachcode As String, ByVal pStartMeasure As String, ByVal pStartSourceFeatureid As String, ByVal pStartSourceProgram As String, ByVal pStopComid As String, ByVal pStopReachcode As String, ByVal pStopMeasure As String, ByVal pStopSourceFeatureid As String, ByVal pStopSourceProgram As String, ByVal pStopDistancekm As String, ByVal pStopTimeOfTravel As String, ByVal pStopBottomOfPath As String, ByVal pTraversalSummary As String, ByVal pFlowlinelist As String, ByVal pEventList As String, ByVal pNearestEntityList As String, ByVal userState As Object)
            ' Lazily bound to OnupstreamDownstreamSrvSimpleOperationCompleted.
            If (Me.upstreamDownstreamSrvSimpleOperationCompleted Is Nothing) Then
                Me.upstreamDownstreamSrvSimpleOperationCompleted = AddressOf Me.OnupstreamDownstreamSrvSimpleOperationCompleted
            End If
            ' The operation string is "upstreamDownstreamSrvSimple", with Srv rather than Service,
            ' and must match the method name exactly.
            Me.InvokeAsync("upstreamDownstreamSrvSimple", New Object() {pNavigationType, pStartComid, pStartReachcode, pStartMeasure, pStartSourceFeatureid, pStartSourceProgram, pStopComid, pStopReachcode, pStopMeasure, pStopSourceFeatureid, pStopSourceProgram, pStopDistancekm, pStopTimeOfTravel, pStopBottomOfPath, pTraversalSummary, pFlowlinelist, pEventList, pNearestEntityList}, Me.upstreamDownstreamSrvSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OnupstreamDownstreamSrvSimpleOperationCompleted(ByVal arg As Object)
            ' Completion is ignored while nobody subscribes.
            If (Not (Me.upstreamDownstreamSrvSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises upstreamDownstreamSrvSimpleCompleted with the base values.
                RaiseEvent upstreamDownstreamSrvSimpleCompleted(Me, New upstreamDownstreamSrvSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function totalWatersGeomService(ByVal pPrograms As waters_waters_OwStringVry, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_TotalWatersServiceOutputUser
            ' Selects by pInputGeometry, sent as text together with the Decimal
            ' pInputGeometrySrid, instead of by states and hucs or by coordinates. The remaining
            ' five String options are the same as in the other totalWaters operations.
            Dim results() As Object = Me.Invoke("totalWatersGeomService", New Object() {pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping})
            ' Same reply type as the other totalWaters operations.
            Return CType(results(0),waters_waters_TotalWatersServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub totalWatersGeomServiceAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String)
            ' Forwards with Nothing as userState.
            Me.totalWatersGeomServiceAsync(pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub totalWatersGeomServiceAsync(ByVal pPrograms As waters_waters_OwStringVry, ByVal pInputGeometry As String, ByVal pInputGeometrySrid As Decimal, ByVal pBorderPolicy As String, ByVal pGroupingName As String, ByVal pNhdCustom As String, ByVal pStGrouping As String, ByVal pHucGrouping As String, ByVal userState As Object)
            ' Bound once to OntotalWatersGeomServiceOperationCompleted.
            If (Me.totalWatersGeomServiceOperationCompleted Is Nothing) Then
                Me.totalWatersGeomServiceOperationCompleted = AddressOf Me.OntotalWatersGeomServiceOperationCompleted
            End If
            ' pInputGeometrySrid is a Decimal and always carries a number, 0 if unset, while
            ' pInputGeometry may be Nothing.
            Me.InvokeAsync("totalWatersGeomService", New Object() {pPrograms, pInputGeometry, pInputGeometrySrid, pBorderPolicy, pGroupingName, pNhdCustom, pStGrouping, pHucGrouping}, Me.totalWatersGeomServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OntotalWatersGeomServiceOperationCompleted(ByVal arg As Object)
            ' The reply is dropped when no handler is attached.
            If (Not (Me.totalWatersGeomServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises totalWatersGeomServiceCompleted with the base values.
                RaiseEvent totalWatersGeomServiceCompleted(Me, New totalWatersGeomServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function identifyServiceSimple(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_IdentifyServiceOutputUser
            ' One of the two four-argument operations. pReachMeasure and pPrograms are text here,
            ' whereas identifyService sends a Decimal and a waters_waters_OwStringVry.
            Dim results() As Object = Me.Invoke("identifyServiceSimple", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms})
            ' Returns waters_waters_IdentifyServiceOutputUser, as identifyService does.
            Return CType(results(0),waters_waters_IdentifyServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub identifyServiceSimpleAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String)
            ' Forwards with Nothing as userState.
            Me.identifyServiceSimpleAsync(pReachType, pReachcode, pReachMeasure, pPrograms, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub identifyServiceSimpleAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As String, ByVal pPrograms As String, ByVal userState As Object)
            ' Lazily bound to OnidentifyServiceSimpleOperationCompleted.
            If (Me.identifyServiceSimpleOperationCompleted Is Nothing) Then
                Me.identifyServiceSimpleOperationCompleted = AddressOf Me.OnidentifyServiceSimpleOperationCompleted
            End If
            ' Four Strings, in the declared order.
            Me.InvokeAsync("identifyServiceSimple", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms}, Me.identifyServiceSimpleOperationCompleted, userState)
        End Sub
        
        Private Sub OnidentifyServiceSimpleOperationCompleted(ByVal arg As Object)
            ' No subscriber, no event.
            If (Not (Me.identifyServiceSimpleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises identifyServiceSimpleCompleted with the base values.
                RaiseEvent identifyServiceSimpleCompleted(Me, New identifyServiceSimpleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="OWServices", ResponseNamespace:="OWServices")>  _
        Public Function identifyService(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, ByVal pPrograms As waters_waters_OwStringVry) As <System.Xml.Serialization.SoapElementAttribute("return")> waters_waters_IdentifyServiceOutputUser
            ' pReachMeasure is a Decimal, so it is always sent, and pPrograms is a
            ' waters_waters_OwStringVry list that may be Nothing.
            Dim results() As Object = Me.Invoke("identifyService", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms})
            ' Same reply type as identifyServiceSimple.
            Return CType(results(0),waters_waters_IdentifyServiceOutputUser)
        End Function
        
        '''<remarks/>
        Public Overloads Sub identifyServiceAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, ByVal pPrograms As waters_waters_OwStringVry)
            ' Forwards with Nothing as userState.
            Me.identifyServiceAsync(pReachType, pReachcode, pReachMeasure, pPrograms, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub identifyServiceAsync(ByVal pReachType As String, ByVal pReachcode As String, ByVal pReachMeasure As Decimal, ByVal pPrograms As waters_waters_OwStringVry, ByVal userState As Object)
            ' Bound on first use to OnidentifyServiceOperationCompleted.
            If (Me.identifyServiceOperationCompleted Is Nothing) Then
                Me.identifyServiceOperationCompleted = AddressOf Me.OnidentifyServiceOperationCompleted
            End If
            ' The name string "identifyService" must not be confused with "identifyServiceSimple";
            ' both take four arguments.
            Me.InvokeAsync("identifyService", New Object() {pReachType, pReachcode, pReachMeasure, pPrograms}, Me.identifyServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnidentifyServiceOperationCompleted(ByVal arg As Object)
            ' Skips the work when identifyServiceCompleted has no subscriber.
            If (Not (Me.identifyServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises identifyServiceCompleted with the four base completion values.
                RaiseEvent identifyServiceCompleted(Me, New identifyServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards unchanged to the base class, which cancels the pending asynchronous call
            ' that was started with the same userState. Calls started through the overloads
            ' without userState were registered under Nothing.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL short-circuits to False without building a Uri.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw UriFormatException. That
            ' exception propagates out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Port is the scheme default when the URL gives none: 80 for http and 443 for https.
            ' Both fall below 1024, so a plain localhost URL without a port is treated as not
            ' local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or localhost on a port under 1024, ends here as not local.
            Return false
        End Function
    End Class
    
End Namespace
