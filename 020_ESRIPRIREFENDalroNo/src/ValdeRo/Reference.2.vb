' Wraps the outcomes of asynchronous web-service calls in typed completion objects that
' completed-event handlers can read. Every class here takes the raw object array returned for one
' operation, together with any exception, the cancelled flag and the caller's user state, and
' hands the last three to AsyncCompletedEventArgs. Its Result property (and, in one class, a
' second property) first calls RaiseExceptionIfNecessary, so a failed or cancelled call throws
' instead of yielding a value. It then casts a fixed slot of the array to that operation's return
' type. The constructors are Friend, so only code in the same assembly can build these objects;
' callers elsewhere only read them.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ValdeRo

    ''' <summary>
    ''' The attributes make the debugger step over these members and make design tools open the
    ''' class as plain code rather than a visual designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDefaultMapNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the reference to the caller's array, not a copy, so later changes to that array's
        ''' elements show through Result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend restricts construction to this assembly; the results array is expected to have
        ''' its return value at index 0.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception, cancelled flag and user state, which
            ' RaiseExceptionIfNecessary and the Error, Cancelled and UserState properties later
            ' read.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled; only a successful call reaches
                ' the cast below.
                Me.RaiseExceptionIfNecessary
                ' CType from Object uses the runtime string conversion, so Nothing in slot 0 comes
                ' back as Nothing and a non-string value is turned into its text.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same shape as the other classes, but Result is an Integer, so the value is unboxed from slot
    ''' 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureCount2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' A Nothing results array is accepted here and only fails, with a NullReferenceException,
        ''' when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Converting Nothing to Integer yields 0, so an empty slot reads as a count of
                ' zero rather than throwing.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result exposes an array of MapServerIdentifyResult taken whole from slot 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IdentifyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As MapServerIdentifyResult()
            Get
                Me.RaiseExceptionIfNecessary
                ' A reference conversion: Nothing stays Nothing, an object of another type throws
                ' InvalidCastException, and every read returns the same array instance.
                Return CType(Me.results(0),MapServerIdentifyResult())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for a call that returns a single Boolean.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IsFixedScaleMapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Converting Nothing to Boolean yields False, so an empty slot reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result hands back the legend array stored in slot 0 without copying it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLegendInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As MapServerLegendInfo()
            Get
                Me.RaiseExceptionIfNecessary
                ' Array cast: a wrong element type in slot 0 throws InvalidCastException on read,
                ' not at construction.
                Return CType(Me.results(0),MapServerLegendInfo())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The only class here that reads two slots: slot 0 becomes Result and slot 1 becomes
    ''' ScreenYValues, so the results array must hold at least two elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class FromMapPointsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' For example, with results = {xs, ys}, Result returns xs and ScreenYValues returns ys,
        ''' each as the same array instance stored by the constructor.
        ''' </summary>
        Public ReadOnly Property Result() As Integer()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer())
            End Get
        End Property

        ''' <summary>
        ''' This property repeats the error check, so a failed or cancelled call throws from either
        ''' property, whichever is read first.
        ''' </summary>
        Public ReadOnly Property ScreenYValues() As Integer()
            Get
                Me.RaiseExceptionIfNecessary
                ' With a one-element results array this read throws IndexOutOfRangeException even
                ' though Result succeeds.
                Return CType(Me.results(1),Integer())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose single result is a CacheDescriptionInfo object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCacheDescriptionInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CacheDescriptionInfo
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored object itself, so changes made through it are seen by every
                ' later read of Result.
                Return CType(Me.results(0),CacheDescriptionInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result is raw bytes; nothing here checks their length or format.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetMapTileCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                ' The byte array is not copied; editing it in one handler changes what any later
                ' reader of Result sees.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same shape as the map-tile class but a distinct type, so handlers for the two operations
    ''' receive different argument types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLayerTileCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing in slot 0 is passed through as Nothing, so callers should check for it
                ' before using the bytes.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose single result is a MapServerInfo object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetServerInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As MapServerInfo
            Get
                Me.RaiseExceptionIfNecessary
                ' Reference conversion: a Nothing slot yields Nothing rather than throwing.
                Return CType(Me.results(0),MapServerInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for a call returning one Integer count.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetMapCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' A boxed Integer 7 in slot 0 unboxes to 7; Nothing converts to 0.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Identical in layout to the QueryFeatureCount2 class; only the class name differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class QueryFeatureCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Reads only slot 0; any further elements in the array are ignored.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result is a PropertySet taken from slot 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetServiceConfigurationInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As PropertySet
            Get
                Me.RaiseExceptionIfNecessary
                ' A slot holding an object of another type throws InvalidCastException here, after
                ' the error check has passed.
                Return CType(Me.results(0),PropertySet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose single result is a CacheControlInfo object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCacheControlInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CacheControlInfo
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast happens on every read, not once at construction, so each access repeats
                ' both the error check and the conversion.
                Return CType(Me.results(0),CacheControlInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for a call returning a single Boolean flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HasSingleFusedMapCacheCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' As with the other Boolean result, Nothing in slot 0 reads as False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for a call returning one string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCacheNameCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing in slot 0 reads as Nothing, so callers cannot tell an absent value from
                ' one stored as Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result is a Double unboxed from slot 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ComputeScaleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Double
            Get
                Me.RaiseExceptionIfNecessary
                ' The runtime conversion widens other numeric types: a boxed Double 24000.0 reads
                ' as 24000.0, a boxed Integer 5 reads as 5.0, and Nothing reads as 0.0.
                Return CType(Me.results(0),Double)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result is an array of MapServerFindResult stored whole in slot 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class FindCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As MapServerFindResult()
            Get
                Me.RaiseExceptionIfNecessary
                ' The returned array may be Nothing or empty; neither case is checked here.
                Return CType(Me.results(0),MapServerFindResult())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose single result is a MapImage object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ExportMapImageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading Result is the point where a failed or cancelled call surfaces as an exception;
        ''' the cast then returns the stored MapImage reference.
        ''' </summary>
        Public ReadOnly Property Result() As MapImage
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),MapImage)
            End Get
        End Property
    End Class
End Namespace
