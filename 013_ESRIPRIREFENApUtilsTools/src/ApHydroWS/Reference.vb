' Client-side proxy for a SOAP web service in the "HydroViewer" XML namespace. HydroOp exposes
' each remote operation three ways: a blocking method that calls Invoke and unpacks the returned
' object array, and a pair of Async overloads that call InvokeAsync. When an async call finishes,
' its completion callback wraps the framework's InvokeCompletedEventArgs in an operation-specific
' event-args class and raises a matching event. The endpoint comes from application settings, and
' the Url and UseDefaultCredentials properties are shadowed so that leaving a localhost endpoint
' drops default credentials unless the caller chose them. ApXmlMgr is the XML-serializable shape
' returned by pApXMLMgr.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ApHydroWS
    
    ''' <summary>
    ''' Binds to the "HydroOpSoap" binding in the "HydroViewer" namespace; the SOAP actions and
    ''' request/response element namespaces on every operation below use that same namespace, so a
    ''' change on the service side must be mirrored in all the attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="HydroOpSoap", [Namespace]:="HydroViewer")>  _
    Public Class HydroOp
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields is created on the first async call of its operation and
        ''' reused afterwards, so repeated async calls do not allocate a new delegate each time.
        ''' </summary>
        Private HelloWorldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private pApXMLMgrOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DBTableExistsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DBFieldExistsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DownloadDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DownloadCartOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDateTimeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor turned on default credentials for a localhost endpoint
        ''' and the caller has not assigned UseDefaultCredentials since; the Url setter reads it to
        ''' decide whether it may switch those credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint is read from the ApUtilsTools_ApHydroWS_HydroOp application setting,
            ' and the assignment goes through the shadowed Url setter below rather than the base
            ' property.
            Me.Url = My.MySettings.Default.ApUtilsTools_ApHydroWS_HydroOp
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the shadowed setter does not mark the
                    ' credentials as explicitly set.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller chose a value.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even one that repeats the current value, marks the choice as
                ' explicit, so later Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The completion events fire only for the Async methods and only when at least one handler
        ''' is attached; results of an async call with no subscriber are discarded.
        ''' </summary>
        Public Event HelloWorldCompleted As HelloWorldCompletedEventHandler
        
        Public Event pApXMLMgrCompleted As pApXMLMgrCompletedEventHandler
        
        Public Event GetDataSetCompleted As GetDataSetCompletedEventHandler
        
        Public Event DBTableExistsCompleted As DBTableExistsCompletedEventHandler
        
        Public Event DBFieldExistsCompleted As DBFieldExistsCompletedEventHandler
        
        Public Event DownloadDataCompleted As DownloadDataCompletedEventHandler
        
        Public Event DownloadCartCompleted As DownloadCartCompletedEventHandler
        
        Public Event GetDateTimeCompleted As GetDateTimeCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped style: the operation name becomes the wrapper element and
        ''' parameters become child elements in the "HydroViewer" namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/HelloWorld", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HelloWorld() As String
            ' An empty argument array sends no parameters; the first element of the returned array
            ' is the operation's return value.
            Dim results() As Object = Me.Invoke("HelloWorld", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub HelloWorldAsync()
            Me.HelloWorldAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is handed back in the completed event args and identifies the call to
        ''' CancelAsync, so callers running several calls at once should pass a distinct object for
        ''' each.
        ''' </summary>
        Public Overloads Sub HelloWorldAsync(ByVal userState As Object)
            If (Me.HelloWorldOperationCompleted Is Nothing) Then
                Me.HelloWorldOperationCompleted = AddressOf Me.OnHelloWorldOperationCompleted
            End If
            Me.InvokeAsync("HelloWorld", New Object(-1) {}, Me.HelloWorldOperationCompleted, userState)
        End Sub
        
        Private Sub OnHelloWorldOperationCompleted(ByVal arg As Object)
            ' HelloWorldCompletedEvent is the hidden delegate field Visual Basic creates for the
            ' HelloWorldCompleted event; it is Nothing when no handler is attached. The cast is
            ' valid because InvokeAsync passes an InvokeCompletedEventArgs to this callback.
            If (Not (Me.HelloWorldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HelloWorldCompleted(Me, New HelloWorldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/pApXMLMgr", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function pApXMLMgr() As ApXmlMgr
            Dim results() As Object = Me.Invoke("pApXMLMgr", New Object(-1) {})
            Return CType(results(0),ApXmlMgr)
        End Function
        
        Public Overloads Sub pApXMLMgrAsync()
            Me.pApXMLMgrAsync(Nothing)
        End Sub
        
        Public Overloads Sub pApXMLMgrAsync(ByVal userState As Object)
            If (Me.pApXMLMgrOperationCompleted Is Nothing) Then
                Me.pApXMLMgrOperationCompleted = AddressOf Me.OnpApXMLMgrOperationCompleted
            End If
            Me.InvokeAsync("pApXMLMgr", New Object(-1) {}, Me.pApXMLMgrOperationCompleted, userState)
        End Sub
        
        Private Sub OnpApXMLMgrOperationCompleted(ByVal arg As Object)
            If (Not (Me.pApXMLMgrCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent pApXMLMgrCompleted(Me, New pApXMLMgrCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' sMsg is ByRef: its current value is sent to the service and is then overwritten with the
        ''' string the service returns.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/GetDataSet", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDataSet(ByVal sProvider As String, ByVal sCon As String, ByVal sSQL As String, ByRef sMsg As String) As System.Data.DataSet
            ' The response array holds the return value first, followed by the ByRef values in
            ' parameter order, so index 0 is the DataSet and index 1 is the new sMsg.
            Dim results() As Object = Me.Invoke("GetDataSet", New Object() {sProvider, sCon, sSQL, sMsg})
            sMsg = CType(results(1),String)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' The async form takes sMsg by value; any message the service returns reaches the caller
        ''' only through the GetDataSetCompleted event arguments.
        ''' </summary>
        Public Overloads Sub GetDataSetAsync(ByVal sProvider As String, ByVal sCon As String, ByVal sSQL As String, ByVal sMsg As String)
            Me.GetDataSetAsync(sProvider, sCon, sSQL, sMsg, Nothing)
        End Sub
        
        Public Overloads Sub GetDataSetAsync(ByVal sProvider As String, ByVal sCon As String, ByVal sSQL As String, ByVal sMsg As String, ByVal userState As Object)
            If (Me.GetDataSetOperationCompleted Is Nothing) Then
                Me.GetDataSetOperationCompleted = AddressOf Me.OnGetDataSetOperationCompleted
            End If
            Me.InvokeAsync("GetDataSet", New Object() {sProvider, sCon, sSQL, sMsg}, Me.GetDataSetOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDataSetCompleted(Me, New GetDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a factory type, a connection string and a table name, and converts the first
        ''' response element to Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/DBTableExists", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBTableExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String) As Boolean
            Dim results() As Object = Me.Invoke("DBTableExists", New Object() {sFactoryType, sConn, TableName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub DBTableExistsAsync(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String)
            Me.DBTableExistsAsync(sFactoryType, sConn, TableName, Nothing)
        End Sub
        
        Public Overloads Sub DBTableExistsAsync(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal userState As Object)
            If (Me.DBTableExistsOperationCompleted Is Nothing) Then
                Me.DBTableExistsOperationCompleted = AddressOf Me.OnDBTableExistsOperationCompleted
            End If
            Me.InvokeAsync("DBTableExists", New Object() {sFactoryType, sConn, TableName}, Me.DBTableExistsOperationCompleted, userState)
        End Sub
        
        Private Sub OnDBTableExistsOperationCompleted(ByVal arg As Object)
            If (Not (Me.DBTableExistsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DBTableExistsCompleted(Me, New DBTableExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same pattern as DBTableExists, with one more argument, FieldName.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/DBFieldExists", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBFieldExists(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal FieldName As String) As Boolean
            Dim results() As Object = Me.Invoke("DBFieldExists", New Object() {sFactoryType, sConn, TableName, FieldName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub DBFieldExistsAsync(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal FieldName As String)
            Me.DBFieldExistsAsync(sFactoryType, sConn, TableName, FieldName, Nothing)
        End Sub
        
        Public Overloads Sub DBFieldExistsAsync(ByVal sFactoryType As String, ByVal sConn As String, ByVal TableName As String, ByVal FieldName As String, ByVal userState As Object)
            If (Me.DBFieldExistsOperationCompleted Is Nothing) Then
                Me.DBFieldExistsOperationCompleted = AddressOf Me.OnDBFieldExistsOperationCompleted
            End If
            Me.InvokeAsync("DBFieldExists", New Object() {sFactoryType, sConn, TableName, FieldName}, Me.DBFieldExistsOperationCompleted, userState)
        End Sub
        
        Private Sub OnDBFieldExistsOperationCompleted(ByVal arg As Object)
            If (Not (Me.DBFieldExistsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DBFieldExistsCompleted(Me, New DBFieldExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two ByRef outputs follow the four inputs, and both are sent to the service with their
        ''' current values as well as returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/DownloadData", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DownloadData(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByRef sUrlData As String, ByRef sMsg As String) As Integer
            ' Response layout is index 0 for the Integer result, index 1 for sUrlData and index 2
            ' for sMsg, matching the order of the ByRef parameters. Reordering the parameters
            ' would silently swap the outputs.
            Dim results() As Object = Me.Invoke("DownloadData", New Object() {UserName, CartName, Email, sXML, sUrlData, sMsg})
            sUrlData = CType(results(1),String)
            sMsg = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub DownloadDataAsync(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByVal sUrlData As String, ByVal sMsg As String)
            Me.DownloadDataAsync(UserName, CartName, Email, sXML, sUrlData, sMsg, Nothing)
        End Sub
        
        ''' <summary>
        ''' sUrlData and sMsg are passed ByVal here, so the async caller sees their new values only
        ''' through the DownloadDataCompleted event arguments.
        ''' </summary>
        Public Overloads Sub DownloadDataAsync(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByVal sUrlData As String, ByVal sMsg As String, ByVal userState As Object)
            If (Me.DownloadDataOperationCompleted Is Nothing) Then
                Me.DownloadDataOperationCompleted = AddressOf Me.OnDownloadDataOperationCompleted
            End If
            Me.InvokeAsync("DownloadData", New Object() {UserName, CartName, Email, sXML, sUrlData, sMsg}, Me.DownloadDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnDownloadDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.DownloadDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DownloadDataCompleted(Me, New DownloadDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Mirrors DownloadData, with sInfo in place of sUrlData; results(1) feeds sInfo and
        ''' results(2) feeds sMsg.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/DownloadCart", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DownloadCart(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByRef sInfo As String, ByRef sMsg As String) As Integer
            Dim results() As Object = Me.Invoke("DownloadCart", New Object() {UserName, CartName, Email, sXML, sInfo, sMsg})
            sInfo = CType(results(1),String)
            sMsg = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub DownloadCartAsync(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByVal sInfo As String, ByVal sMsg As String)
            Me.DownloadCartAsync(UserName, CartName, Email, sXML, sInfo, sMsg, Nothing)
        End Sub
        
        Public Overloads Sub DownloadCartAsync(ByVal UserName As String, ByVal CartName As String, ByVal Email As String, ByVal sXML As String, ByVal sInfo As String, ByVal sMsg As String, ByVal userState As Object)
            If (Me.DownloadCartOperationCompleted Is Nothing) Then
                Me.DownloadCartOperationCompleted = AddressOf Me.OnDownloadCartOperationCompleted
            End If
            Me.InvokeAsync("DownloadCart", New Object() {UserName, CartName, Email, sXML, sInfo, sMsg}, Me.DownloadCartOperationCompleted, userState)
        End Sub
        
        Private Sub OnDownloadCartOperationCompleted(ByVal arg As Object)
            If (Not (Me.DownloadCartCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DownloadCartCompleted(Me, New DownloadCartCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns the service's reply as a String; the value is not parsed
        ''' into a DateTime here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("HydroViewer/GetDateTime", RequestNamespace:="HydroViewer", ResponseNamespace:="HydroViewer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDateTime() As String
            Dim results() As Object = Me.Invoke("GetDateTime", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetDateTimeAsync()
            Me.GetDateTimeAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetDateTimeAsync(ByVal userState As Object)
            If (Me.GetDateTimeOperationCompleted Is Nothing) Then
                Me.GetDateTimeOperationCompleted = AddressOf Me.OnGetDateTimeOperationCompleted
            End If
            Me.InvokeAsync("GetDateTime", New Object(-1) {}, Me.GetDateTimeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDateTimeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDateTimeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDateTimeCompleted(Me, New GetDateTimeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class; only a pending call started with the same userState object
        ''' is cancelled, and its completed event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URL whose host is "localhost" in any letter case and
        ''' whose port is 1024 or higher. Null or empty input returns False before parsing, while a
        ''' relative or malformed string makes the Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Shape the XmlSerializer uses to read the pApXMLMgr response. The XmlType namespace must
    ''' match the service schema, or the elements are not recognized and the properties stay
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1087.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="HydroViewer"),  _
     System.Serializable()>  _
    Public Class ApXmlMgr
        
        Private sXMLFileNameField As String
        
        ''' <summary>
        ''' XmlNode-typed properties receive whatever XML the service sends for that element as a
        ''' node tree, with no typed mapping.
        ''' </summary>
        Private xMLDocField As System.Xml.XmlNode
        
        Private dOMDocField As System.Xml.XmlNode
        
        ''' <summary>
        ''' sXMLFileName, XMLDoc and DOMDoc are plain pass-through properties; the serializer
        ''' matches them to response elements by their property names.
        ''' </summary>
        Public Property sXMLFileName() As String
            Get
                Return Me.sXMLFileNameField
            End Get
            Set
                Me.sXMLFileNameField = value
            End Set
        End Property
        
        Public Property XMLDoc() As System.Xml.XmlNode
            Get
                Return Me.xMLDocField
            End Get
            Set
                Me.xMLDocField = value
            End Set
        End Property
        
        Public Property DOMDoc() As System.Xml.XmlNode
            Get
                Return Me.dOMDocField
            End Get
            Set
                Me.dOMDocField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event arguments for HelloWorldCompleted, carrying the raw results array alongside the error,
    ''' cancellation flag and userState of the finished call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HelloWorldCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The response array copied from InvokeCompletedEventArgs.Results; only index 0, the
        ''' return value, is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the completion callback above, creates
        ''' these objects.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled, or a TargetInvocationException wrapping the error if it failed, so
                ' Result is only reached after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as HelloWorldCompletedEventArgs, except that Result is typed as the
    ''' deserialized ApXmlMgr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class pApXMLMgrCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As ApXmlMgr
            Get
                ' Must run before the array is read, because after a failed or cancelled call the
                ' results array may not hold a usable value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ApXmlMgr)
            End Get
        End Property
    End Class
End Namespace
