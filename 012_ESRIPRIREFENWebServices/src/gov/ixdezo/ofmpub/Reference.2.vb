' Defines XML-serializable data types and the completion plumbing for asynchronous calls in a SOAP
' web service client built on System.Web.Services. One data class adds two nullable decimal values
' to an inherited base, and an empty base class is tagged so XmlSerializer can recognise its
' derived output type. Each CompletedEventArgs class receives the raw object array from a finished
' asynchronous call, along with any error, the cancellation flag and the caller's state, and
' exposes the first array element as a typed Result. The matching delegates set the handler
' signatures, so each handler receives a sender and one of these argument objects. Option Strict
' Off allows implicit narrowing and late binding across the file, while Option Explicit On still
' requires declared variables.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gov.ixdezo.ofmpub
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_NhdIndexingEvt2metaUser
        Inherits waters_waters_NhdIndexingEvt2metaBase
        
        ''' <summary>
        ''' Backing store for comid. Because the property sets IsNullable to true, a Nullable with
        ''' no value is written as an element marked xsi:nil instead of being left out.
        ''' </summary>
        Private comidField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Backing store for duuid, with the same nil rule as comidField. Both fields hold no value
        ''' until the serializer or a caller assigns one.
        ''' </summary>
        Private duuidField As System.Nullable(Of Decimal)
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property comid() As System.Nullable(Of Decimal)
            Get
                ' Returns the stored value unchanged. Callers should test HasValue before reading
                ' Value, because an unset field holds no number.
                Return Me.comidField
            End Get
            Set
                ' XmlSerializer calls this setter while reading XML. An element marked nil arrives
                ' as an empty Nullable, and a number such as 12.5 arrives as a Nullable holding
                ' 12.5.
                Me.comidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property duuid() As System.Nullable(Of Decimal)
            Get
                ' Returns duuid without conversion. An empty Nullable here means the element was
                ' nil or was never set.
                Return Me.duuidField
            End Get
            Set
                ' Accepts any Decimal or an empty Nullable with no range check, so whatever value
                ' the XML carried is kept.
                Me.duuidField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(waters_waters_NhdIndexingOutputUser)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ofmpub.ixdezo.gov/WATERSWebServices/OWServices.wsdl/types/")>  _
    Public Class waters_waters_NhdIndexingOutputBase
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class eventIndexingServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw outputs of the finished call. Only element 0 is ever read, and it is expected to be
        ''' the deserialized return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly can build these arguments. The handler
        ''' receives them once the call has ended.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores the exception, the cancellation flag and the user state.
            ' RaiseExceptionIfNecessary and the Error, Cancelled and UserState properties read
            ' them later.
            MyBase.New(exception, cancelled, userState)
            ' Keeps a reference to the caller's array rather than a copy, so later writes to that
            ' array are visible through Result.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NhdIndexingOutputUser
            Get
                ' Must run before the array is indexed. If Error is set it throws a
                ' TargetInvocationException wrapping that error, and if only Cancelled is true it
                ' throws InvalidOperationException, so a failed or cancelled call never reaches
                ' the cast.
                Me.RaiseExceptionIfNecessary
                ' CType converts element 0 to the indexing output type. A Nothing element gives
                ' Nothing, an element of another type throws InvalidCastException, and an empty
                ' array throws IndexOutOfRangeException.
                Return CType(Me.results(0),waters_waters_NhdIndexingOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class eventIndexingServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same single-slot layout as the non-simple indexing arguments. Element 0 carries the
        ''' returned object.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Takes the output array together with the completion details, and construction is limited
        ''' to this assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NhdIndexingOutputUser
            Get
                ' Throws instead of returning when the call failed or was cancelled. For example,
                ' an error stored by the base class surfaces as the InnerException of a
                ' TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                ' Yields the same output type as eventIndexingServiceCompletedEventArgs, so
                ' handlers for both events can share code that consumes
                ' waters_waters_NhdIndexingOutputUser.
                Return CType(Me.results(0),waters_waters_NhdIndexingOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class identifyServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the identify call's outputs. Result reads only the first slot of this array.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stores the array as passed, with no null or length check at construction time. Any
            ' problem appears only when Result is read.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_IdentifyServiceOutputUser
            Get
                ' Reading Result after an error or a cancellation throws here, so handlers should
                ' check Error and Cancelled first if they want to avoid exceptions.
                Me.RaiseExceptionIfNecessary
                ' Casts the first output to waters_waters_IdentifyServiceOutputUser. With Option
                ' Strict Off the cast is checked at run time, not at compile time.
                Return CType(Me.results(0),waters_waters_IdentifyServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class identifyServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple identify variant, laid out like the identifyService
        ''' arguments.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_IdentifyServiceOutputUser
            Get
                ' Guards the cast below: nothing is returned unless Error is Nothing and Cancelled
                ' is False.
                Me.RaiseExceptionIfNecessary
                ' Returns the same type as identifyServiceCompletedEventArgs.Result, so both
                ' completion paths hand back waters_waters_IdentifyServiceOutputUser.
                Return CType(Me.results(0),waters_waters_IdentifyServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nameServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the name call, where only index 0 is consumed.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Reference assignment only: the arguments object and the caller share one array.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NamesrvOutputUser
            Get
                ' A recorded error or cancellation becomes an exception at this point rather than
                ' producing a Nothing result.
                Me.RaiseExceptionIfNecessary
                ' Unboxes element 0 as waters_waters_NamesrvOutputUser. A mismatched type fails
                ' with InvalidCastException while the property is being read.
                Return CType(Me.results(0),waters_waters_NamesrvOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nameServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple name variant, which carries the same result type as
        ''' nameServiceCompletedEventArgs.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NamesrvOutputUser
            Get
                ' Same guard as the other name arguments: Error wins over Cancelled, so an errored
                ' and cancelled call throws the wrapped error.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is cast to waters_waters_NamesrvOutputUser. If it holds Nothing,
                ' Result is Nothing and no exception is raised.
                Return CType(Me.results(0),waters_waters_NamesrvOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class navigationServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the navigation call. A one-element array whose first slot holds the
        ''' navigation output is enough for Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array directly. Replacing element 0 afterwards would change what
            ' Result returns.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_UpdnObjnavigationoutputUser
            Get
                ' Raises the stored failure before the array is touched, so results is never
                ' indexed for a failed call.
                Me.RaiseExceptionIfNecessary
                ' Converts the first output to waters_waters_UpdnObjnavigationoutputUser, a
                ' different type from the upstream and downstream arguments further on.
                Return CType(Me.results(0),waters_waters_UpdnObjnavigationoutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class navigationServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple navigation variant, read only at index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_UpdnObjnavigationoutputUser
            Get
                ' Prevents Result from returning data when the call failed or was cancelled by
                ' throwing instead.
                Me.RaiseExceptionIfNecessary
                ' Returns the same navigation output type as
                ' navigationServiceCompletedEventArgs.Result.
                Return CType(Me.results(0),waters_waters_UpdnObjnavigationoutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class pointIndexingServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the point indexing call, where Result reads the first slot.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stores the array reference. No validation happens here, so an empty array fails only
            ' when Result is read.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NhdPointIndexingOutputUser
            Get
                ' Throws TargetInvocationException for a stored error or InvalidOperationException
                ' for a cancellation before any cast is attempted.
                Me.RaiseExceptionIfNecessary
                ' Casts to waters_waters_NhdPointIndexingOutputUser, which is a different type
                ' from the NhdIndexingOutputUser returned by the event indexing arguments.
                Return CType(Me.results(0),waters_waters_NhdPointIndexingOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class pointIndexingServiceSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple point indexing variant.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_NhdPointIndexingOutputUser
            Get
                ' The same error and cancellation guard as the other arguments, evaluated on every
                ' read of Result.
                Me.RaiseExceptionIfNecessary
                ' Returns the point indexing output type shared with
                ' pointIndexingServiceCompletedEventArgs.
                Return CType(Me.results(0),waters_waters_NhdPointIndexingOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersGeomServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the geometry call. Result reads element 0 only.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                ' Throws for failed or cancelled calls, so Result is only reached after a
                ' successful completion.
                Me.RaiseExceptionIfNecessary
                ' Casts to waters_waters_TotalWatersServiceOutputUser, the type that all five
                ' totalWaters argument classes in this namespace return.
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceBbCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the Bb call. Its layout matches the geometry variant.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                ' Error takes precedence over Cancelled when both are set, as with every argument
                ' class here.
                Me.RaiseExceptionIfNecessary
                ' Gives back the shared totalWaters output type, so one handler body can process
                ' the Bb and geometry results alike.
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceBbSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple Bb variant, whose result sits at index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                ' Turns a recorded failure into an exception before indexing.
                Me.RaiseExceptionIfNecessary
                ' Returns the same waters_waters_TotalWatersServiceOutputUser as the other
                ' totalWaters arguments.
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceShfCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the Shf call.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                ' A handler that reads Result for a cancelled Shf call receives an
                ' InvalidOperationException here.
                Me.RaiseExceptionIfNecessary
                ' Casts the first slot to the shared totalWaters output type. A Nothing first slot
                ' yields Nothing.
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class totalWatersServiceShfSimplCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the shortened Shf simple variant, whose class name differs in spelling
        ''' but whose layout is the same.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_TotalWatersServiceOutputUser
            Get
                ' Same guard before indexing: no array access happens after an error or a
                ' cancellation.
                Me.RaiseExceptionIfNecessary
                ' Returns the totalWaters output type, like the Shf arguments above.
                Return CType(Me.results(0),waters_waters_TotalWatersServiceOutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamDownstreamServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the upstream and downstream call, read only at index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                ' Throws the wrapped error or a cancellation exception before the array is used.
                Me.RaiseExceptionIfNecessary
                ' Casts to waters_waters_UpdnObjoutputUser, the type shared by the three upstream
                ' and downstream argument classes.
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamDownstreamSrvSimpleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Output array for the simple upstream and downstream variant.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                ' Rechecks the completion state on each read, so a stored error throws every time
                ' Result is accessed.
                Me.RaiseExceptionIfNecessary
                ' Returns the same waters_waters_UpdnObjoutputUser as
                ' upstreamDownstreamServiceCompletedEventArgs.
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class upstreamdownstreamCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Outputs of the call whose event name differs from upstreamDownstreamService only in
        ''' letter case. Only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Shares the caller's array reference, as in every argument class in this namespace.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As waters_waters_UpdnObjoutputUser
            Get
                ' A failed or cancelled call throws here rather than returning data.
                Me.RaiseExceptionIfNecessary
                ' Casts the first output to waters_waters_UpdnObjoutputUser, matching the two
                ' upstream and downstream classes above.
                Return CType(Me.results(0),waters_waters_UpdnObjoutputUser)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub eventIndexingServiceCompletedEventHandler(ByVal sender As Object, ByVal e As eventIndexingServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub eventIndexingServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As eventIndexingServiceSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub identifyServiceCompletedEventHandler(ByVal sender As Object, ByVal e As identifyServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub identifyServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As identifyServiceSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub nameServiceCompletedEventHandler(ByVal sender As Object, ByVal e As nameServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub nameServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As nameServiceSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub navigationServiceCompletedEventHandler(ByVal sender As Object, ByVal e As navigationServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub navigationServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As navigationServiceSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub pointIndexingServiceCompletedEventHandler(ByVal sender As Object, ByVal e As pointIndexingServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub pointIndexingServiceSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As pointIndexingServiceSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub totalWatersGeomServiceCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersGeomServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub totalWatersServiceBbCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceBbCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub totalWatersServiceBbSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceBbSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub totalWatersServiceShfCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceShfCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub totalWatersServiceShfSimplCompletedEventHandler(ByVal sender As Object, ByVal e As totalWatersServiceShfSimplCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub upstreamDownstreamServiceCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamDownstreamServiceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub upstreamDownstreamSrvSimpleCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamDownstreamSrvSimpleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub upstreamdownstreamCompletedEventHandler(ByVal sender As Object, ByVal e As upstreamdownstreamCompletedEventArgs)
    
End Namespace
