' Defines the SOAP-encoded record that holds the result of an upstream/downstream traversal, plus
' the event-argument classes and handler delegates used to report that an asynchronous web-service
' call has finished. Each *CompletedEventArgs class receives an object array of results, any
' exception, a cancellation flag and a caller-supplied user state through its Friend constructor.
' Its Result property first lets the base AsyncCompletedEventArgs throw if the call failed or was
' cancelled. It then casts element 0 of the array to that call's output type. Each delegate takes
' a sender and the args class with the same name prefix, so a handler and its args type are paired
' by name.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.iaspub
    
    ''' <summary>
    ''' XmlSerializer maps this type to a SOAP-encoded complex type in the namespace given by
    ''' SoapTypeAttribute, reading and writing it through its public read/write properties. There is
    ''' no explicit constructor, so a new instance starts with returnCode at 0 and statusMessage at
    ''' Nothing, and a deserialized response that omits an element leaves the matching property at
    ''' its default. SerializableAttribute also lets runtime serialization copy the object, which
    ''' works on the private fields rather than the properties.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://waters-waters/OWServices.xsd")>  _
    Public Class waters_waters_UpdnObjoutputUser
        
        ''' <summary>
        ''' Decimal keeps the code exact, but because its default is 0, an instance whose code was
        ''' never assigned cannot be told apart from one explicitly set to 0.
        ''' </summary>
        Private returnCodeField As Decimal
        
        ''' <summary>
        ''' Free text that travels alongside returnCode; it stays Nothing until assigned, so readers
        ''' should allow for a missing message rather than assume an empty string.
        ''' </summary>
        Private statusMessageField As String
        
        ''' <summary>
        ''' The resolved starts and resolved stops are held as two separate typed members, and
        ''' nothing in this class ties their sizes or contents to each other.
        ''' </summary>
        Private resolvedStartsField As waters_waters_UpdnNttypestartFlowlines
        
        Private resolvedStopsField As waters_waters_UpdnNttypestopFlowlines
        
        Private updnTraversalSummaryField As waters_waters_UpdnRectraversalSummaryUser
        
        ''' <summary>
        ''' The traversed flowlines, encountered events and nearest encountered entities are
        ''' independent members; no setter compares them with each other or with the traversal
        ''' summary.
        ''' </summary>
        Private flowlinesTraversedField As waters_waters_UpdnNttypeflowlinesTraversed
        
        Private eventsEncounteredField As waters_waters_UpdnNttypeeventsEncountered
        
        Private nearestEntitiesEncounteredField As waters_waters_UpdnNttypeentitiesEncounter
        
        ''' <summary>
        ''' Every property here is a plain pass-through to its backing field with no validation,
        ''' conversion or change notification, so any value, including one that disagrees with the
        ''' other members, is stored exactly as given.
        ''' </summary>
        Public Property returnCode() As Decimal
            Get
                Return Me.returnCodeField
            End Get
            Set
                Me.returnCodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Assigning Nothing is accepted and simply clears the message.
        ''' </summary>
        Public Property statusMessage() As String
            Get
                Return Me.statusMessageField
            End Get
            Set
                Me.statusMessageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Only this setter writes the backing field, so all changes to the resolved starts go
        ''' through here; the same holds for each of the other properties.
        ''' </summary>
        Public Property resolvedStarts() As waters_waters_UpdnNttypestartFlowlines
            Get
                Return Me.resolvedStartsField
            End Get
            Set
                Me.resolvedStartsField = value
            End Set
        End Property
        
        Public Property resolvedStops() As waters_waters_UpdnNttypestopFlowlines
            Get
                Return Me.resolvedStopsField
            End Get
            Set
                Me.resolvedStopsField = value
            End Set
        End Property
        
        Public Property updnTraversalSummary() As waters_waters_UpdnRectraversalSummaryUser
            Get
                Return Me.updnTraversalSummaryField
            End Get
            Set
                Me.updnTraversalSummaryField = value
            End Set
        End Property
        
        Public Property flowlinesTraversed() As waters_waters_UpdnNttypeflowlinesTraversed
            Get
                Return Me.flowlinesTraversedField
            End Get
            Set
                Me.flowlinesTraversedField = value
            End Set
        End Property
        
        Public Property eventsEncountered() As waters_waters_UpdnNttypeeventsEncountered
            Get
                Return Me.eventsEncounteredField
            End Get
            Set
                Me.eventsEncounteredField = value
            End Set
        End Property
        
        Public Property nearestEntitiesEncountered() As waters_waters_UpdnNttypeentitiesEncounter
            Get
                Return Me.nearestEntitiesEncounteredField
            End Get
            Set
                Me.nearestEntitiesEncounteredField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of the upstream/downstream service call, exposing its typed output
    ''' through Result. This class and its seventeen siblings below share one shape and differ only
    ''' in the type that Result casts to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamDownstreamServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the whole result array, but only element 0 is ever read, so any further elements
        ''' are carried along and ignored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to code in the same assembly. The exception, cancellation
        ''' flag and user state go to the base class, which exposes them as Error, Cancelled and
        ''' UserState. The array is kept as the same array object, not a copy, so later writes to it
        ''' show up through Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' There is no separate success flag; reading Result is where a failed or cancelled call
        ''' surfaces, so a handler that wants to avoid an exception checks Error and Cancelled
        ''' first.
        ''' </summary>
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                ' If an exception was passed to the constructor, this throws
                ' TargetInvocationException with that exception as the inner one; otherwise, if
                ' cancelled was True, it throws InvalidOperationException. Only when neither holds
                ' does the cast below run.
                Me.RaiseExceptionIfNecessary
                ' With results = {output}, Result returns output. With {Nothing}, it returns
                ' Nothing. An empty array raises IndexOutOfRangeException, a Nothing array raises
                ' NullReferenceException, and an element of another type raises
                ' InvalidCastException.
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as the class above, but Result is typed to the navigation output, which
    ''' navigationServiceCompletedEventArgs further down also returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class navigationServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' The array is stored without any check, so an array that is too short or holds the wrong
        ''' type fails only later, when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_UpdnObjnavigationoutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_UpdnObjnavigationoutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Shares its output type with nameServiceCompletedEventArgs, so code that handles
    ''' waters_waters_NamesrvOutputUser can serve both forms of the name call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nameServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NamesrvOutputUser
            Get
                ' The base check runs on every read, so reading Result twice after a failure
                ' throws twice; it does not cache an outcome.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_NamesrvOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' One of five args classes whose Result is waters_waters_TotalWatersServiceOutputUser, the
    ''' others being the Shf, Bb, BbSimple and Geom variants. Note the name ends in "Simpl", which
    ''' the matching delegate repeats exactly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceShfSimplCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Differs from the "Simpl" variant above only by name; both cast element 0 to the same
    ''' total-waters output type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceShfCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result here is the point-indexing output, a different type from the event-indexing output
    ''' used by the eventIndexing args classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class pointIndexingServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NhdPointIndexingOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                ' A successful call whose array holds Nothing at index 0 yields Nothing here
                ' rather than an exception, so callers should test the returned value as well.
                Return CType(Me.results(0),waters_waters_NhdPointIndexingOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Returns the same navigation output type as navigationServiceSimpleCompletedEventArgs earlier
    ''' in the file.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class navigationServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_UpdnObjnavigationoutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_UpdnObjnavigationoutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The third class whose Result is waters_waters_UpdnObjoutputUser, alongside the
    ''' upstreamDownstreamService and upstreamDownstreamSrvSimple args classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamdownstreamCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast is to the traversal record defined at the top of this file, so its
                ' returnCode and statusMessage are available once this returns.
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs with nameServiceSimpleCompletedEventArgs; both read the name-service output from
    ''' element 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nameServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NamesrvOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_NamesrvOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result here is the event-indexing output, shared only with
    ''' eventIndexingServiceSimpleCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class eventIndexingServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NhdIndexingOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_NhdIndexingOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The "Bb" simple variant of the total-waters call; like the other four total-waters classes,
    ''' it returns waters_waters_TotalWatersServiceOutputUser.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceBbSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The simple counterpart of eventIndexingServiceCompletedEventArgs, with the same output type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class eventIndexingServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NhdIndexingOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_NhdIndexingOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The simple counterpart of pointIndexingServiceCompletedEventArgs; it reads the same
    ''' point-indexing output from element 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class pointIndexingServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_NhdPointIndexingOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_NhdPointIndexingOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The non-simple "Bb" total-waters variant, with the same Result type and the same
    ''' throw-then-cast order as its siblings.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceBbCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The simple form of the upstream/downstream call, returning the same traversal record as the
    ''' other two upstream/downstream args classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamDownstreamSrvSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The fifth class returning waters_waters_TotalWatersServiceOutputUser, so handlers written
    ''' for that type can be shared across all five total-waters variants.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersGeomServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result here is the identify-service output, the type also returned by
    ''' identifyServiceCompletedEventArgs below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class identifyServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Like every Result in this file, this getter has no setter and no fallback value; the
        ''' only outcomes are an exception or the cast of element 0.
        ''' </summary>
        Public ReadOnly Property Result() As waters_waters_IdentifyServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_IdentifyServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The last args class; it completes the identify pair and returns the same output type as the
    ''' simple form above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class identifyServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As waters_waters_IdentifyServiceOutputUser
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),waters_waters_IdentifyServiceOutputUser)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Each delegate in this group takes the sender plus one args class of the same prefix, so a
    ''' method that handles one event cannot be attached to another without changing its parameter
    ''' type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub eventIndexingServiceCompletedEventHandler(ByVal sender As Object, ByVal e As eventIndexingServiceCompletedEventArgs)
    
    ''' <summary>
    ''' Handlers for the simple event-indexing completion receive
    ''' eventIndexingServiceSimpleCompletedEventArgs and read the event-indexing output from
    ''' e.Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub eventIndexingServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As eventIndexingServiceSimpleCompletedEventArgs)
    
    ''' <summary>
    ''' Handlers bound here should check e.Error and e.Cancelled before touching e.Result, because
    ''' Result throws in either case.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub identifyServiceCompletedEventHandler(ByVal sender As Object, ByVal e As identifyServiceCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub identifyServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As identifyServiceSimpleCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub nameServiceCompletedEventHandler(ByVal sender As Object, ByVal e As nameServiceCompletedEventArgs)
    
    ''' <summary>
    ''' The simple name-service handler; it has the same parameter shape as
    ''' nameServiceCompletedEventHandler, but its args type differs, so one method cannot be bound
    ''' to both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub nameServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As nameServiceSimpleCompletedEventArgs)
    
    ''' <summary>
    ''' Receives navigationServiceCompletedEventArgs, whose Result is the navigation output.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub navigationServiceCompletedEventHandler(ByVal sender As Object, ByVal e As navigationServiceCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub navigationServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As navigationServiceSimpleCompletedEventArgs)
    
    ''' <summary>
    ''' The sender parameter is typed Object, so handlers that need the originating object must cast
    ''' it themselves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub pointIndexingServiceCompletedEventHandler(ByVal sender As Object, ByVal e As pointIndexingServiceCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub pointIndexingServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As pointIndexingServiceSimpleCompletedEventArgs)
    
    ''' <summary>
    ''' The only handler for the geometry variant of total waters, and its args class returns the
    ''' same output type as the Shf and Bb variants.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub totalWatersGeomServiceCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersGeomServiceCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub totalWatersServiceBbCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceBbCompletedEventArgs)
    
    ''' <summary>
    ''' Pairs with totalWatersServiceBbSimpleCompletedEventArgs; any user state supplied at the call
    ''' is available as e.UserState.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub totalWatersServiceBbSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceBbSimpleCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub totalWatersServiceShfCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceShfCompletedEventArgs)
    
    ''' <summary>
    ''' Its name keeps the "Simpl" spelling of its args class; renaming either one alone would break
    ''' the pairing by name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub totalWatersServiceShfSimplCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceShfSimplCompletedEventArgs)
    
    ''' <summary>
    ''' One of three upstream/downstream handlers; all three deliver waters_waters_UpdnObjoutputUser
    ''' through e.Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub upstreamDownstreamServiceCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamDownstreamServiceCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub upstreamDownstreamSrvSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamDownstreamSrvSimpleCompletedEventArgs)
    
    ''' <summary>
    ''' Visual Basic names are case-insensitive, so a new type named
    ''' upstreamDownstreamCompletedEventHandler would clash with this one.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub upstreamdownstreamCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamdownstreamCompletedEventArgs)
    
End Namespace
