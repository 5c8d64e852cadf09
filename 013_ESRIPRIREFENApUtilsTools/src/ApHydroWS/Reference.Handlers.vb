' The completion delegates and result classes of the web service proxy in Reference.vb, which
' names them without declaring them (written from the proxy's own callers).
Namespace ApHydroWS
    ''' <summary>
    ''' Each delegate's second parameter is the matching result class, so a handler reads the typed
    ''' results without casting the raw array itself.
    ''' </summary>
    Public Delegate Sub HelloWorldCompletedEventHandler(ByVal sender As Object, ByVal e As HelloWorldCompletedEventArgs)
    Public Delegate Sub pApXMLMgrCompletedEventHandler(ByVal sender As Object, ByVal e As pApXMLMgrCompletedEventArgs)
    Public Delegate Sub GetDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSetCompletedEventArgs)
    Public Delegate Sub DBTableExistsCompletedEventHandler(ByVal sender As Object, ByVal e As DBTableExistsCompletedEventArgs)
    Public Delegate Sub DBFieldExistsCompletedEventHandler(ByVal sender As Object, ByVal e As DBFieldExistsCompletedEventArgs)
    Public Delegate Sub DownloadDataCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs)
    Public Delegate Sub DownloadCartCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadCartCompletedEventArgs)
    Public Delegate Sub GetDateTimeCompletedEventHandler(ByVal sender As Object, ByVal e As GetDateTimeCompletedEventArgs)

    ' The results of the asynchronous calls: the return value first, then each ByRef value.
    Public Class ProxyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        ''' <summary>
        ''' This array holds the call's values by position. It is set once by the constructor and
        ''' only read afterwards, through Item, by the subclasses' properties.
        ''' </summary>
        Protected results() As Object
        ''' <summary>
        ''' Friend keeps construction inside this assembly. The exception and cancelled flag go to
        ''' the base class, which uses them when a result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Every typed property reads through here, so reading any result of a failed or cancelled
        ''' call throws instead of returning a value. The base RaiseExceptionIfNecessary wraps a
        ''' failure in a TargetInvocationException and reports a cancellation as an
        ''' InvalidOperationException. If the array is shorter than the requested index, the read
        ''' throws IndexOutOfRangeException.
        ''' </summary>
        Protected Function Item(ByVal i As Integer) As Object
            Me.RaiseExceptionIfNecessary()
            Return Me.results(i)
        End Function
    End Class
    Public Class GetDataSetCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' If the service returned no data set, this yields Nothing rather than throwing.
                Return CType(Item(0), System.Data.DataSet)
            End Get
        End Property
        Public ReadOnly Property sMsg() As String
            Get
                ' Index 1 is the call's first ByRef value, placed after the return value at index
                ' 0.
                Return CType(Item(1), String)
            End Get
        End Property
    End Class
    Public Class DBTableExistsCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Boolean
            Get
                ' If slot 0 holds Nothing, CType returns False. A missing answer therefore reads
                ' the same as "does not exist".
                Return CType(Item(0), Boolean)
            End Get
        End Property
    End Class
    Public Class DBFieldExistsCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Boolean
            Get
                ' The same Nothing-to-False conversion applies here as in
                ' DBTableExistsCompletedEventArgs.
                Return CType(Item(0), Boolean)
            End Get
        End Property
    End Class
    Public Class DownloadDataCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Integer
            Get
                ' If slot 0 holds Nothing, the result converts to 0. For results {0, "u", "m"},
                ' Result is 0, sUrlData is "u" and sMsg is "m".
                Return CType(Item(0), Integer)
            End Get
        End Property
        Public ReadOnly Property sUrlData() As String
            Get
                ' Slot 1 holds the first ByRef value and slot 2 the second. If the proxy's
                ' parameter order changes, these indexes must change with it.
                Return CType(Item(1), String)
            End Get
        End Property
        Public ReadOnly Property sMsg() As String
            Get
                Return CType(Item(2), String)
            End Get
        End Property
    End Class
    Public Class DownloadCartCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As Integer
            Get
                ' Slot 0 is converted to Integer the same way as in
                ' DownloadDataCompletedEventArgs, so Nothing reads as 0.
                Return CType(Item(0), Integer)
            End Get
        End Property
        Public ReadOnly Property sInfo() As String
            Get
                ' The order matches the call's ByRef parameters: the info value at index 1, then
                ' the message at index 2.
                Return CType(Item(1), String)
            End Get
        End Property
        Public ReadOnly Property sMsg() As String
            Get
                Return CType(Item(2), String)
            End Get
        End Property
    End Class
    Public Class GetDateTimeCompletedEventArgs
        Inherits ProxyCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
        Public ReadOnly Property Result() As String
            Get
                ' Only slot 0 is read, because this call has no ByRef values. A Nothing result
                ' stays Nothing.
                Return CType(Item(0), String)
            End Get
        End Property
    End Class
End Namespace
