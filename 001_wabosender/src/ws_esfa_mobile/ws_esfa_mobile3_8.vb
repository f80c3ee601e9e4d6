Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ws_esfa_mobile
    
    ''' <summary>
    ''' Each operation below is dispatched by its SOAPAction URI and element names in the
    ''' tempuri.org namespace. These strings must match the service exactly, or the call will not
    ''' reach the intended operation. Each operation has a blocking form, two Async overloads and a
    ''' private completion handler that raises its Completed event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ws_esfa_mobile3_8Soap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ws_esfa_mobile3_8
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One callback field per operation. Each stays Nothing until the first async call of that
        ''' operation creates it, and is reused after that.
        ''' </summary>
        Private get_initial_routeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Filled by the long get_item_x_warehouAsync overload with a delegate to
        ''' Onget_item_x_warehouOperationCompleted. That handler turns the base class's completion
        ''' data into a get_item_x_warehouCompleted event that carries the DataSet reply.
        ''' </summary>
        Private get_item_x_warehouOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs testAsync. Its handler raises testCompleted with plain AsyncCompletedEventArgs,
        ''' because the test operation has no return value to forward.
        ''' </summary>
        Private testOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_inventory_pre_saleAsync. Its twelve-value argument array has to keep exactly
        ''' the order used by the blocking get_inventory_pre_sale.
        ''' </summary>
        Private get_inventory_pre_saleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs mark_as_send_sale_ordersAsync. Its handler passes the server's String reply on
        ''' inside mark_as_send_sale_ordersCompletedEventArgs.
        ''' </summary>
        Private mark_as_send_sale_ordersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs mark_as_send_invoicesAsync, whose array keeps this operation's order:
        ''' str_system_company_id before str_hh_id.
        ''' </summary>
        Private mark_as_send_invoicesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_sale_orderstestAsync. Like testOperationCompleted, its handler has no result
        ''' to forward, only error, cancellation and user state.
        ''' </summary>
        Private get_sale_orderstestOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs mark_as_use_stock_reqAsync. Its handler forwards the server's String reply through
        ''' mark_as_use_stock_reqCompletedEventArgs.
        ''' </summary>
        Private mark_as_use_stock_reqOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs mark_as_use_stock_req_whAsync. That overload sends six values; the sixth,
        ''' str_req_num_line, is the one mark_as_use_stock_req lacks.
        ''' </summary>
        Private mark_as_use_stock_req_whOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_stock_reqAsync. Its handler forwards the base64-decoded byte array inside the
        ''' Results array.
        ''' </summary>
        Private get_stock_reqOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_stock_req_whAsync, a separate callback even though the parameters match
        ''' get_stock_req. Completions of the two operations therefore raise different events.
        ''' </summary>
        Private get_stock_req_whOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs send_stock_reqAsync, which uploads zippedfile and later reports the server's
        ''' String reply through send_stock_reqCompleted.
        ''' </summary>
        Private send_stock_reqOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs send_stock_req_whAsync. Its completion is reported through
        ''' send_stock_req_whCompleted, apart from send_stock_reqCompleted.
        ''' </summary>
        Private send_stock_req_whOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_packageAsync. That operation sends a byte array and a Date, and the handler
        ''' forwards a byte array back.
        ''' </summary>
        Private get_packageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_qty_productAsync. Its nine-value array starts with str_jj, matching the
        ''' blocking method.
        ''' </summary>
        Private get_qty_productOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs send_packageAsync. The Results array its handler forwards holds the return bytes
        ''' and also the str_hh_id value the server sends back.
        ''' </summary>
        Private send_packageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs accept_fileAsync. Its handler forwards the String reply for the single file name
        ''' that was sent.
        ''' </summary>
        Private accept_fileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_schema_infoAsync, which sends an empty argument array and forwards a String
        ''' reply.
        ''' </summary>
        Private get_schema_infoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs check_new_versionAsync. Its handler forwards the server's Boolean answer inside
        ''' Results.
        ''' </summary>
        Private check_new_versionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_inbox_pathAsync. Its handler forwards the String reply through
        ''' get_inbox_pathCompleted.
        ''' </summary>
        Private get_inbox_pathOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Backs get_system_dateAsync. Its handler forwards the date text exactly as the server
        ''' formatted it.
        ''' </summary>
        Private get_system_dateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on by the constructor for a local
        ''' address. True once any caller sets UseDefaultCredentials through this type, or from the
        ''' start when the configured address is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The address comes from application settings. Assigning it through Me.Url runs the
        ''' shadowed setter, so the credential rule there applies even during construction.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, so the inherited protocol state exists before the
            ' settings address and credentials are applied to it.
            MyBase.New
            ' Goes through the shadowed Url setter. At this point
            ' useDefaultCredentialsSetExplicitly still holds its default of False, so whether the
            ' setter drops credentials depends only on whether the base class's previous address
            ' tests as local.
            Me.Url = My.MySettings.Default.wa_bo_sender_ws_esfa_mobile_ws_esfa_mobile3_8
            ' Example: a settings address with host localhost and explicit port 8080 has a port of
            ' at least 1024 and a host that matches when case is ignored, so this branch runs. The
            ' same host with no port uses 80 for http and takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Turns default credentials on for the local case. Apart from this line, the class
                ' turns them on only through an explicit UseDefaultCredentials assignment, such as
                ' the one in get_inbox_path.
                Me.UseDefaultCredentials = true
                ' This must follow the assignment above. Setting the shadowed
                ' UseDefaultCredentials always marks the choice as explicit. The flag is cleared
                ' again here to record that the constructor turned credentials on, not the caller,
                ' so a later move to a non-local Url can still turn them off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Marks a non-local start as explicit. The Url setter can only turn credentials
                ' off, never on, so with this flag set a later Url change leaves credentials
                ' exactly as they are.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared Shadows, not Overrides. Code that holds this object through a
        ''' SoapHttpClientProtocol reference sets the base property directly and skips the
        ''' credential bookkeeping below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Returns the base value unchanged. Reads through this type and through a
                ' base-typed reference therefore agree; only writes differ.
                Return MyBase.Url
            End Get
            Set
                ' The test reads MyBase.Url before it is replaced, so it compares the old address
                ' with the new one. If the assignment below were moved up, both checks would see
                ' the new address and the reset would never happen.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Default credentials are dropped only when moving from a local address to a
                    ' non-local one, and only if nobody set them explicitly. A caller's own choice
                    ' is never undone here.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The address is replaced whether or not the credential branch ran. Every later
                ' Invoke and InvokeAsync on this instance sends its request to this new address.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows as well, so the flag is kept only when the property is set through this type.
        ''' Any assignment, even of False, counts as an explicit choice and stops the Url setter
        ''' from changing credentials afterwards.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Reads the base value without looking at the flag. This getter cannot show
                ' whether the constructor or a caller turned credentials on.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The base value is stored before the flag is set. The constructor depends on this
                ' order: it assigns through this setter and clears the flag right afterwards.
                MyBase.UseDefaultCredentials = value
                ' Set even when the value equals the current setting. Assigning the same value
                ' again still counts as an explicit choice and stops the Url setter from touching
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Events are raised only from the completion handlers below. A handler attached after a
        ''' call has finished does not see that call's result.
        ''' </summary>
        Public Event get_initial_routeCompleted As get_initial_routeCompletedEventHandler
        
        ''' <summary>
        ''' Raised from Onget_item_x_warehouOperationCompleted. Its arguments wrap the whole Results
        ''' array, whose first element is the DataSet.
        ''' </summary>
        Public Event get_item_x_warehouCompleted As get_item_x_warehouCompletedEventHandler
        
        ''' <summary>
        ''' Raised from OntestOperationCompleted with AsyncCompletedEventArgs, so handlers see only
        ''' Error, Cancelled and UserState.
        ''' </summary>
        Public Event testCompleted As testCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_inventory_pre_saleAsync finishes. The byte array reply is inside the
        ''' Results passed to get_inventory_pre_saleCompletedEventArgs.
        ''' </summary>
        Public Event get_inventory_pre_saleCompleted As get_inventory_pre_saleCompletedEventHandler
        
        ''' <summary>
        ''' Raised when mark_as_send_sale_ordersAsync finishes, carrying the server's String reply
        ''' or the error that replaced it.
        ''' </summary>
        Public Event mark_as_send_sale_ordersCompleted As mark_as_send_sale_ordersCompletedEventHandler
        
        ''' <summary>
        ''' Raised when mark_as_send_invoicesAsync finishes. Handlers for sale orders and for
        ''' invoices are attached separately.
        ''' </summary>
        Public Event mark_as_send_invoicesCompleted As mark_as_send_invoicesCompletedEventHandler
        
        ''' <summary>
        ''' Raised with AsyncCompletedEventArgs only, since get_sale_orderstest returns nothing.
        ''' </summary>
        Public Event get_sale_orderstestCompleted As get_sale_orderstestCompletedEventHandler
        
        ''' <summary>
        ''' Raised when mark_as_use_stock_reqAsync finishes, with the String reply in Results.
        ''' </summary>
        Public Event mark_as_use_stock_reqCompleted As mark_as_use_stock_reqCompletedEventHandler
        
        ''' <summary>
        ''' Raised when mark_as_use_stock_req_whAsync finishes, separately from
        ''' mark_as_use_stock_reqCompleted.
        ''' </summary>
        Public Event mark_as_use_stock_req_whCompleted As mark_as_use_stock_req_whCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_stock_reqAsync finishes, with the decoded byte array in Results.
        ''' </summary>
        Public Event get_stock_reqCompleted As get_stock_reqCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_stock_req_whAsync finishes. A handler on get_stock_reqCompleted does not
        ''' see these completions.
        ''' </summary>
        Public Event get_stock_req_whCompleted As get_stock_req_whCompletedEventHandler
        
        ''' <summary>
        ''' Raised when send_stock_reqAsync finishes, after the whole base64-encoded upload has been
        ''' sent and answered, or has failed.
        ''' </summary>
        Public Event send_stock_reqCompleted As send_stock_reqCompletedEventHandler
        
        ''' <summary>
        ''' Raised when send_stock_req_whAsync finishes, carrying that operation's String reply.
        ''' </summary>
        Public Event send_stock_req_whCompleted As send_stock_req_whCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_packageAsync finishes, with the returned byte array in Results.
        ''' </summary>
        Public Event get_packageCompleted As get_packageCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_qty_productAsync finishes, with the returned byte array in Results.
        ''' </summary>
        Public Event get_qty_productCompleted As get_qty_productCompletedEventHandler
        
        ''' <summary>
        ''' Raised when send_packageAsync finishes. Its Results carry both the return bytes and the
        ''' str_hh_id value sent back by the server.
        ''' </summary>
        Public Event send_packageCompleted As send_packageCompletedEventHandler
        
        ''' <summary>
        ''' Raised when accept_fileAsync finishes, with the String reply in Results.
        ''' </summary>
        Public Event accept_fileCompleted As accept_fileCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_schema_infoAsync finishes, with the String reply in Results.
        ''' </summary>
        Public Event get_schema_infoCompleted As get_schema_infoCompletedEventHandler
        
        ''' <summary>
        ''' Raised when check_new_versionAsync finishes, with the Boolean reply in Results.
        ''' </summary>
        Public Event check_new_versionCompleted As check_new_versionCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_inbox_pathAsync finishes. The async call runs with whatever credential
        ''' setting the instance has at that moment.
        ''' </summary>
        Public Event get_inbox_pathCompleted As get_inbox_pathCompletedEventHandler
        
        ''' <summary>
        ''' Raised when get_system_dateAsync finishes, with the unparsed date String in Results.
        ''' </summary>
        Public Event get_system_dateCompleted As get_system_dateCompletedEventHandler
        
        ''' <summary>
        ''' The SOAPAction picks the operation. Literal use sends plain XML without SOAP encoding
        ''' type markers. Wrapped style puts the parameters inside one element named after the
        ''' operation, so each child element takes its name from the parameter name here, and
        ''' renaming a parameter changes what is sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_initial_route", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_initial_route(ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal strProduccion As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Invoke finds this method by name and serializes the array positionally against its
            ' parameters, so the array order must match the signature. A server fault surfaces
            ' here as a SoapException. The Byte() result travels base64-encoded, about a third
            ' larger on the wire: 3,000,000 bytes arrive as 4,000,000 characters.
            Dim results() As Object = Me.Invoke("get_initial_route", New Object() {str_user_id, str_password, str_hh_id, strProduccion})
            ' CType does no conversion for an array. If results(0) is Nothing the caller receives
            ' Nothing, and any other type makes the cast throw InvalidCastException.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Forwards to the long overload. The parameters keep the blocking method's order, so the
        ''' same values land in the same elements.
        ''' </summary>
        Public Overloads Sub get_initial_routeAsync(ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal strProduccion As String)
            ' The short overload passes Nothing as userState, so calls started through it cannot
            ' be told apart in the Completed event.
            Me.get_initial_routeAsync(str_user_id, str_password, str_hh_id, strProduccion, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request has been started. The outcome, including any SOAP fault,
        ''' arrives only through get_initial_routeCompleted.
        ''' </summary>
        Public Overloads Sub get_initial_routeAsync(ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal strProduccion As String, ByVal userState As Object)
            ' The callback delegate is created on the first async call and reused afterwards; the
            ' check keeps it to one delegate per operation.
            If (Me.get_initial_routeOperationCompleted Is Nothing) Then
                ' Points the shared callback at Onget_initial_routeOperationCompleted. Each later
                ' call of this operation on this instance passes the same delegate.
                Me.get_initial_routeOperationCompleted = AddressOf Me.Onget_initial_routeOperationCompleted
            End If
            ' Completion is posted to the synchronization context current when this call starts.
            ' In a Windows Forms app started from the UI thread, the Completed event therefore
            ' runs on that thread. Give each concurrent call its own userState if the calls need
            ' to be told apart or cancelled one by one.
            Me.InvokeAsync("get_initial_route", New Object() {str_user_id, str_password, str_hh_id, strProduccion}, Me.get_initial_routeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the base class once the call has completed, failed or been cancelled. The
        ''' synchronization context captured at the start decides which thread runs it.
        ''' </summary>
        Private Sub Onget_initial_routeOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result is dropped silently, including any error or
            ' cancellation.
            If (Not (Me.get_initial_routeCompletedEvent) Is Nothing) Then
                ' The base class passes its completion data as Object. The cast recovers the typed
                ' fields that are forwarded below.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged from the
                ' base class's completion data.
                RaiseEvent get_initial_routeCompleted(Me, New get_initial_routeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same binding style as the other operations. The DataSet return has no base64Binary
        ''' attribute because it is serialized as XML elements, not as bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_item_x_warehou", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_item_x_warehou(ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String) As System.Data.DataSet
            ' A DataSet comes back, not a byte array. Its schema travels in the XML along with the
            ' rows, so the reply is larger than the data alone.
            Dim results() As Object = Me.Invoke("get_item_x_warehou", New Object() {str_hh_id, str_route_id, str_system_company_id})
            ' Nothing passes through the cast unchanged. A value of any type other than DataSet
            ' makes it throw InvalidCastException.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Starts the call with Nothing as userState, so CancelAsync(Nothing) is the only way to
        ''' address it.
        ''' </summary>
        Public Overloads Sub get_item_x_warehouAsync(ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String)
            Me.get_item_x_warehouAsync(str_hh_id, str_route_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' This argument array has to match the one in the blocking get_item_x_warehou. The two are
        ''' separate literals, so a change to one must be copied to the other.
        ''' </summary>
        Public Overloads Sub get_item_x_warehouAsync(ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            ' Only the first async call of this operation finds the field empty and creates the
            ' delegate.
            If (Me.get_item_x_warehouOperationCompleted Is Nothing) Then
                Me.get_item_x_warehouOperationCompleted = AddressOf Me.Onget_item_x_warehouOperationCompleted
            End If
            ' Queues the request and returns. Completion comes back through
            ' get_item_x_warehouOperationCompleted with the userState given here.
            Me.InvokeAsync("get_item_x_warehou", New Object() {str_hh_id, str_route_id, str_system_company_id}, Me.get_item_x_warehouOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs for success, error and cancellation alike. Handlers read Error and Cancelled to
        ''' tell these apart.
        ''' </summary>
        Private Sub Onget_item_x_warehouOperationCompleted(ByVal arg As Object)
            ' Reads the compiler-generated backing field of the event. With no subscriber, nothing
            ' is constructed and the outcome is dropped.
            If (Not (Me.get_item_x_warehouCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the whole Results array on, not just the DataSet. The event argument type
                ' picks the element it exposes.
                RaiseEvent get_item_x_warehouCompleted(Me, New get_item_x_warehouCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No parameters, so with wrapped style the request body is an empty element named after
        ''' the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/test", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub test()
            ' New Object(-1) {} declares an array whose upper bound is -1, which means length 0.
            ' The operation takes no parameters and returns nothing, so only a SOAP fault can
            ' report failure.
            Me.Invoke("test", New Object(-1) {})
        End Sub
        
        ''' <summary>
        ''' Passes Nothing as userState. Concurrent testAsync calls made this way cannot be told
        ''' apart in testCompleted.
        ''' </summary>
        Public Overloads Sub testAsync()
            Me.testAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' A distinct userState per call lets CancelAsync and the testCompleted handler single out
        ''' one test call.
        ''' </summary>
        Public Overloads Sub testAsync(ByVal userState As Object)
            If (Me.testOperationCompleted Is Nothing) Then
                Me.testOperationCompleted = AddressOf Me.OntestOperationCompleted
            End If
            ' The zero-length array matches the parameterless test operation; any elements here
            ' would not match its signature.
            Me.InvokeAsync("test", New Object(-1) {}, Me.testOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards only status data, since a void operation has no Results worth passing on.
        ''' </summary>
        Private Sub OntestOperationCompleted(ByVal arg As Object)
            If (Not (Me.testCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' With no return value, the plain AsyncCompletedEventArgs carries only Error,
                ' Cancelled and UserState.
                RaiseEvent testCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Twelve wrapped string parameters. The byte-array return is marked base64Binary, so the
        ''' reply text is decoded into bytes before it reaches results(0).
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_inventory_pre_sale", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_inventory_pre_sale(ByVal system_company_id As String, ByVal warehouse As String, ByVal str_product_id As String, ByVal str_family_id As String, ByVal str_brand_id As String, ByVal str_flavor_id As String, ByVal str_product_dsc As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_system_company_id As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Both system_company_id (first) and str_system_company_id (last) are sent as separate
            ' elements. Keep each in its position, since the two values are not merged here.
            Dim results() As Object = Me.Invoke("get_inventory_pre_sale", New Object() {system_company_id, warehouse, str_product_id, str_family_id, str_brand_id, str_flavor_id, str_product_dsc, str_route_id, str_user_id, str_password, str_hh_id, str_system_company_id})
            ' Nothing is passed through unchanged. A non-array value would make the cast throw
            ' InvalidCastException.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Forwards all twelve values in order, adding Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_inventory_pre_saleAsync(ByVal system_company_id As String, ByVal warehouse As String, ByVal str_product_id As String, ByVal str_family_id As String, ByVal str_brand_id As String, ByVal str_flavor_id As String, ByVal str_product_dsc As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_system_company_id As String)
            Me.get_inventory_pre_saleAsync(system_company_id, warehouse, str_product_id, str_family_id, str_brand_id, str_flavor_id, str_product_dsc, str_route_id, str_user_id, str_password, str_hh_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' The parameter list duplicates the blocking method's. Any change there must be repeated
        ''' here and in the short overload.
        ''' </summary>
        Public Overloads Sub get_inventory_pre_saleAsync(ByVal system_company_id As String, ByVal warehouse As String, ByVal str_product_id As String, ByVal str_family_id As String, ByVal str_brand_id As String, ByVal str_flavor_id As String, ByVal str_product_dsc As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            If (Me.get_inventory_pre_saleOperationCompleted Is Nothing) Then
                Me.get_inventory_pre_saleOperationCompleted = AddressOf Me.Onget_inventory_pre_saleOperationCompleted
            End If
            ' The same twelve values in the same order as the blocking call, including both
            ' company-id parameters in their own positions.
            Me.InvokeAsync("get_inventory_pre_sale", New Object() {system_company_id, warehouse, str_product_id, str_family_id, str_brand_id, str_flavor_id, str_product_dsc, str_route_id, str_user_id, str_password, str_hh_id, str_system_company_id}, Me.get_inventory_pre_saleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the completion for any get_inventory_pre_saleAsync call on this instance,
        ''' however many are in flight.
        ''' </summary>
        Private Sub Onget_inventory_pre_saleOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_inventory_pre_saleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_inventory_pre_saleCompleted(Me, New get_inventory_pre_saleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Six wrapped string parameters with a String reply. Element names come from the parameter
        ''' names shown.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/mark_as_send_sale_orders", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function mark_as_send_sale_orders(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String) As String
            ' str_arr_sale_orders is a single String, not an array; any list it holds is encoded
            ' by the caller. Here str_hh_id is sent before str_system_company_id.
            Dim results() As Object = Me.Invoke("mark_as_send_sale_orders", New Object() {str_arr_sale_orders, str_user_id, str_password, str_route_id, str_hh_id, str_system_company_id})
            ' The server's reply is returned as is. Any status it encodes is for the caller to
            ' interpret.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form with Nothing as userState. The value order matches the sale-order version,
        ''' str_hh_id before str_system_company_id.
        ''' </summary>
        Public Overloads Sub mark_as_send_sale_ordersAsync(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String)
            Me.mark_as_send_sale_ordersAsync(str_arr_sale_orders, str_user_id, str_password, str_route_id, str_hh_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. Its argument array below follows the same order as the blocking
        ''' mark_as_send_sale_orders.
        ''' </summary>
        Public Overloads Sub mark_as_send_sale_ordersAsync(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            If (Me.mark_as_send_sale_ordersOperationCompleted Is Nothing) Then
                Me.mark_as_send_sale_ordersOperationCompleted = AddressOf Me.Onmark_as_send_sale_ordersOperationCompleted
            End If
            ' Values are copied into the array here, so later changes to the caller's variables do
            ' not affect the request.
            Me.InvokeAsync("mark_as_send_sale_orders", New Object() {str_arr_sale_orders, str_user_id, str_password, str_route_id, str_hh_id, str_system_company_id}, Me.mark_as_send_sale_ordersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises mark_as_send_sale_ordersCompleted when a subscriber exists; otherwise the
        ''' completion has no effect.
        ''' </summary>
        Private Sub Onmark_as_send_sale_ordersOperationCompleted(ByVal arg As Object)
            If (Not (Me.mark_as_send_sale_ordersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mark_as_send_sale_ordersCompleted(Me, New mark_as_send_sale_ordersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same six string parameters as the sale-order operation, but the last two are declared in
        ''' the opposite order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/mark_as_send_invoices", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function mark_as_send_invoices(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal str_hh_id As String) As String
            ' Unlike mark_as_send_sale_orders, this operation sends str_system_company_id before
            ' str_hh_id. Swapping the two arguments at a call site still compiles, but each value
            ' is then sent in the other's element.
            Dim results() As Object = Me.Invoke("mark_as_send_invoices", New Object() {str_arr_sale_orders, str_user_id, str_password, str_route_id, str_system_company_id, str_hh_id})
            ' Returns the server's String unchanged, or Nothing if results(0) is Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. Positional callers must follow this operation's own order:
        ''' str_system_company_id fifth, str_hh_id sixth.
        ''' </summary>
        Public Overloads Sub mark_as_send_invoicesAsync(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal str_hh_id As String)
            Me.mark_as_send_invoicesAsync(str_arr_sale_orders, str_user_id, str_password, str_route_id, str_system_company_id, str_hh_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. Reuses the invoices callback so that completions raise
        ''' mark_as_send_invoicesCompleted.
        ''' </summary>
        Public Overloads Sub mark_as_send_invoicesAsync(ByVal str_arr_sale_orders As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal str_hh_id As String, ByVal userState As Object)
            If (Me.mark_as_send_invoicesOperationCompleted Is Nothing) Then
                Me.mark_as_send_invoicesOperationCompleted = AddressOf Me.Onmark_as_send_invoicesOperationCompleted
            End If
            ' Array order here matches the blocking mark_as_send_invoices exactly.
            Me.InvokeAsync("mark_as_send_invoices", New Object() {str_arr_sale_orders, str_user_id, str_password, str_route_id, str_system_company_id, str_hh_id}, Me.mark_as_send_invoicesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards Results, Error, Cancelled and UserState through
        ''' mark_as_send_invoicesCompletedEventArgs.
        ''' </summary>
        Private Sub Onmark_as_send_invoicesOperationCompleted(ByVal arg As Object)
            If (Not (Me.mark_as_send_invoicesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mark_as_send_invoicesCompleted(Me, New mark_as_send_invoicesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One wrapped parameter and no return element. Failure shows only as a SOAP fault thrown
        ''' from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_sale_orderstest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub get_sale_orderstest(ByVal str_route_id As String)
            ' This call blocks until the server answers, even though nothing is returned.
            Me.Invoke("get_sale_orderstest", New Object() {str_route_id})
        End Sub
        
        ''' <summary>
        ''' Starts get_sale_orderstest without a userState.
        ''' </summary>
        Public Overloads Sub get_sale_orderstestAsync(ByVal str_route_id As String)
            Me.get_sale_orderstestAsync(str_route_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. The result handler reports only status, because there is no reply value.
        ''' </summary>
        Public Overloads Sub get_sale_orderstestAsync(ByVal str_route_id As String, ByVal userState As Object)
            If (Me.get_sale_orderstestOperationCompleted Is Nothing) Then
                Me.get_sale_orderstestOperationCompleted = AddressOf Me.Onget_sale_orderstestOperationCompleted
            End If
            ' Sends the single route id. The callback created above raises
            ' get_sale_orderstestCompleted.
            Me.InvokeAsync("get_sale_orderstest", New Object() {str_route_id}, Me.get_sale_orderstestOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Reached when the call finishes, whether it succeeded, failed or was cancelled.
        ''' </summary>
        Private Sub Onget_sale_orderstestOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_sale_orderstestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' No return value, so only Error, Cancelled and UserState reach the handler.
                RaiseEvent get_sale_orderstestCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Five wrapped string parameters and a String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/mark_as_use_stock_req", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function mark_as_use_stock_req(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String) As String
            ' The reply is a String from the server, returned as received without interpretation.
            Dim results() As Object = Me.Invoke("mark_as_use_stock_req", New Object() {str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id})
            ' The reply String is passed back unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. It forwards the five values with Nothing as userState.
        ''' </summary>
        Public Overloads Sub mark_as_use_stock_reqAsync(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String)
            Me.mark_as_use_stock_reqAsync(str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It reuses or creates the callback for this operation only.
        ''' </summary>
        Public Overloads Sub mark_as_use_stock_reqAsync(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal userState As Object)
            If (Me.mark_as_use_stock_reqOperationCompleted Is Nothing) Then
                Me.mark_as_use_stock_reqOperationCompleted = AddressOf Me.Onmark_as_use_stock_reqOperationCompleted
            End If
            ' Array order matches the blocking mark_as_use_stock_req.
            Me.InvokeAsync("mark_as_use_stock_req", New Object() {str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id}, Me.mark_as_use_stock_reqOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion data through mark_as_use_stock_reqCompletedEventArgs when a handler
        ''' is attached.
        ''' </summary>
        Private Sub Onmark_as_use_stock_reqOperationCompleted(ByVal arg As Object)
            If (Not (Me.mark_as_use_stock_reqCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mark_as_use_stock_reqCompleted(Me, New mark_as_use_stock_reqCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A separate operation from mark_as_use_stock_req, dispatched by its own SOAPAction, with
        ''' six wrapped parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/mark_as_use_stock_req_wh", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function mark_as_use_stock_req_wh(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_req_num_line As String) As String
            ' Same element order as mark_as_use_stock_req, with str_req_num_line added as the
            ' sixth and last element.
            Dim results() As Object = Me.Invoke("mark_as_use_stock_req_wh", New Object() {str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id, str_req_num_line})
            ' The String reply is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. str_req_num_line stays the sixth value.
        ''' </summary>
        Public Overloads Sub mark_as_use_stock_req_whAsync(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_req_num_line As String)
            Me.mark_as_use_stock_req_whAsync(str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id, str_req_num_line, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It keeps its own callback, so completions do not mix with
        ''' mark_as_use_stock_req.
        ''' </summary>
        Public Overloads Sub mark_as_use_stock_req_whAsync(ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_req_num As String, ByVal str_route_id As String, ByVal str_hh_id As String, ByVal str_req_num_line As String, ByVal userState As Object)
            If (Me.mark_as_use_stock_req_whOperationCompleted Is Nothing) Then
                Me.mark_as_use_stock_req_whOperationCompleted = AddressOf Me.Onmark_as_use_stock_req_whOperationCompleted
            End If
            ' Same six values as the blocking call, in the same order.
            Me.InvokeAsync("mark_as_use_stock_req_wh", New Object() {str_system_company_id, str_warehouse_id, str_req_num, str_route_id, str_hh_id, str_req_num_line}, Me.mark_as_use_stock_req_whOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises mark_as_use_stock_req_whCompleted, not mark_as_use_stock_reqCompleted.
        ''' </summary>
        Private Sub Onmark_as_use_stock_req_whOperationCompleted(ByVal arg As Object)
            If (Not (Me.mark_as_use_stock_req_whCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mark_as_use_stock_req_whCompleted(Me, New mark_as_use_stock_req_whCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Eleven wrapped string parameters. The return is marked base64Binary, so the reply
        ''' element is decoded into bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_stock_req", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_stock_req(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Eleven values in signature order. The line break inside the array does not change
            ' their positions.
            Dim results() As Object = Me.Invoke("get_stock_req", New Object() {str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num _
                        , str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id})
            ' Returns the decoded bytes, or Nothing if results(0) is Nothing.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Short form. It forwards the eleven values in order with Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_stock_reqAsync(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String)
            Me.get_stock_reqAsync(str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num, str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. Its argument array below is written on one line but holds the same eleven
        ''' values as the blocking form.
        ''' </summary>
        Public Overloads Sub get_stock_reqAsync(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String, ByVal userState As Object)
            If (Me.get_stock_reqOperationCompleted Is Nothing) Then
                Me.get_stock_reqOperationCompleted = AddressOf Me.Onget_stock_reqOperationCompleted
            End If
            ' The positions here must agree with the blocking get_stock_req. Both arrays list
            ' str_req_num sixth and str_hh_id last.
            Me.InvokeAsync("get_stock_req", New Object() {str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num, str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id}, Me.get_stock_reqOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the completion of get_stock_reqAsync to get_stock_reqCompleted.
        ''' </summary>
        Private Sub Onget_stock_reqOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_stock_reqCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_stock_reqCompleted(Me, New get_stock_reqCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Dispatched by the get_stock_req_wh SOAPAction. The parameter list is identical to
        ''' get_stock_req.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_stock_req_wh", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_stock_req_wh(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Same eleven parameters in the same order as get_stock_req; only the operation name
            ' differs.
            Dim results() As Object = Me.Invoke("get_stock_req_wh", New Object() {str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num _
                        , str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id})
            ' Returns the decoded byte array from this operation's reply.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Short form, with the same eleven values and Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_stock_req_whAsync(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String)
            Me.get_stock_req_whAsync(str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num, str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It uses the _wh callback so the completion raises get_stock_req_whCompleted.
        ''' </summary>
        Public Overloads Sub get_stock_req_whAsync(ByVal str_user_name As String, ByVal str_serie_id As String, ByVal str_location_id As String, ByVal str_doc_entry As String, ByVal str_route_id As String, ByVal str_req_num As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_warehouse_id As String, ByVal str_hh_id As String, ByVal userState As Object)
            If (Me.get_stock_req_whOperationCompleted Is Nothing) Then
                Me.get_stock_req_whOperationCompleted = AddressOf Me.Onget_stock_req_whOperationCompleted
            End If
            ' Argument array identical in order to the blocking get_stock_req_wh.
            Me.InvokeAsync("get_stock_req_wh", New Object() {str_user_name, str_serie_id, str_location_id, str_doc_entry, str_route_id, str_req_num, str_user_id, str_password, str_system_company_id, str_warehouse_id, str_hh_id}, Me.get_stock_req_whOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_stock_req_whCompleted if anything is subscribed.
        ''' </summary>
        Private Sub Onget_stock_req_whOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_stock_req_whCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_stock_req_whCompleted(Me, New get_stock_req_whCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base64Binary attribute sits on the zippedfile parameter, so the upload is encoded.
        ''' The String return needs no such marker.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/send_stock_req", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function send_stock_req(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String) As String
            ' zippedfile is embedded base64-encoded in the request, so the upload grows by about a
            ' third. Both str_system_company and str_system_company_id are sent, as separate
            ' elements.
            Dim results() As Object = Me.Invoke("send_stock_req", New Object() {zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id})
            ' Returns the server's String reply after the whole encoded upload has been answered.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. zippedfile is passed by reference to the same array, not copied.
        ''' </summary>
        Public Overloads Sub send_stock_reqAsync(ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String)
            Me.send_stock_reqAsync(zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. The array it builds below holds a reference to zippedfile, so the bytes
        ''' should stay unchanged until the call completes.
        ''' </summary>
        Public Overloads Sub send_stock_reqAsync(ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            If (Me.send_stock_reqOperationCompleted Is Nothing) Then
                Me.send_stock_reqOperationCompleted = AddressOf Me.Onsend_stock_reqOperationCompleted
            End If
            ' Eleven values in the blocking method's order, with zippedfile first.
            Me.InvokeAsync("send_stock_req", New Object() {zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id}, Me.send_stock_reqOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises send_stock_reqCompleted with the reply, or with the error if the upload failed.
        ''' </summary>
        Private Sub Onsend_stock_reqOperationCompleted(ByVal arg As Object)
            If (Not (Me.send_stock_reqCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent send_stock_reqCompleted(Me, New send_stock_reqCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same parameters as send_stock_req, including the base64Binary marker on zippedfile, sent
        ''' under the send_stock_req_wh SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/send_stock_req_wh", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function send_stock_req_wh(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String) As String
            ' Same parameters and order as send_stock_req, sent to the send_stock_req_wh
            ' operation.
            Dim results() As Object = Me.Invoke("send_stock_req_wh", New Object() {zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id})
            ' Returns this operation's String reply unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. It forwards the eleven values with Nothing as userState.
        ''' </summary>
        Public Overloads Sub send_stock_req_whAsync(ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String)
            Me.send_stock_req_whAsync(zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. Its own callback keeps completions apart from send_stock_reqCompleted.
        ''' </summary>
        Public Overloads Sub send_stock_req_whAsync(ByVal zippedfile() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_ware_house_id As String, ByVal str_system_company As String, ByVal str_user_name As String, ByVal str_location_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            If (Me.send_stock_req_whOperationCompleted Is Nothing) Then
                Me.send_stock_req_whOperationCompleted = AddressOf Me.Onsend_stock_req_whOperationCompleted
            End If
            ' Argument order identical to the blocking send_stock_req_wh.
            Me.InvokeAsync("send_stock_req_wh", New Object() {zippedfile, str_ds_id, str_user_id, str_route_id, str_password, str_ware_house_id, str_system_company, str_user_name, str_location_id, str_hh_id, str_system_company_id}, Me.send_stock_req_whOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises send_stock_req_whCompleted when a subscriber exists.
        ''' </summary>
        Private Sub Onsend_stock_req_whOperationCompleted(ByVal arg As Object)
            If (Not (Me.send_stock_req_whCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent send_stock_req_whCompleted(Me, New send_stock_req_whCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both the zippped_file parameter and the return value are base64Binary, so bytes travel
        ''' encoded in both directions, each about a third larger.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_package", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_package(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal dtFechaRuta As Date) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' dtFechaRuta is sent as an xs:dateTime. Its Kind decides whether an offset is
            ' written: Local writes the machine's offset, Utc writes Z, and Unspecified writes
            ' none. The same clock time can therefore reach the server as different instants.
            Dim results() As Object = Me.Invoke("get_package", New Object() {zippped_file, str_ds_id, str_user_id, str_password, str_hh_id, str_route_id, str_system_company_id, dtFechaRuta})
            ' Returns the decoded reply bytes, or Nothing if results(0) is Nothing.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Short form. The Date is passed by value and keeps its Kind, so the serialized offset is
        ''' the same as in the blocking call.
        ''' </summary>
        Public Overloads Sub get_packageAsync(ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal dtFechaRuta As Date)
            Me.get_packageAsync(zippped_file, str_ds_id, str_user_id, str_password, str_hh_id, str_route_id, str_system_company_id, dtFechaRuta, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. dtFechaRuta is boxed into the array below, copying the value at the moment
        ''' the call starts.
        ''' </summary>
        Public Overloads Sub get_packageAsync(ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_hh_id As String, ByVal str_route_id As String, ByVal str_system_company_id As String, ByVal dtFechaRuta As Date, ByVal userState As Object)
            If (Me.get_packageOperationCompleted Is Nothing) Then
                Me.get_packageOperationCompleted = AddressOf Me.Onget_packageOperationCompleted
            End If
            ' Eight values in signature order, with the Date last.
            Me.InvokeAsync("get_package", New Object() {zippped_file, str_ds_id, str_user_id, str_password, str_hh_id, str_route_id, str_system_company_id, dtFechaRuta}, Me.get_packageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_packageCompleted with the returned bytes in Results.
        ''' </summary>
        Private Sub Onget_packageOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_packageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_packageCompleted(Me, New get_packageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Nine wrapped string parameters and a base64Binary return decoded into bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_qty_product", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_qty_product(ByVal str_jj As String, ByVal warehouse As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_location_id As String, ByVal system_company_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' str_jj is sent first. Both system_company_id and str_system_company_id are sent, as
            ' separate elements.
            Dim results() As Object = Me.Invoke("get_qty_product", New Object() {str_jj, warehouse, str_route_id, str_user_id, str_password, str_location_id, system_company_id, str_hh_id, str_system_company_id})
            ' Returns the decoded bytes from results(0).
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Short form. str_jj stays first and str_system_company_id last.
        ''' </summary>
        Public Overloads Sub get_qty_productAsync(ByVal str_jj As String, ByVal warehouse As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_location_id As String, ByVal system_company_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String)
            Me.get_qty_productAsync(str_jj, warehouse, str_route_id, str_user_id, str_password, str_location_id, system_company_id, str_hh_id, str_system_company_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It creates the get_qty_product callback on first use.
        ''' </summary>
        Public Overloads Sub get_qty_productAsync(ByVal str_jj As String, ByVal warehouse As String, ByVal str_route_id As String, ByVal str_user_id As String, ByVal str_password As String, ByVal str_location_id As String, ByVal system_company_id As String, ByVal str_hh_id As String, ByVal str_system_company_id As String, ByVal userState As Object)
            If (Me.get_qty_productOperationCompleted Is Nothing) Then
                Me.get_qty_productOperationCompleted = AddressOf Me.Onget_qty_productOperationCompleted
            End If
            ' Same nine values, in the same order, as the blocking get_qty_product.
            Me.InvokeAsync("get_qty_product", New Object() {str_jj, warehouse, str_route_id, str_user_id, str_password, str_location_id, system_company_id, str_hh_id, str_system_company_id}, Me.get_qty_productOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_qty_productCompleted when a handler is attached.
        ''' </summary>
        Private Sub Onget_qty_productOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_qty_productCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_qty_productCompleted(Me, New get_qty_productCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Because str_hh_id is ByRef, the operation expects str_hh_id both in the request and as
        ''' an out element in the response. Both byte arrays are base64Binary.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/send_package", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function send_package(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByRef str_hh_id As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal zipped_file_header() As Byte, ByVal strVersionActual As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' str_hh_id goes out in the request and comes back in the response, because it is
            ' ByRef.
            Dim results() As Object = Me.Invoke("send_package", New Object() {zippped_file, str_ds_id, str_user_id, str_route_id, str_password, str_system_company_id, str_hh_id, zipped_file_header, strVersionActual})
            ' The server returns this parameter as an out value in results(1), after the return
            ' value in results(0). The caller's variable is overwritten with whatever the server
            ' sent back.
            str_hh_id = CType(results(1),String)
            ' The return value is read after str_hh_id has been assigned. If this cast throws, the
            ' caller's str_hh_id has already been overwritten.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' str_hh_id is ByVal in both Async overloads, so the value the server sends back cannot
        ''' reach the caller's variable. It arrives only in the results handed to
        ''' send_packageCompleted.
        ''' </summary>
        Public Overloads Sub send_packageAsync(ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_hh_id As String, ByVal zipped_file_header() As Byte, ByVal strVersionActual As String)
            ' Forwards to the long form with Nothing as userState.
            Me.send_packageAsync(zippped_file, str_ds_id, str_user_id, str_route_id, str_password, str_system_company_id, str_hh_id, zipped_file_header, strVersionActual, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It creates the send_package callback on first use.
        ''' </summary>
        Public Overloads Sub send_packageAsync(ByVal zippped_file() As Byte, ByVal str_ds_id As String, ByVal str_user_id As String, ByVal str_route_id As String, ByVal str_password As String, ByVal str_system_company_id As String, ByVal str_hh_id As String, ByVal zipped_file_header() As Byte, ByVal strVersionActual As String, ByVal userState As Object)
            If (Me.send_packageOperationCompleted Is Nothing) Then
                Me.send_packageOperationCompleted = AddressOf Me.Onsend_packageOperationCompleted
            End If
            ' str_hh_id is copied into the array like every other value. The reply value comes
            ' back only through the completion event.
            Me.InvokeAsync("send_package", New Object() {zippped_file, str_ds_id, str_user_id, str_route_id, str_password, str_system_company_id, str_hh_id, zipped_file_header, strVersionActual}, Me.send_packageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when send_packageAsync finishes. Results still has the return bytes first and the
        ''' returned str_hh_id second.
        ''' </summary>
        Private Sub Onsend_packageOperationCompleted(ByVal arg As Object)
            If (Not (Me.send_packageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array goes into send_packageCompletedEventArgs, so both
                ' returned values reach the handler.
                RaiseEvent send_packageCompleted(Me, New send_packageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One wrapped string parameter and a String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/accept_file", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function accept_file(ByVal str_file_name As String) As String
            ' The server's String reply is returned as received.
            Dim results() As Object = Me.Invoke("accept_file", New Object() {str_file_name})
            ' Returns the reply String, or Nothing if results(0) is Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form. It forwards the file name with Nothing as userState.
        ''' </summary>
        Public Overloads Sub accept_fileAsync(ByVal str_file_name As String)
            Me.accept_fileAsync(str_file_name, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It reuses the accept_file callback for every call.
        ''' </summary>
        Public Overloads Sub accept_fileAsync(ByVal str_file_name As String, ByVal userState As Object)
            If (Me.accept_fileOperationCompleted Is Nothing) Then
                Me.accept_fileOperationCompleted = AddressOf Me.Onaccept_fileOperationCompleted
            End If
            ' A one-element array holding the file name.
            Me.InvokeAsync("accept_file", New Object() {str_file_name}, Me.accept_fileOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises accept_fileCompleted when a handler exists.
        ''' </summary>
        Private Sub Onaccept_fileOperationCompleted(ByVal arg As Object)
            If (Not (Me.accept_fileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent accept_fileCompleted(Me, New accept_fileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No parameters and a String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_schema_info", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_schema_info() As String
            ' The operation takes no parameters, hence the zero-length array.
            Dim results() As Object = Me.Invoke("get_schema_info", New Object(-1) {})
            ' Returns the reply String unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form with Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_schema_infoAsync()
            Me.get_schema_infoAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It creates the get_schema_info callback on first use.
        ''' </summary>
        Public Overloads Sub get_schema_infoAsync(ByVal userState As Object)
            If (Me.get_schema_infoOperationCompleted Is Nothing) Then
                Me.get_schema_infoOperationCompleted = AddressOf Me.Onget_schema_infoOperationCompleted
            End If
            ' The same empty argument array as the blocking call.
            Me.InvokeAsync("get_schema_info", New Object(-1) {}, Me.get_schema_infoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_schema_infoCompleted with the String reply in Results.
        ''' </summary>
        Private Sub Onget_schema_infoOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_schema_infoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_schema_infoCompleted(Me, New get_schema_infoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One wrapped string parameter and a Boolean reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/check_new_version", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function check_new_version(ByVal str_static_id As String) As Boolean
            ' The single value goes in the only position the operation takes.
            Dim results() As Object = Me.Invoke("check_new_version", New Object() {str_static_id})
            ' The Boolean comes straight from the response. No version comparison happens on this
            ' side.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Short form with Nothing as userState.
        ''' </summary>
        Public Overloads Sub check_new_versionAsync(ByVal str_static_id As String)
            Me.check_new_versionAsync(str_static_id, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It creates the check_new_version callback on first use.
        ''' </summary>
        Public Overloads Sub check_new_versionAsync(ByVal str_static_id As String, ByVal userState As Object)
            If (Me.check_new_versionOperationCompleted Is Nothing) Then
                Me.check_new_versionOperationCompleted = AddressOf Me.Oncheck_new_versionOperationCompleted
            End If
            ' Sends str_static_id. Its Boolean answer arrives through check_new_versionCompleted.
            Me.InvokeAsync("check_new_version", New Object() {str_static_id}, Me.check_new_versionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises check_new_versionCompleted when a handler exists.
        ''' </summary>
        Private Sub Oncheck_new_versionOperationCompleted(ByVal arg As Object)
            If (Not (Me.check_new_versionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent check_new_versionCompleted(Me, New check_new_versionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No parameters and a String reply. Unlike the other blocking methods, this one changes
        ''' instance state before it sends.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_inbox_path", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_inbox_path() As String
            ' This goes through the shadowed setter, so it also marks the choice as explicit. From
            ' this call on, default credentials stay on for every later operation on this
            ' instance, and a later change of Url no longer turns them off. The async variant
            ' below does not make this assignment.
            Me.UseDefaultCredentials = true
            ' Runs after the credential switch above, so this request goes out with default
            ' credentials whatever Url is set.
            Dim results() As Object = Me.Invoke("get_inbox_path", New Object(-1) {})
            ' Returns the reply String unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form with Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_inbox_pathAsync()
            Me.get_inbox_pathAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. Credentials are whatever the instance holds when this runs, because nothing
        ''' here changes them.
        ''' </summary>
        Public Overloads Sub get_inbox_pathAsync(ByVal userState As Object)
            If (Me.get_inbox_pathOperationCompleted Is Nothing) Then
                Me.get_inbox_pathOperationCompleted = AddressOf Me.Onget_inbox_pathOperationCompleted
            End If
            ' Sends an empty argument array. The reply arrives through get_inbox_pathCompleted.
            Me.InvokeAsync("get_inbox_path", New Object(-1) {}, Me.get_inbox_pathOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_inbox_pathCompleted when a handler exists.
        ''' </summary>
        Private Sub Onget_inbox_pathOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_inbox_pathCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_inbox_pathCompleted(Me, New get_inbox_pathCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' One wrapped string parameter and a String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_system_date", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_system_date(ByVal str_name_culture_info As String) As String
            ' The server date arrives as a String, not a Date. Nothing here parses it, so the
            ' caller has to convert it.
            Dim results() As Object = Me.Invoke("get_system_date", New Object() {str_name_culture_info})
            ' Returns the date text exactly as received, or Nothing if results(0) is Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Short form with Nothing as userState.
        ''' </summary>
        Public Overloads Sub get_system_dateAsync(ByVal str_name_culture_info As String)
            Me.get_system_dateAsync(str_name_culture_info, Nothing)
        End Sub
        
        ''' <summary>
        ''' Long form. It creates the get_system_date callback on first use.
        ''' </summary>
        Public Overloads Sub get_system_dateAsync(ByVal str_name_culture_info As String, ByVal userState As Object)
            If (Me.get_system_dateOperationCompleted Is Nothing) Then
                Me.get_system_dateOperationCompleted = AddressOf Me.Onget_system_dateOperationCompleted
            End If
            ' Sends the culture name as the only value.
            Me.InvokeAsync("get_system_date", New Object() {str_name_culture_info}, Me.get_system_dateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises get_system_dateCompleted with the unparsed String in Results.
        ''' </summary>
        Private Sub Onget_system_dateOperationCompleted(ByVal arg As Object)
            If (Not (Me.get_system_dateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent get_system_dateCompleted(Me, New get_system_dateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels only the call in flight that was started with this same userState. The
        ''' operation's Completed event still fires, with Cancelled set. To cancel one call
        ''' selectively, start it with the long Async overload and a userState of its own.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base implementation. A call through a base-typed reference reaches
            ' the same code, so cancelling works the same either way.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether the constructor turns on default credentials, and whether a later Url
        ''' change turns them off again.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing address is treated as not local instead of being parsed.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Returned before the Uri constructor runs, so a Nothing address never throws
                ' here.
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw UriFormatException.
            ' That exception then surfaces from the constructor or from the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' Counts as local. The constructor turns on default credentials, and the Url
                ' setter may drop them later.
                Return true
            End If
            ' Any other absolute address counts as not local.
            Return false
        End Function
    End Class
    
End Namespace
