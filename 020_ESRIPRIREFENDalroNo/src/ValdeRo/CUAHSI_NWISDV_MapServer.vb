' Wraps a remote map service's SOAP operations as .NET methods. Each operation has a blocking
' function, which hands its arguments to the base class's Invoke and casts the first returned
' object, and an asynchronous pair, which starts the call through InvokeAsync with a cached
' callback that later raises a typed Completed event. The constructor reads the endpoint URL from
' application settings. The shadowed Url and UseDefaultCredentials properties share one flag, so
' default credentials that were switched on automatically for a localhost endpoint are switched
' off when the URL moves to another host, unless the caller chose credentials explicitly. All
' operations share the base protocol's URL, credentials and connection settings, so changing them
' affects every later call.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ValdeRo

    ''' <summary>
    ''' The binding attribute names the WSDL binding and the schema namespace that every operation
    ''' below serializes into. The XmlInclude entries register Patch, Element and arrays of
    ''' PropertySetProperty with the XmlSerializer, so instances of them can be written and read
    ''' where a member is declared with a base or Object type. DebuggerStepThrough makes the
    ''' debugger step over these members, and DesignerCategory("code") keeps the class out of the
    ''' component designer. Inheriting SoapHttpClientProtocol supplies Invoke, InvokeAsync,
    ''' CancelAsync and the URL and credential plumbing that every member relies on.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MapServerBinding", [Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Patch)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Element)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PropertySetProperty()))>  _
    Public Class CUAHSI_NWISDV_MapServer
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Holds the delegate that InvokeAsync calls back when a GetDocumentInfo request finishes.
        ''' It stays Nothing until the first GetDocumentInfoAsync call creates it, and later calls
        ''' reuse the same delegate. Each ...OperationCompleted field below follows this pattern for
        ''' the operation named in it.
        ''' </summary>
        Private GetDocumentInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private GetTileImageInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureData2OperationCompleted As System.Threading.SendOrPostCallback

        Private GetMapNameOperationCompleted As System.Threading.SendOrPostCallback

        Private GetSQLSyntaxInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private ExportScaleBarOperationCompleted As System.Threading.SendOrPostCallback

        Private GetVirtualCacheDirectoryOperationCompleted As System.Threading.SendOrPostCallback

        Private ComputeDistanceOperationCompleted As System.Threading.SendOrPostCallback

        Private GetSupportedImageReturnTypesOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureIDsOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureDataOperationCompleted As System.Threading.SendOrPostCallback

        Private ToMapPointsOperationCompleted As System.Threading.SendOrPostCallback

        Private GetTileCacheInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryHyperlinksOperationCompleted As System.Threading.SendOrPostCallback

        Private HasLayerCacheOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureIDs2OperationCompleted As System.Threading.SendOrPostCallback

        Private GetDefaultMapNameOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureCount2OperationCompleted As System.Threading.SendOrPostCallback

        Private IdentifyOperationCompleted As System.Threading.SendOrPostCallback

        Private IsFixedScaleMapOperationCompleted As System.Threading.SendOrPostCallback

        Private GetLegendInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private FromMapPointsOperationCompleted As System.Threading.SendOrPostCallback

        Private GetCacheDescriptionInfoOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' GetMapTile and GetLayerTile both return byte arrays but keep separate callback fields,
        ''' so a finished tile request only ever raises its own operation's event.
        ''' </summary>
        Private GetMapTileOperationCompleted As System.Threading.SendOrPostCallback

        Private GetLayerTileOperationCompleted As System.Threading.SendOrPostCallback

        Private GetServerInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private GetMapCountOperationCompleted As System.Threading.SendOrPostCallback

        Private QueryFeatureCountOperationCompleted As System.Threading.SendOrPostCallback

        Private GetServiceConfigurationInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private GetCacheControlInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private HasSingleFusedMapCacheOperationCompleted As System.Threading.SendOrPostCallback

        Private GetCacheNameOperationCompleted As System.Threading.SendOrPostCallback

        Private ComputeScaleOperationCompleted As System.Threading.SendOrPostCallback

        Private FindOperationCompleted As System.Threading.SendOrPostCallback

        Private ExportMapImageOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Is True once the credential mode is fixed, either by the caller through the
        ''' UseDefaultCredentials property or by the constructor for a non-local URL. Is False only
        ''' while default credentials were switched on automatically for a local endpoint. The Url
        ''' setter reads it to decide whether it may switch them off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <summary>
        ''' Picks the endpoint and the initial credential mode. The settings value goes through the
        ''' shadowing Url setter, whose guard can only clear credentials if the previous base URL
        ''' was already local.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url rather than MyBase.Url sends the value through the
            ' shadowing setter below. A malformed settings value would throw from
            ' IsLocalFileSystemWebService on the next line.
            Me.Url = Global.ESRI.PRIREFEN.DalroNo.My.MySettings.Default.ESRI_PRIREFEN_DalroNo_ValdeRo_CUAHSI_NWISDV_MapServer
            ' For a localhost URL on port 1024 or above, default credentials are turned on
            ' automatically, and the flag is left False to record that this was not the caller's
            ' choice.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the previous line. Assigning through the shadowing
                ' UseDefaultCredentials setter has just set this flag to True, and resetting it
                ' here marks the choice as automatic, which is what later allows the Url setter to
                ' undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other URL fixes the flag at True, so later Url changes never touch
                ' credentials for this instance and UseDefaultCredentials keeps whatever the base
                ' class holds.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        ''' <summary>
        ''' Shadows the base Url so that a URL change can undo credentials that were enabled
        ''' automatically. Code that holds this object through a base-class reference sets the base
        ''' property directly and skips this check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when all three conditions hold: the current URL is
                ' local, nobody set UseDefaultCredentials explicitly, and the new URL is not
                ' local. Example: constructed with localhost on port 8080 (credentials on, flag
                ' False), then Url set to another host, so credentials go off. Moving back to
                ' localhost afterwards does not turn them on again, because this setter never sets
                ' them to True. Because AndAlso short-circuits, the new value is only parsed as a
                ' Uri when the first two conditions hold.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so that the explicit-choice flag stays
                    ' False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The URL is stored only after the check above has compared the old and new
                ' values, so swapping these steps would make the old-URL test see the new URL.
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Any assignment made through this class, True or False, counts as an explicit choice and
        ''' stops the Url setter from changing credentials from then on.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' The flag is set after the base assignment, and the constructor depends on this
                ' when it resets the flag on the very next line after its own assignment.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        ''' <summary>
        ''' Raised only from OnGetDocumentInfoOperationCompleted after a GetDocumentInfoAsync call
        ''' finishes, fails or is cancelled. InvokeAsync posts that completion through the
        ''' synchronization context captured when the call began, so in a UI application the
        ''' handlers run on the thread that started the call.
        ''' </summary>
        Public Event GetDocumentInfoCompleted As GetDocumentInfoCompletedEventHandler

        Public Event GetTileImageInfoCompleted As GetTileImageInfoCompletedEventHandler

        Public Event QueryFeatureData2Completed As QueryFeatureData2CompletedEventHandler

        Public Event GetMapNameCompleted As GetMapNameCompletedEventHandler

        Public Event GetSQLSyntaxInfoCompleted As GetSQLSyntaxInfoCompletedEventHandler

        Public Event ExportScaleBarCompleted As ExportScaleBarCompletedEventHandler

        Public Event GetVirtualCacheDirectoryCompleted As GetVirtualCacheDirectoryCompletedEventHandler

        Public Event ComputeDistanceCompleted As ComputeDistanceCompletedEventHandler

        Public Event GetSupportedImageReturnTypesCompleted As GetSupportedImageReturnTypesCompletedEventHandler

        Public Event QueryFeatureIDsCompleted As QueryFeatureIDsCompletedEventHandler

        Public Event QueryFeatureDataCompleted As QueryFeatureDataCompletedEventHandler

        Public Event ToMapPointsCompleted As ToMapPointsCompletedEventHandler

        Public Event GetTileCacheInfoCompleted As GetTileCacheInfoCompletedEventHandler

        Public Event QueryHyperlinksCompleted As QueryHyperlinksCompletedEventHandler

        Public Event HasLayerCacheCompleted As HasLayerCacheCompletedEventHandler

        Public Event QueryFeatureIDs2Completed As QueryFeatureIDs2CompletedEventHandler

        Public Event GetDefaultMapNameCompleted As GetDefaultMapNameCompletedEventHandler

        Public Event QueryFeatureCount2Completed As QueryFeatureCount2CompletedEventHandler

        ''' <summary>
        ''' Raised after an IdentifyAsync call. Its arguments wrap the same result array that the
        ''' blocking Identify would have cast to MapServerIdentifyResult().
        ''' </summary>
        Public Event IdentifyCompleted As IdentifyCompletedEventHandler

        Public Event IsFixedScaleMapCompleted As IsFixedScaleMapCompletedEventHandler

        Public Event GetLegendInfoCompleted As GetLegendInfoCompletedEventHandler

        ''' <summary>
        ''' FromMapPoints has an output array as well as a return value, and the async path has no
        ''' ByRef parameter, so handlers of this event receive both screen arrays through the
        ''' wrapped results.
        ''' </summary>
        Public Event FromMapPointsCompleted As FromMapPointsCompletedEventHandler

        Public Event GetCacheDescriptionInfoCompleted As GetCacheDescriptionInfoCompletedEventHandler

        ''' <summary>
        ''' Separate from GetLayerTileCompleted, so subscribers to one tile event never see
        ''' completions of the other operation.
        ''' </summary>
        Public Event GetMapTileCompleted As GetMapTileCompletedEventHandler

        Public Event GetLayerTileCompleted As GetLayerTileCompletedEventHandler

        Public Event GetServerInfoCompleted As GetServerInfoCompletedEventHandler

        Public Event GetMapCountCompleted As GetMapCountCompletedEventHandler

        Public Event QueryFeatureCountCompleted As QueryFeatureCountCompletedEventHandler

        Public Event GetServiceConfigurationInfoCompleted As GetServiceConfigurationInfoCompletedEventHandler

        Public Event GetCacheControlInfoCompleted As GetCacheControlInfoCompletedEventHandler

        Public Event HasSingleFusedMapCacheCompleted As HasSingleFusedMapCacheCompletedEventHandler

        Public Event GetCacheNameCompleted As GetCacheNameCompletedEventHandler

        Public Event ComputeScaleCompleted As ComputeScaleCompletedEventHandler

        Public Event FindCompleted As FindCompletedEventHandler

        Public Event ExportMapImageCompleted As ExportMapImageCompletedEventHandler

        ''' <summary>
        ''' The attribute sends an empty SOAPAction, uses literal schema-based encoding, and wraps
        ''' the parameters in an element named after the operation in the binding's namespace. The
        ''' return value is read from an unqualified element named Result. This operation takes no
        ''' arguments and returns a PropertySet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDocumentInfo() As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> PropertySet
            ' New Object(-1) {} is a zero-length array in VB (upper bound -1), so the request
            ' carries only the empty wrapper element. Invoke blocks until the reply arrives and
            ' throws a SoapException when the service returns a SOAP fault.
            Dim results() As Object = Me.Invoke("GetDocumentInfo", New Object(-1) {})
            ' Index 0 of the results holds the deserialized return value. Output parameters, when
            ' an operation has them, follow from index 1 (see FromMapPoints).
            Return CType(results(0),PropertySet)
        End Function

        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state, so handlers cannot tell this
        ''' call apart from other outstanding GetDocumentInfo calls by that value.
        ''' </summary>
        Public Overloads Sub GetDocumentInfoAsync()
            Me.GetDocumentInfoAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Starts the call without blocking. The callback delegate is created on first use and
        ''' cached, then InvokeAsync serializes the arguments and returns at once, and the result
        ''' arrives later through OnGetDocumentInfoOperationCompleted. A caller that wants to
        ''' identify the call in the event or cancel it through CancelAsync should pass a distinct
        ''' userState object.
        ''' </summary>
        Public Overloads Sub GetDocumentInfoAsync(ByVal userState As Object)
            ' The Nothing check means the delegate is built once per instance instead of on every
            ' call.
            If (Me.GetDocumentInfoOperationCompleted Is Nothing) Then
                Me.GetDocumentInfoOperationCompleted = AddressOf Me.OnGetDocumentInfoOperationCompleted
            End If
            ' The operation name must stay identical to the name of the blocking GetDocumentInfo
            ' method, because the base class uses it to find that attributed method and read its
            ' serialization metadata. Renaming one without the other breaks both call paths.
            Me.InvokeAsync("GetDocumentInfo", New Object(-1) {}, Me.GetDocumentInfoOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs that InvokeAsync produced and turns it into the
        ''' operation's typed event.
        ''' </summary>
        Private Sub OnGetDocumentInfoOperationCompleted(ByVal arg As Object)
            ' GetDocumentInfoCompletedEvent is the hidden backing delegate that VB creates for the
            ' event. Testing it skips building event arguments when nobody has subscribed.
            If (Not (Me.GetDocumentInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is the same object array a blocking Invoke would return. It is passed on
                ' together with the error (Nothing on success), the cancellation flag and the
                ' caller's user state, so handlers must look at the error and cancellation before
                ' reading the result.
                RaiseEvent GetDocumentInfoCompleted(Me, New GetDocumentInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One argument, MapName, goes out as an unqualified MapName element, and the reply is read
        ''' as TileImageInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTileImageInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> TileImageInfo
            ' Invoke pairs the values with the method's parameters by position, so the order
            ' inside this array must follow the parameter list exactly. This holds for every
            ' operation below.
            Dim results() As Object = Me.Invoke("GetTileImageInfo", New Object() {MapName})
            Return CType(results(0),TileImageInfo)
        End Function

        Public Overloads Sub GetTileImageInfoAsync(ByVal MapName As String)
            ' Forwards with Nothing as user state, leaving the MapName value unchanged.
            Me.GetTileImageInfoAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the GetTileImageInfo callback once, then queues the request with the same
        ''' single-element argument array the blocking version uses.
        ''' </summary>
        Public Overloads Sub GetTileImageInfoAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.GetTileImageInfoOperationCompleted Is Nothing) Then
                Me.GetTileImageInfoOperationCompleted = AddressOf Me.OnGetTileImageInfoOperationCompleted
            End If
            Me.InvokeAsync("GetTileImageInfo", New Object() {MapName}, Me.GetTileImageInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetTileImageInfoOperationCompleted(ByVal arg As Object)
            ' Does nothing when no handler is attached to GetTileImageInfoCompleted, so the result
            ' of an unobserved call is simply dropped.
            If (Not (Me.GetTileImageInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTileImageInfoCompleted(Me, New GetTileImageInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Unlike QueryFeatureData, this variant takes a whole LayerDescription instead of an
        ''' integer LayerID, adds QueryResultOptions, and returns a QueryResult instead of a
        ''' RecordSet. Each XML element is named after its parameter, because no element name is
        ''' given, so renaming a parameter changes what the service receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureData2(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerDescription As LayerDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryResultOptions As QueryResultOptions) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> QueryResult
            ' Positions 0 to 3 carry MapName, LayerDescription, QueryFilter and
            ' QueryResultOptions, the same order as the async version.
            Dim results() As Object = Me.Invoke("QueryFeatureData2", New Object() {MapName, LayerDescription, QueryFilter, QueryResultOptions})
            Return CType(results(0),QueryResult)
        End Function

        Public Overloads Sub QueryFeatureData2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter, ByVal QueryResultOptions As QueryResultOptions)
            ' The five-argument overload does the work, and this one only supplies Nothing for
            ' userState.
            Me.QueryFeatureData2Async(MapName, LayerDescription, QueryFilter, QueryResultOptions, Nothing)
        End Sub

        ''' <summary>
        ''' Uses its own cached callback, so QueryFeatureData2 completions never reach
        ''' QueryFeatureDataCompleted handlers.
        ''' </summary>
        Public Overloads Sub QueryFeatureData2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter, ByVal QueryResultOptions As QueryResultOptions, ByVal userState As Object)
            If (Me.QueryFeatureData2OperationCompleted Is Nothing) Then
                Me.QueryFeatureData2OperationCompleted = AddressOf Me.OnQueryFeatureData2OperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureData2", New Object() {MapName, LayerDescription, QueryFilter, QueryResultOptions}, Me.QueryFeatureData2OperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureData2OperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureData2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments carry the QueryResult still boxed in Results.
                RaiseEvent QueryFeatureData2Completed(Me, New QueryFeatureData2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Index is a value type, so it is always written into the request, including when it is 0.
        ''' The reply is a single string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMapName(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Index As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' The Integer is boxed into the argument array, and Invoke reads it back by position
            ' when it serializes the request.
            Dim results() As Object = Me.Invoke("GetMapName", New Object() {Index})
            ' CType to String is a direct reference conversion of the deserialized Result element.
            Return CType(results(0),String)
        End Function

        Public Overloads Sub GetMapNameAsync(ByVal Index As Integer)
            Me.GetMapNameAsync(Index, Nothing)
        End Sub

        ''' <summary>
        ''' The same lazy-callback pattern as the other operations, keyed to
        ''' GetMapNameOperationCompleted.
        ''' </summary>
        Public Overloads Sub GetMapNameAsync(ByVal Index As Integer, ByVal userState As Object)
            If (Me.GetMapNameOperationCompleted Is Nothing) Then
                Me.GetMapNameOperationCompleted = AddressOf Me.OnGetMapNameOperationCompleted
            End If
            Me.InvokeAsync("GetMapName", New Object() {Index}, Me.GetMapNameOperationCompleted, userState)
        End Sub

        Private Sub OnGetMapNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMapNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string name of the map reaches handlers inside the wrapped Results array.
                RaiseEvent GetMapNameCompleted(Me, New GetMapNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends MapName and LayerID in that order and returns an SQLSyntaxInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSQLSyntaxInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> SQLSyntaxInfo
            ' Two-element array. LayerID is boxed like Index in GetMapName.
            Dim results() As Object = Me.Invoke("GetSQLSyntaxInfo", New Object() {MapName, LayerID})
            Return CType(results(0),SQLSyntaxInfo)
        End Function

        Public Overloads Sub GetSQLSyntaxInfoAsync(ByVal MapName As String, ByVal LayerID As Integer)
            Me.GetSQLSyntaxInfoAsync(MapName, LayerID, Nothing)
        End Sub

        ''' <summary>
        ''' Queues GetSQLSyntaxInfo with the same two values. The callback is shared by every async
        ''' call of this operation on this instance.
        ''' </summary>
        Public Overloads Sub GetSQLSyntaxInfoAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal userState As Object)
            If (Me.GetSQLSyntaxInfoOperationCompleted Is Nothing) Then
                Me.GetSQLSyntaxInfoOperationCompleted = AddressOf Me.OnGetSQLSyntaxInfoOperationCompleted
            End If
            Me.InvokeAsync("GetSQLSyntaxInfo", New Object() {MapName, LayerID}, Me.GetSQLSyntaxInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetSQLSyntaxInfoOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler has subscribed to GetSQLSyntaxInfoCompleted.
            If (Not (Me.GetSQLSyntaxInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSQLSyntaxInfoCompleted(Me, New GetSQLSyntaxInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes five inputs in the order ScaleBar, MapDescription, MapDisplay, BackGroundColor,
        ''' ImageDescription and returns an ImageResult. The third element is named MapDisplay, not
        ''' MapImageDisplay as in other operations, because each element takes its name from its own
        ''' parameter, so the two spellings must not be unified in code.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExportScaleBar(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal ScaleBar As ScaleBar, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDisplay As ImageDisplay, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal BackGroundColor As Color, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal ImageDescription As ImageDescription) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ImageResult
            ' Five values in declaration order. Changing the order here without changing the
            ' parameters would send each object under the wrong element.
            Dim results() As Object = Me.Invoke("ExportScaleBar", New Object() {ScaleBar, MapDescription, MapDisplay, BackGroundColor, ImageDescription})
            Return CType(results(0),ImageResult)
        End Function

        ''' <summary>
        ''' Passes the same five inputs on, plus Nothing as user state.
        ''' </summary>
        Public Overloads Sub ExportScaleBarAsync(ByVal ScaleBar As ScaleBar, ByVal MapDescription As MapDescription, ByVal MapDisplay As ImageDisplay, ByVal BackGroundColor As Color, ByVal ImageDescription As ImageDescription)
            Me.ExportScaleBarAsync(ScaleBar, MapDescription, MapDisplay, BackGroundColor, ImageDescription, Nothing)
        End Sub

        ''' <summary>
        ''' Creates the ExportScaleBar callback on first use, then queues the request and returns
        ''' without waiting for the image.
        ''' </summary>
        Public Overloads Sub ExportScaleBarAsync(ByVal ScaleBar As ScaleBar, ByVal MapDescription As MapDescription, ByVal MapDisplay As ImageDisplay, ByVal BackGroundColor As Color, ByVal ImageDescription As ImageDescription, ByVal userState As Object)
            If (Me.ExportScaleBarOperationCompleted Is Nothing) Then
                Me.ExportScaleBarOperationCompleted = AddressOf Me.OnExportScaleBarOperationCompleted
            End If
            Me.InvokeAsync("ExportScaleBar", New Object() {ScaleBar, MapDescription, MapDisplay, BackGroundColor, ImageDescription}, Me.ExportScaleBarOperationCompleted, userState)
        End Sub

        Private Sub OnExportScaleBarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportScaleBarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers find the ImageResult as the first entry of the wrapped results.
                RaiseEvent ExportScaleBarCompleted(Me, New ExportScaleBarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends MapName and LayerID and returns a string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVirtualCacheDirectory(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Same two-value layout as GetSQLSyntaxInfo and GetCacheName, but a different
            ' operation name, so the request is routed to another service method.
            Dim results() As Object = Me.Invoke("GetVirtualCacheDirectory", New Object() {MapName, LayerID})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub GetVirtualCacheDirectoryAsync(ByVal MapName As String, ByVal LayerID As Integer)
            Me.GetVirtualCacheDirectoryAsync(MapName, LayerID, Nothing)
        End Sub

        ''' <summary>
        ''' Async form of GetVirtualCacheDirectory, with its own cached callback field.
        ''' </summary>
        Public Overloads Sub GetVirtualCacheDirectoryAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal userState As Object)
            If (Me.GetVirtualCacheDirectoryOperationCompleted Is Nothing) Then
                Me.GetVirtualCacheDirectoryOperationCompleted = AddressOf Me.OnGetVirtualCacheDirectoryOperationCompleted
            End If
            Me.InvokeAsync("GetVirtualCacheDirectory", New Object() {MapName, LayerID}, Me.GetVirtualCacheDirectoryOperationCompleted, userState)
        End Sub

        Private Sub OnGetVirtualCacheDirectoryOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetVirtualCacheDirectoryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string result is passed to handlers unconverted inside Results.
                RaiseEvent GetVirtualCacheDirectoryCompleted(Me, New GetVirtualCacheDirectoryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Units is an enumeration, which the XmlSerializer writes by member name as text rather
        ''' than by its numeric value. The distance comes back as a Double.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ComputeDistance(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal FromPoint As Point, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal ToPoint As Point, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Units As esriUnits) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Double
            ' The two Point objects go at positions 1 and 2, so swapping FromPoint and ToPoint in
            ' this array swaps them on the wire.
            Dim results() As Object = Me.Invoke("ComputeDistance", New Object() {MapName, FromPoint, ToPoint, Units})
            ' CType unboxes the Double returned in the Result element.
            Return CType(results(0),Double)
        End Function

        Public Overloads Sub ComputeDistanceAsync(ByVal MapName As String, ByVal FromPoint As Point, ByVal ToPoint As Point, ByVal Units As esriUnits)
            Me.ComputeDistanceAsync(MapName, FromPoint, ToPoint, Units, Nothing)
        End Sub

        ''' <summary>
        ''' Queues ComputeDistance with the same four values. The numeric result reaches handlers
        ''' boxed.
        ''' </summary>
        Public Overloads Sub ComputeDistanceAsync(ByVal MapName As String, ByVal FromPoint As Point, ByVal ToPoint As Point, ByVal Units As esriUnits, ByVal userState As Object)
            If (Me.ComputeDistanceOperationCompleted Is Nothing) Then
                Me.ComputeDistanceOperationCompleted = AddressOf Me.OnComputeDistanceOperationCompleted
            End If
            Me.InvokeAsync("ComputeDistance", New Object() {MapName, FromPoint, ToPoint, Units}, Me.ComputeDistanceOperationCompleted, userState)
        End Sub

        Private Sub OnComputeDistanceOperationCompleted(ByVal arg As Object)
            If (Not (Me.ComputeDistanceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the boxed Double for ComputeDistanceCompleted handlers.
                RaiseEvent ComputeDistanceCompleted(Me, New ComputeDistanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes no arguments and returns an esriImageReturnType value read from the Result
        ''' element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSupportedImageReturnTypes() As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> esriImageReturnType
            ' Another empty argument array, like GetDocumentInfo.
            Dim results() As Object = Me.Invoke("GetSupportedImageReturnTypes", New Object(-1) {})
            ' CType unboxes the enumeration value that the serializer produced.
            Return CType(results(0),esriImageReturnType)
        End Function

        Public Overloads Sub GetSupportedImageReturnTypesAsync()
            Me.GetSupportedImageReturnTypesAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Lazily builds the callback and queues the argument-less request.
        ''' </summary>
        Public Overloads Sub GetSupportedImageReturnTypesAsync(ByVal userState As Object)
            If (Me.GetSupportedImageReturnTypesOperationCompleted Is Nothing) Then
                Me.GetSupportedImageReturnTypesOperationCompleted = AddressOf Me.OnGetSupportedImageReturnTypesOperationCompleted
            End If
            Me.InvokeAsync("GetSupportedImageReturnTypes", New Object(-1) {}, Me.GetSupportedImageReturnTypesOperationCompleted, userState)
        End Sub

        Private Sub OnGetSupportedImageReturnTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSupportedImageReturnTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The enumeration value stays boxed in Results for handlers.
                RaiseEvent GetSupportedImageReturnTypesCompleted(Me, New GetSupportedImageReturnTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes MapName, an integer LayerID and a QueryFilter, and returns an FIDSet.
        ''' QueryFeatureIDs2 is the counterpart that takes a LayerDescription instead.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureIDs(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> FIDSet
            ' Three values in declaration order, with LayerID boxed at position 1.
            Dim results() As Object = Me.Invoke("QueryFeatureIDs", New Object() {MapName, LayerID, QueryFilter})
            Return CType(results(0),FIDSet)
        End Function

        Public Overloads Sub QueryFeatureIDsAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter)
            Me.QueryFeatureIDsAsync(MapName, LayerID, QueryFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Shares no state with QueryFeatureIDs2Async. Each of the two operations has its own
        ''' callback field and event.
        ''' </summary>
        Public Overloads Sub QueryFeatureIDsAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter, ByVal userState As Object)
            If (Me.QueryFeatureIDsOperationCompleted Is Nothing) Then
                Me.QueryFeatureIDsOperationCompleted = AddressOf Me.OnQueryFeatureIDsOperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureIDs", New Object() {MapName, LayerID, QueryFilter}, Me.QueryFeatureIDsOperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureIDsOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureIDsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The FIDSet reaches handlers through the wrapped Results array.
                RaiseEvent QueryFeatureIDsCompleted(Me, New QueryFeatureIDsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same inputs as QueryFeatureIDs, but returns a RecordSet rather than an FIDSet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureData(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> RecordSet
            ' The argument array has the same layout as QueryFeatureIDs and QueryFeatureCount, and
            ' only the operation name decides which service method runs.
            Dim results() As Object = Me.Invoke("QueryFeatureData", New Object() {MapName, LayerID, QueryFilter})
            Return CType(results(0),RecordSet)
        End Function

        Public Overloads Sub QueryFeatureDataAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter)
            Me.QueryFeatureDataAsync(MapName, LayerID, QueryFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Creates the QueryFeatureData callback once per instance and reuses it for every later
        ''' async query.
        ''' </summary>
        Public Overloads Sub QueryFeatureDataAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter, ByVal userState As Object)
            If (Me.QueryFeatureDataOperationCompleted Is Nothing) Then
                Me.QueryFeatureDataOperationCompleted = AddressOf Me.OnQueryFeatureDataOperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureData", New Object() {MapName, LayerID, QueryFilter}, Me.QueryFeatureDataOperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' RecordSet results are passed on to handlers inside the typed arguments.
                RaiseEvent QueryFeatureDataCompleted(Me, New QueryFeatureDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The screen arrays are serialized as container elements ScreenXValues and ScreenYValues,
        ''' each holding one unqualified Int child per entry. For example, ScreenXValues {10, 20}
        ''' becomes a ScreenXValues element with two Int children. The reply is a Multipoint.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ToMapPoints(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal ScreenXValues() As Integer, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal ScreenYValues() As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Multipoint
            ' MapDescription and MapImageDisplay come first, then the X array and the Y array,
            ' matching the parameter order.
            Dim results() As Object = Me.Invoke("ToMapPoints", New Object() {MapDescription, MapImageDisplay, ScreenXValues, ScreenYValues})
            Return CType(results(0),Multipoint)
        End Function

        Public Overloads Sub ToMapPointsAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal ScreenXValues() As Integer, ByVal ScreenYValues() As Integer)
            Me.ToMapPointsAsync(MapDescription, MapImageDisplay, ScreenXValues, ScreenYValues, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the same four values. The array references are placed in the argument array, not
        ''' copied element by element by this code.
        ''' </summary>
        Public Overloads Sub ToMapPointsAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal ScreenXValues() As Integer, ByVal ScreenYValues() As Integer, ByVal userState As Object)
            If (Me.ToMapPointsOperationCompleted Is Nothing) Then
                Me.ToMapPointsOperationCompleted = AddressOf Me.OnToMapPointsOperationCompleted
            End If
            Me.InvokeAsync("ToMapPoints", New Object() {MapDescription, MapImageDisplay, ScreenXValues, ScreenYValues}, Me.ToMapPointsOperationCompleted, userState)
        End Sub

        Private Sub OnToMapPointsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ToMapPointsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Multipoint result is handed to ToMapPointsCompleted handlers still boxed.
                RaiseEvent ToMapPointsCompleted(Me, New ToMapPointsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument, and a TileCacheInfo result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTileCacheInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> TileCacheInfo
            ' The argument array has the same shape as the other single-MapName operations, and
            ' the operation name selects the service method.
            Dim results() As Object = Me.Invoke("GetTileCacheInfo", New Object() {MapName})
            Return CType(results(0),TileCacheInfo)
        End Function

        Public Overloads Sub GetTileCacheInfoAsync(ByVal MapName As String)
            Me.GetTileCacheInfoAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the callback field for GetTileCacheInfo on first use.
        ''' </summary>
        Public Overloads Sub GetTileCacheInfoAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.GetTileCacheInfoOperationCompleted Is Nothing) Then
                Me.GetTileCacheInfoOperationCompleted = AddressOf Me.OnGetTileCacheInfoOperationCompleted
            End If
            Me.InvokeAsync("GetTileCacheInfo", New Object() {MapName}, Me.GetTileCacheInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetTileCacheInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTileCacheInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The TileCacheInfo arrives boxed in the wrapped results.
                RaiseEvent GetTileCacheInfoCompleted(Me, New GetTileCacheInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' LayerIDs is sent as an array of Int elements. The reply is an array of
        ''' MapServerHyperlink read from an element named Result, with one child per item and null
        ''' items not allowed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryHyperlinks(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal LayerIDs() As Integer) As <System.Xml.Serialization.XmlArrayAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> MapServerHyperlink()
            ' Three values: two description objects and the integer array of layer IDs.
            Dim results() As Object = Me.Invoke("QueryHyperlinks", New Object() {MapDescription, MapImageDisplay, LayerIDs})
            ' The whole deserialized array is cast in one step, so an element type mismatch fails
            ' here rather than per item.
            Return CType(results(0),MapServerHyperlink())
        End Function

        Public Overloads Sub QueryHyperlinksAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal LayerIDs() As Integer)
            Me.QueryHyperlinksAsync(MapDescription, MapImageDisplay, LayerIDs, Nothing)
        End Sub

        ''' <summary>
        ''' Queues QueryHyperlinks. Handlers receive the hyperlink array through its Completed
        ''' event.
        ''' </summary>
        Public Overloads Sub QueryHyperlinksAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal LayerIDs() As Integer, ByVal userState As Object)
            If (Me.QueryHyperlinksOperationCompleted Is Nothing) Then
                Me.QueryHyperlinksOperationCompleted = AddressOf Me.OnQueryHyperlinksOperationCompleted
            End If
            Me.InvokeAsync("QueryHyperlinks", New Object() {MapDescription, MapImageDisplay, LayerIDs}, Me.QueryHyperlinksOperationCompleted, userState)
        End Sub

        Private Sub OnQueryHyperlinksOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryHyperlinksCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The array result reaches handlers as the first entry of Results.
                RaiseEvent QueryHyperlinksCompleted(Me, New QueryHyperlinksCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends MapName and LayerID and returns a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasLayerCache(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Boolean
            ' Same argument layout as GetCacheName, under another operation name.
            Dim results() As Object = Me.Invoke("HasLayerCache", New Object() {MapName, LayerID})
            ' CType unboxes the Boolean result.
            Return CType(results(0),Boolean)
        End Function

        Public Overloads Sub HasLayerCacheAsync(ByVal MapName As String, ByVal LayerID As Integer)
            Me.HasLayerCacheAsync(MapName, LayerID, Nothing)
        End Sub

        ''' <summary>
        ''' Async variant with its own HasLayerCache callback field.
        ''' </summary>
        Public Overloads Sub HasLayerCacheAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal userState As Object)
            If (Me.HasLayerCacheOperationCompleted Is Nothing) Then
                Me.HasLayerCacheOperationCompleted = AddressOf Me.OnHasLayerCacheOperationCompleted
            End If
            Me.InvokeAsync("HasLayerCache", New Object() {MapName, LayerID}, Me.HasLayerCacheOperationCompleted, userState)
        End Sub

        Private Sub OnHasLayerCacheOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasLayerCacheCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean stays boxed in the event arguments.
                RaiseEvent HasLayerCacheCompleted(Me, New HasLayerCacheCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The LayerDescription-based variant of QueryFeatureIDs, with the same FIDSet result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureIDs2(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerDescription As LayerDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> FIDSet
            ' Position 1 holds a LayerDescription object, whereas QueryFeatureIDs puts an integer
            ' LayerID there.
            Dim results() As Object = Me.Invoke("QueryFeatureIDs2", New Object() {MapName, LayerDescription, QueryFilter})
            Return CType(results(0),FIDSet)
        End Function

        Public Overloads Sub QueryFeatureIDs2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter)
            Me.QueryFeatureIDs2Async(MapName, LayerDescription, QueryFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Creates its callback once and queues the three-value request.
        ''' </summary>
        Public Overloads Sub QueryFeatureIDs2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter, ByVal userState As Object)
            If (Me.QueryFeatureIDs2OperationCompleted Is Nothing) Then
                Me.QueryFeatureIDs2OperationCompleted = AddressOf Me.OnQueryFeatureIDs2OperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureIDs2", New Object() {MapName, LayerDescription, QueryFilter}, Me.QueryFeatureIDs2OperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureIDs2OperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureIDs2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' FIDSet results are wrapped for QueryFeatureIDs2Completed handlers.
                RaiseEvent QueryFeatureIDs2Completed(Me, New QueryFeatureIDs2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes no arguments and returns a string from the Result element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDefaultMapName() As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Empty argument array, so only the wrapper element is sent.
            Dim results() As Object = Me.Invoke("GetDefaultMapName", New Object(-1) {})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub GetDefaultMapNameAsync()
            Me.GetDefaultMapNameAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Queues the argument-less request with a lazily created callback.
        ''' </summary>
        Public Overloads Sub GetDefaultMapNameAsync(ByVal userState As Object)
            If (Me.GetDefaultMapNameOperationCompleted Is Nothing) Then
                Me.GetDefaultMapNameOperationCompleted = AddressOf Me.OnGetDefaultMapNameOperationCompleted
            End If
            Me.InvokeAsync("GetDefaultMapName", New Object(-1) {}, Me.GetDefaultMapNameOperationCompleted, userState)
        End Sub

        Private Sub OnGetDefaultMapNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDefaultMapNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string result is passed to handlers inside Results.
                RaiseEvent GetDefaultMapNameCompleted(Me, New GetDefaultMapNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The LayerDescription variant of QueryFeatureCount, returning an Integer count.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureCount2(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerDescription As LayerDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Integer
            ' MapName, LayerDescription and QueryFilter in declaration order.
            Dim results() As Object = Me.Invoke("QueryFeatureCount2", New Object() {MapName, LayerDescription, QueryFilter})
            ' CType on the boxed Integer. In VB a Nothing value would convert to 0 instead of
            ' throwing.
            Return CType(results(0),Integer)
        End Function

        Public Overloads Sub QueryFeatureCount2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter)
            Me.QueryFeatureCount2Async(MapName, LayerDescription, QueryFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the count query. Its completion goes only to QueryFeatureCount2Completed.
        ''' </summary>
        Public Overloads Sub QueryFeatureCount2Async(ByVal MapName As String, ByVal LayerDescription As LayerDescription, ByVal QueryFilter As QueryFilter, ByVal userState As Object)
            If (Me.QueryFeatureCount2OperationCompleted Is Nothing) Then
                Me.QueryFeatureCount2OperationCompleted = AddressOf Me.OnQueryFeatureCount2OperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureCount2", New Object() {MapName, LayerDescription, QueryFilter}, Me.QueryFeatureCount2OperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureCount2OperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureCount2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The count arrives boxed inside the typed arguments.
                RaiseEvent QueryFeatureCount2Completed(Me, New QueryFeatureCount2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes six inputs: MapDescription, MapImageDisplay, the SearchShape geometry, an integer
        ''' Tolerance, an IdentifyOption enumeration written by member name, and a LayerIDs array of
        ''' Int elements. It returns an array of MapServerIdentifyResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Identify(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SearchShape As Geometry, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Tolerance As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal IdentifyOption As esriIdentifyOption, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal LayerIDs() As Integer) As <System.Xml.Serialization.XmlArrayAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> MapServerIdentifyResult()
            ' Six values whose order must follow the parameter list, because Invoke matches them
            ' by position.
            Dim results() As Object = Me.Invoke("Identify", New Object() {MapDescription, MapImageDisplay, SearchShape, Tolerance, IdentifyOption, LayerIDs})
            Return CType(results(0),MapServerIdentifyResult())
        End Function

        ''' <summary>
        ''' Forwards all six inputs with Nothing as user state.
        ''' </summary>
        Public Overloads Sub IdentifyAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal SearchShape As Geometry, ByVal Tolerance As Integer, ByVal IdentifyOption As esriIdentifyOption, ByVal LayerIDs() As Integer)
            Me.IdentifyAsync(MapDescription, MapImageDisplay, SearchShape, Tolerance, IdentifyOption, LayerIDs, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the Identify callback once, then queues the six-value request.
        ''' </summary>
        Public Overloads Sub IdentifyAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal SearchShape As Geometry, ByVal Tolerance As Integer, ByVal IdentifyOption As esriIdentifyOption, ByVal LayerIDs() As Integer, ByVal userState As Object)
            If (Me.IdentifyOperationCompleted Is Nothing) Then
                Me.IdentifyOperationCompleted = AddressOf Me.OnIdentifyOperationCompleted
            End If
            Me.InvokeAsync("Identify", New Object() {MapDescription, MapImageDisplay, SearchShape, Tolerance, IdentifyOption, LayerIDs}, Me.IdentifyOperationCompleted, userState)
        End Sub

        Private Sub OnIdentifyOperationCompleted(ByVal arg As Object)
            If (Not (Me.IdentifyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The identify result array reaches handlers inside Results.
                RaiseEvent IdentifyCompleted(Me, New IdentifyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument and a Boolean result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsFixedScaleMap(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Boolean
            ' Single-element argument array, like GetTileCacheInfo.
            Dim results() As Object = Me.Invoke("IsFixedScaleMap", New Object() {MapName})
            Return CType(results(0),Boolean)
        End Function

        Public Overloads Sub IsFixedScaleMapAsync(ByVal MapName As String)
            Me.IsFixedScaleMapAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Caches its callback and queues the Boolean query.
        ''' </summary>
        Public Overloads Sub IsFixedScaleMapAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.IsFixedScaleMapOperationCompleted Is Nothing) Then
                Me.IsFixedScaleMapOperationCompleted = AddressOf Me.OnIsFixedScaleMapOperationCompleted
            End If
            Me.InvokeAsync("IsFixedScaleMap", New Object() {MapName}, Me.IsFixedScaleMapOperationCompleted, userState)
        End Sub

        Private Sub OnIsFixedScaleMapOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsFixedScaleMapCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean is delivered boxed to IsFixedScaleMapCompleted handlers.
                RaiseEvent IsFixedScaleMapCompleted(Me, New IsFixedScaleMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' LayerIDs comes second here, after MapName, and is followed by the LegendPatch and
        ''' ImageType objects. The reply is an array of MapServerLegendInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLegendInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal LayerIDs() As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LegendPatch As MapServerLegendPatch, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal ImageType As ImageType) As <System.Xml.Serialization.XmlArrayAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> MapServerLegendInfo()
            ' Four values, with the integer array at position 1.
            Dim results() As Object = Me.Invoke("GetLegendInfo", New Object() {MapName, LayerIDs, LegendPatch, ImageType})
            Return CType(results(0),MapServerLegendInfo())
        End Function

        Public Overloads Sub GetLegendInfoAsync(ByVal MapName As String, ByVal LayerIDs() As Integer, ByVal LegendPatch As MapServerLegendPatch, ByVal ImageType As ImageType)
            Me.GetLegendInfoAsync(MapName, LayerIDs, LegendPatch, ImageType, Nothing)
        End Sub

        ''' <summary>
        ''' Queues GetLegendInfo with its own cached callback.
        ''' </summary>
        Public Overloads Sub GetLegendInfoAsync(ByVal MapName As String, ByVal LayerIDs() As Integer, ByVal LegendPatch As MapServerLegendPatch, ByVal ImageType As ImageType, ByVal userState As Object)
            If (Me.GetLegendInfoOperationCompleted Is Nothing) Then
                Me.GetLegendInfoOperationCompleted = AddressOf Me.OnGetLegendInfoOperationCompleted
            End If
            Me.InvokeAsync("GetLegendInfo", New Object() {MapName, LayerIDs, LegendPatch, ImageType}, Me.GetLegendInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetLegendInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLegendInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The legend array is passed on boxed in Results.
                RaiseEvent GetLegendInfoCompleted(Me, New GetLegendInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The only operation here with an output parameter. The return value is read from an
        ''' element named ScreenXValues instead of Result, and ScreenYValues is filled from the
        ''' reply. Both arrays hold Int items.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FromMapPoints(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapPoints As Multipoint, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef ScreenYValues() As Integer) As <System.Xml.Serialization.XmlArrayAttribute("ScreenXValues", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> Integer()
            ' Only three values are sent. ScreenYValues is not in this array, so whatever the
            ' caller passes in for it is not transmitted.
            Dim results() As Object = Me.Invoke("FromMapPoints", New Object() {MapDescription, MapImageDisplay, MapPoints})
            ' Invoke puts the return value at index 0 and output values after it in declaration
            ' order, so index 1 holds the Y coordinates. It is assigned before the return so that
            ' the caller's variable is updated as well as the returned X array.
            ScreenYValues = CType(results(1),Integer())
            ' The X coordinates are the function result.
            Return CType(results(0),Integer())
        End Function

        ''' <summary>
        ''' The async form has no Y parameter at all, and both arrays come back through
        ''' FromMapPointsCompleted.
        ''' </summary>
        Public Overloads Sub FromMapPointsAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal MapPoints As Multipoint)
            Me.FromMapPointsAsync(MapDescription, MapImageDisplay, MapPoints, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the three inputs. The event arguments carry the full results array, with X at
        ''' index 0 and Y at index 1.
        ''' </summary>
        Public Overloads Sub FromMapPointsAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal MapPoints As Multipoint, ByVal userState As Object)
            If (Me.FromMapPointsOperationCompleted Is Nothing) Then
                Me.FromMapPointsOperationCompleted = AddressOf Me.OnFromMapPointsOperationCompleted
            End If
            Me.InvokeAsync("FromMapPoints", New Object() {MapDescription, MapImageDisplay, MapPoints}, Me.FromMapPointsOperationCompleted, userState)
        End Sub

        Private Sub OnFromMapPointsOperationCompleted(ByVal arg As Object)
            If (Not (Me.FromMapPointsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results here holds two entries, unlike the single-result operations.
                RaiseEvent FromMapPointsCompleted(Me, New FromMapPointsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument, and a CacheDescriptionInfo result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCacheDescriptionInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> CacheDescriptionInfo
            ' Same single-value layout as the other MapName-only operations.
            Dim results() As Object = Me.Invoke("GetCacheDescriptionInfo", New Object() {MapName})
            Return CType(results(0),CacheDescriptionInfo)
        End Function

        Public Overloads Sub GetCacheDescriptionInfoAsync(ByVal MapName As String)
            Me.GetCacheDescriptionInfoAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Creates the callback for this operation on first use and queues the request.
        ''' </summary>
        Public Overloads Sub GetCacheDescriptionInfoAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.GetCacheDescriptionInfoOperationCompleted Is Nothing) Then
                Me.GetCacheDescriptionInfoOperationCompleted = AddressOf Me.OnGetCacheDescriptionInfoOperationCompleted
            End If
            Me.InvokeAsync("GetCacheDescriptionInfo", New Object() {MapName}, Me.GetCacheDescriptionInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetCacheDescriptionInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCacheDescriptionInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The CacheDescriptionInfo is wrapped for handlers.
                RaiseEvent GetCacheDescriptionInfoCompleted(Me, New GetCacheDescriptionInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Level, Row and Column are integers and Format is a string. The Result element is
        ''' declared base64Binary, so the serializer decodes its text into raw bytes, where every 4
        ''' base64 characters become 3 bytes (for example, 400 characters without padding give 300
        ''' bytes).
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMapTile(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Level As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Row As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Column As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Format As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> Byte()
            ' Five values in the order MapName, Level, Row, Column, Format. Swapping Row and
            ' Column here would request a different tile.
            Dim results() As Object = Me.Invoke("GetMapTile", New Object() {MapName, Level, Row, Column, Format})
            ' The decoded bytes are returned as they are, with no image decoding in this class.
            Return CType(results(0),Byte())
        End Function

        Public Overloads Sub GetMapTileAsync(ByVal MapName As String, ByVal Level As Integer, ByVal Row As Integer, ByVal Column As Integer, ByVal Format As String)
            Me.GetMapTileAsync(MapName, Level, Row, Column, Format, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the tile request. The bytes reach handlers through GetMapTileCompleted.
        ''' </summary>
        Public Overloads Sub GetMapTileAsync(ByVal MapName As String, ByVal Level As Integer, ByVal Row As Integer, ByVal Column As Integer, ByVal Format As String, ByVal userState As Object)
            If (Me.GetMapTileOperationCompleted Is Nothing) Then
                Me.GetMapTileOperationCompleted = AddressOf Me.OnGetMapTileOperationCompleted
            End If
            Me.InvokeAsync("GetMapTile", New Object() {MapName, Level, Row, Column, Format}, Me.GetMapTileOperationCompleted, userState)
        End Sub

        Private Sub OnGetMapTileOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMapTileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The byte array stays boxed in Results.
                RaiseEvent GetMapTileCompleted(Me, New GetMapTileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same as GetMapTile, with LayerID inserted after MapName, so every later value shifts one
        ''' position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLayerTile(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Level As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Row As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Column As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Format As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")> Byte()
            ' Six values, with LayerID at position 1 and Format last.
            Dim results() As Object = Me.Invoke("GetLayerTile", New Object() {MapName, LayerID, Level, Row, Column, Format})
            Return CType(results(0),Byte())
        End Function

        Public Overloads Sub GetLayerTileAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal Level As Integer, ByVal Row As Integer, ByVal Column As Integer, ByVal Format As String)
            Me.GetLayerTileAsync(MapName, LayerID, Level, Row, Column, Format, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the layer tile request with its own callback.
        ''' </summary>
        Public Overloads Sub GetLayerTileAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal Level As Integer, ByVal Row As Integer, ByVal Column As Integer, ByVal Format As String, ByVal userState As Object)
            If (Me.GetLayerTileOperationCompleted Is Nothing) Then
                Me.GetLayerTileOperationCompleted = AddressOf Me.OnGetLayerTileOperationCompleted
            End If
            Me.InvokeAsync("GetLayerTile", New Object() {MapName, LayerID, Level, Row, Column, Format}, Me.GetLayerTileOperationCompleted, userState)
        End Sub

        Private Sub OnGetLayerTileOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLayerTileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The tile bytes are wrapped for GetLayerTileCompleted handlers.
                RaiseEvent GetLayerTileCompleted(Me, New GetLayerTileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument, and a MapServerInfo result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetServerInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> MapServerInfo
            ' Single-element argument array.
            Dim results() As Object = Me.Invoke("GetServerInfo", New Object() {MapName})
            Return CType(results(0),MapServerInfo)
        End Function

        Public Overloads Sub GetServerInfoAsync(ByVal MapName As String)
            Me.GetServerInfoAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the GetServerInfo callback on first use.
        ''' </summary>
        Public Overloads Sub GetServerInfoAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.GetServerInfoOperationCompleted Is Nothing) Then
                Me.GetServerInfoOperationCompleted = AddressOf Me.OnGetServerInfoOperationCompleted
            End If
            Me.InvokeAsync("GetServerInfo", New Object() {MapName}, Me.GetServerInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetServerInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetServerInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The MapServerInfo arrives boxed in the event arguments.
                RaiseEvent GetServerInfoCompleted(Me, New GetServerInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' No arguments, and an Integer result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMapCount() As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Integer
            ' Empty request body apart from the wrapper.
            Dim results() As Object = Me.Invoke("GetMapCount", New Object(-1) {})
            ' CType unboxes the Integer count.
            Return CType(results(0),Integer)
        End Function

        Public Overloads Sub GetMapCountAsync()
            Me.GetMapCountAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Queues the count request with a cached callback.
        ''' </summary>
        Public Overloads Sub GetMapCountAsync(ByVal userState As Object)
            If (Me.GetMapCountOperationCompleted Is Nothing) Then
                Me.GetMapCountOperationCompleted = AddressOf Me.OnGetMapCountOperationCompleted
            End If
            Me.InvokeAsync("GetMapCount", New Object(-1) {}, Me.GetMapCountOperationCompleted, userState)
        End Sub

        Private Sub OnGetMapCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMapCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The count is delivered boxed to handlers.
                RaiseEvent GetMapCountCompleted(Me, New GetMapCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Integer LayerID variant of the count query. QueryFeatureCount2 takes a LayerDescription
        ''' instead.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryFeatureCount(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal QueryFilter As QueryFilter) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Integer
            ' Same three-value layout as QueryFeatureIDs and QueryFeatureData.
            Dim results() As Object = Me.Invoke("QueryFeatureCount", New Object() {MapName, LayerID, QueryFilter})
            ' Unboxes the count from the Result element.
            Return CType(results(0),Integer)
        End Function

        Public Overloads Sub QueryFeatureCountAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter)
            Me.QueryFeatureCountAsync(MapName, LayerID, QueryFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the count query, with completion raised through QueryFeatureCountCompleted.
        ''' </summary>
        Public Overloads Sub QueryFeatureCountAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal QueryFilter As QueryFilter, ByVal userState As Object)
            If (Me.QueryFeatureCountOperationCompleted Is Nothing) Then
                Me.QueryFeatureCountOperationCompleted = AddressOf Me.OnQueryFeatureCountOperationCompleted
            End If
            Me.InvokeAsync("QueryFeatureCount", New Object() {MapName, LayerID, QueryFilter}, Me.QueryFeatureCountOperationCompleted, userState)
        End Sub

        Private Sub OnQueryFeatureCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryFeatureCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Integer count stays boxed in Results.
                RaiseEvent QueryFeatureCountCompleted(Me, New QueryFeatureCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' No arguments, and a PropertySet result, the same return type as GetDocumentInfo but from
        ''' a different service operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetServiceConfigurationInfo() As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> PropertySet
            ' Empty argument array.
            Dim results() As Object = Me.Invoke("GetServiceConfigurationInfo", New Object(-1) {})
            Return CType(results(0),PropertySet)
        End Function

        Public Overloads Sub GetServiceConfigurationInfoAsync()
            Me.GetServiceConfigurationInfoAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Caches the callback and queues the request.
        ''' </summary>
        Public Overloads Sub GetServiceConfigurationInfoAsync(ByVal userState As Object)
            If (Me.GetServiceConfigurationInfoOperationCompleted Is Nothing) Then
                Me.GetServiceConfigurationInfoOperationCompleted = AddressOf Me.OnGetServiceConfigurationInfoOperationCompleted
            End If
            Me.InvokeAsync("GetServiceConfigurationInfo", New Object(-1) {}, Me.GetServiceConfigurationInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetServiceConfigurationInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetServiceConfigurationInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The PropertySet is wrapped for GetServiceConfigurationInfoCompleted handlers.
                RaiseEvent GetServiceConfigurationInfoCompleted(Me, New GetServiceConfigurationInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument, and a CacheControlInfo result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCacheControlInfo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> CacheControlInfo
            ' Single-value request like GetCacheDescriptionInfo, under its own operation name.
            Dim results() As Object = Me.Invoke("GetCacheControlInfo", New Object() {MapName})
            Return CType(results(0),CacheControlInfo)
        End Function

        Public Overloads Sub GetCacheControlInfoAsync(ByVal MapName As String)
            Me.GetCacheControlInfoAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Creates this operation's callback once and reuses it.
        ''' </summary>
        Public Overloads Sub GetCacheControlInfoAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.GetCacheControlInfoOperationCompleted Is Nothing) Then
                Me.GetCacheControlInfoOperationCompleted = AddressOf Me.OnGetCacheControlInfoOperationCompleted
            End If
            Me.InvokeAsync("GetCacheControlInfo", New Object() {MapName}, Me.GetCacheControlInfoOperationCompleted, userState)
        End Sub

        Private Sub OnGetCacheControlInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCacheControlInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the CacheControlInfo inside Results.
                RaiseEvent GetCacheControlInfoCompleted(Me, New GetCacheControlInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' One MapName argument, and a Boolean result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasSingleFusedMapCache(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Boolean
            ' Single-element argument array.
            Dim results() As Object = Me.Invoke("HasSingleFusedMapCache", New Object() {MapName})
            ' Unboxes the Boolean from the reply.
            Return CType(results(0),Boolean)
        End Function

        Public Overloads Sub HasSingleFusedMapCacheAsync(ByVal MapName As String)
            Me.HasSingleFusedMapCacheAsync(MapName, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the request with its own cached callback.
        ''' </summary>
        Public Overloads Sub HasSingleFusedMapCacheAsync(ByVal MapName As String, ByVal userState As Object)
            If (Me.HasSingleFusedMapCacheOperationCompleted Is Nothing) Then
                Me.HasSingleFusedMapCacheOperationCompleted = AddressOf Me.OnHasSingleFusedMapCacheOperationCompleted
            End If
            Me.InvokeAsync("HasSingleFusedMapCache", New Object() {MapName}, Me.HasSingleFusedMapCacheOperationCompleted, userState)
        End Sub

        Private Sub OnHasSingleFusedMapCacheOperationCompleted(ByVal arg As Object)
            If (Not (Me.HasSingleFusedMapCacheCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean reaches handlers boxed.
                RaiseEvent HasSingleFusedMapCacheCompleted(Me, New HasSingleFusedMapCacheCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' MapName and LayerID in, and a string out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCacheName(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapName As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal LayerID As Integer) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Same two-value shape as GetVirtualCacheDirectory.
            Dim results() As Object = Me.Invoke("GetCacheName", New Object() {MapName, LayerID})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub GetCacheNameAsync(ByVal MapName As String, ByVal LayerID As Integer)
            Me.GetCacheNameAsync(MapName, LayerID, Nothing)
        End Sub

        ''' <summary>
        ''' Builds the callback on first use and queues the request.
        ''' </summary>
        Public Overloads Sub GetCacheNameAsync(ByVal MapName As String, ByVal LayerID As Integer, ByVal userState As Object)
            If (Me.GetCacheNameOperationCompleted Is Nothing) Then
                Me.GetCacheNameOperationCompleted = AddressOf Me.OnGetCacheNameOperationCompleted
            End If
            Me.InvokeAsync("GetCacheName", New Object() {MapName, LayerID}, Me.GetCacheNameOperationCompleted, userState)
        End Sub

        Private Sub OnGetCacheNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCacheNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string is passed on inside the typed arguments.
                RaiseEvent GetCacheNameCompleted(Me, New GetCacheNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Two description objects in, and a Double out. No map name is passed separately.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ComputeScale(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Double
            ' MapDescription first, then MapImageDisplay.
            Dim results() As Object = Me.Invoke("ComputeScale", New Object() {MapDescription, MapImageDisplay})
            ' Unboxes the Double scale value.
            Return CType(results(0),Double)
        End Function

        Public Overloads Sub ComputeScaleAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay)
            Me.ComputeScaleAsync(MapDescription, MapImageDisplay, Nothing)
        End Sub

        ''' <summary>
        ''' Queues ComputeScale with its own cached callback.
        ''' </summary>
        Public Overloads Sub ComputeScaleAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal userState As Object)
            If (Me.ComputeScaleOperationCompleted Is Nothing) Then
                Me.ComputeScaleOperationCompleted = AddressOf Me.OnComputeScaleOperationCompleted
            End If
            Me.InvokeAsync("ComputeScale", New Object() {MapDescription, MapImageDisplay}, Me.ComputeScaleOperationCompleted, userState)
        End Sub

        Private Sub OnComputeScaleOperationCompleted(ByVal arg As Object)
            If (Not (Me.ComputeScaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Double is wrapped boxed for handlers.
                RaiseEvent ComputeScaleCompleted(Me, New ComputeScaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Seven inputs: the two descriptions, SearchString, the Boolean Contains flag,
        ''' SearchFields as one string, a FindOption enumeration written by name, and a LayerIDs
        ''' array of Int elements. The reply is an array of MapServerFindResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Find(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapImageDisplay As ImageDisplay, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SearchString As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal Contains As Boolean, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SearchFields As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal FindOption As esriFindOption, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("Int", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal LayerIDs() As Integer) As <System.Xml.Serialization.XmlArrayAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> MapServerFindResult()
            ' Seven values, in exactly the parameter order. Contains is boxed as a Boolean at
            ' position 3.
            Dim results() As Object = Me.Invoke("Find", New Object() {MapDescription, MapImageDisplay, SearchString, Contains, SearchFields, FindOption, LayerIDs})
            Return CType(results(0),MapServerFindResult())
        End Function

        ''' <summary>
        ''' Forwards all seven inputs with Nothing as user state.
        ''' </summary>
        Public Overloads Sub FindAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal SearchString As String, ByVal Contains As Boolean, ByVal SearchFields As String, ByVal FindOption As esriFindOption, ByVal LayerIDs() As Integer)
            Me.FindAsync(MapDescription, MapImageDisplay, SearchString, Contains, SearchFields, FindOption, LayerIDs, Nothing)
        End Sub

        ''' <summary>
        ''' Creates the Find callback once and queues the seven-value request.
        ''' </summary>
        Public Overloads Sub FindAsync(ByVal MapDescription As MapDescription, ByVal MapImageDisplay As ImageDisplay, ByVal SearchString As String, ByVal Contains As Boolean, ByVal SearchFields As String, ByVal FindOption As esriFindOption, ByVal LayerIDs() As Integer, ByVal userState As Object)
            If (Me.FindOperationCompleted Is Nothing) Then
                Me.FindOperationCompleted = AddressOf Me.OnFindOperationCompleted
            End If
            Me.InvokeAsync("Find", New Object() {MapDescription, MapImageDisplay, SearchString, Contains, SearchFields, FindOption, LayerIDs}, Me.FindOperationCompleted, userState)
        End Sub

        Private Sub OnFindOperationCompleted(ByVal arg As Object)
            If (Not (Me.FindCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The result array reaches FindCompleted handlers inside Results.
                RaiseEvent FindCompleted(Me, New FindCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' MapDescription and ImageDescription in, and a MapImage out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", ResponseNamespace:="http://www.esri.com/schemas/ArcGIS/9.3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExportMapImage(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal MapDescription As MapDescription, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal ImageDescription As ImageDescription) As <System.Xml.Serialization.XmlElementAttribute("Result", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> MapImage
            ' Two values in declaration order.
            Dim results() As Object = Me.Invoke("ExportMapImage", New Object() {MapDescription, ImageDescription})
            ' Casts the deserialized MapImage.
            Return CType(results(0),MapImage)
        End Function

        Public Overloads Sub ExportMapImageAsync(ByVal MapDescription As MapDescription, ByVal ImageDescription As ImageDescription)
            Me.ExportMapImageAsync(MapDescription, ImageDescription, Nothing)
        End Sub

        ''' <summary>
        ''' Queues the export. The image comes back through ExportMapImageCompleted.
        ''' </summary>
        Public Overloads Sub ExportMapImageAsync(ByVal MapDescription As MapDescription, ByVal ImageDescription As ImageDescription, ByVal userState As Object)
            If (Me.ExportMapImageOperationCompleted Is Nothing) Then
                Me.ExportMapImageOperationCompleted = AddressOf Me.OnExportMapImageOperationCompleted
            End If
            Me.InvokeAsync("ExportMapImage", New Object() {MapDescription, ImageDescription}, Me.ExportMapImageOperationCompleted, userState)
        End Sub

        Private Sub OnExportMapImageOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportMapImageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The MapImage stays boxed in the event arguments.
                RaiseEvent ExportMapImageCompleted(Me, New ExportMapImageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Exposes the base cancellation. It targets the outstanding call that was started with
        ''' this same userState object, and that call's Completed event then reports Cancelled as
        ''' True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Treats a URL as local only when its host is literally localhost (compared without regard
        ''' to case) and its port is 1024 or above. The constructor and the Url setter use this test
        ''' to decide when to switch default credentials on automatically and when to switch them
        ''' off again.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL returns False before any Uri is built.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string, so
            ' a bad value stops both the constructor and the Url setter here.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Port takes the scheme's default when none is written. An http URL for localhost with
            ' no port gives 80 and returns False, while the same URL with port 8080 returns True.
            ' The host check compares names only, so a numeric loopback address returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

End Namespace
