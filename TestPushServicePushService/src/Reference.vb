Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="PushServiceSoap", [Namespace]:="http://services.welvitec.net/")>  _
Partial Public Class PushService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Holds the completion callback for pushBrowserChannelAsync. It stays Nothing until the first
    ''' asynchronous push, and that call creates it once. The base class receives it through
    ''' InvokeAsync and calls it when the reply or an error arrives.
    ''' </summary>
    Private pushBrowserChannelOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Completion callback for deleteBrowserChannelForListAsync. It is created on the first
    ''' asynchronous call and reused by every later one.
    ''' </summary>
    Private deleteBrowserChannelForListOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Completion callback for deleteBrowserChannelAsync. It follows the same lazy, create-once
    ''' pattern as the push callback.
    ''' </summary>
    Private deleteBrowserChannelOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Completion callback for getPushListsAsync. It is created on the first asynchronous call and
    ''' then reused.
    ''' </summary>
    Private getPushListsOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New()
        ' The base constructor must run before Url is set, because the protocol object is not
        ' usable until it does.
        MyBase.New
        ' Every new proxy takes its endpoint from the application settings value, so changing that
        ' setting redirects all calls. A single instance can still be pointed elsewhere by
        ' assigning Url after construction.
        Me.Url = Global.TestPushService.PushService.My.MySettings.Default.TestPushService_PushService1_PushService
    End Sub
    
    '''<remarks/>
    Public Event pushBrowserChannelCompleted As pushBrowserChannelCompletedEventHandler
    
    '''<remarks/>
    Public Event deleteBrowserChannelForListCompleted As deleteBrowserChannelForListCompletedEventHandler
    
    '''<remarks/>
    Public Event deleteBrowserChannelCompleted As deleteBrowserChannelCompletedEventHandler
    
    '''<remarks/>
    Public Event getPushListsCompleted As getPushListsCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.welvitec.net/pushBrowserChannel", RequestNamespace:="http://services.welvitec.net/", ResponseNamespace:="http://services.welvitec.net/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function pushBrowserChannel(ByVal contentURL As String, ByVal title As String, ByVal description As String, ByVal channelId As String, ByVal readIconURL As String, ByVal unreadIconURL As String, ByVal ribbonPosition As Integer, ByVal priority As pushPriority, ByVal deliverBefore As Date, ByVal cacheDays As Integer, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal rawContent() As Byte, ByVal includeLinkDepth As Integer, ByVal maxLinkCount As Integer, ByVal notifyURL As String, ByVal makeActive As Boolean, ByVal targetList() As String) As pushResult()
        ' Invoke sends the values by position in the order of the method's parameters, so this
        ' array must list them in exactly that order. For example, ribbonPosition must sit at
        ' index 6, or the serializer would send wrong values. The call blocks until the reply
        ' arrives, and a SOAP fault surfaces as an exception here. rawContent travels as base64
        ' text because of the attribute on its parameter, and priority is sent as the member name,
        ' so pushPriority.high goes out as high.
        Dim results() As Object = Me.Invoke("pushBrowserChannel", New Object() {contentURL, title, description, channelId, readIconURL, unreadIconURL, ribbonPosition, priority, deliverBefore, cacheDays, rawContent, includeLinkDepth, maxLinkCount, notifyURL, makeActive, targetList})
        ' Element 0 of the reply holds the return value. The cast gives Nothing when the reply has
        ' no array, so callers must handle Nothing as well as an empty array.
        Return CType(results(0),pushResult())
    End Function
    
    '''<remarks/>
    Public Overloads Sub pushBrowserChannelAsync(ByVal contentURL As String, ByVal title As String, ByVal description As String, ByVal channelId As String, ByVal readIconURL As String, ByVal unreadIconURL As String, ByVal ribbonPosition As Integer, ByVal priority As pushPriority, ByVal deliverBefore As Date, ByVal cacheDays As Integer, ByVal rawContent() As Byte, ByVal includeLinkDepth As Integer, ByVal maxLinkCount As Integer, ByVal notifyURL As String, ByVal makeActive As Boolean, ByVal targetList() As String)
        ' Passes Nothing as the state object. Handlers then cannot use UserState to tell
        ' overlapping pushes apart.
        Me.pushBrowserChannelAsync(contentURL, title, description, channelId, readIconURL, unreadIconURL, ribbonPosition, priority, deliverBefore, cacheDays, rawContent, includeLinkDepth, maxLinkCount, notifyURL, makeActive, targetList, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub pushBrowserChannelAsync(ByVal contentURL As String, ByVal title As String, ByVal description As String, ByVal channelId As String, ByVal readIconURL As String, ByVal unreadIconURL As String, ByVal ribbonPosition As Integer, ByVal priority As pushPriority, ByVal deliverBefore As Date, ByVal cacheDays As Integer, ByVal rawContent() As Byte, ByVal includeLinkDepth As Integer, ByVal maxLinkCount As Integer, ByVal notifyURL As String, ByVal makeActive As Boolean, ByVal targetList() As String, ByVal userState As Object)
        ' The delegate is built only on the first asynchronous push. Later calls reuse it, so each
        ' call does not allocate a new one.
        If (Me.pushBrowserChannelOperationCompleted Is Nothing) Then
            ' The delegate points at the private handler below, which turns the raw completion
            ' argument into the typed event.
            Me.pushBrowserChannelOperationCompleted = AddressOf Me.OnpushBrowserChannelOperationCompleted
        End If
        ' Returns at once without waiting for the reply. The parameter values travel in the same
        ' order as the synchronous call, and the callback and userState are handed to the base
        ' class so they reach the handler with the reply.
        Me.InvokeAsync("pushBrowserChannel", New Object() {contentURL, title, description, channelId, readIconURL, unreadIconURL, ribbonPosition, priority, deliverBefore, cacheDays, rawContent, includeLinkDepth, maxLinkCount, notifyURL, makeActive, targetList}, Me.pushBrowserChannelOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' The base class calls this when the asynchronous push finishes. arg is the
    ''' InvokeCompletedEventArgs that carries the results, the error, the cancel flag and the state.
    ''' </summary>
    Private Sub OnpushBrowserChannelOperationCompleted(ByVal arg As Object)
        ' pushBrowserChannelCompletedEvent is the hidden field Visual Basic creates behind the
        ' event. It is Nothing when no handler is attached, and then the reply, including any
        ' error, is dropped without notice.
        If (Not (Me.pushBrowserChannelCompletedEvent) Is Nothing) Then
            ' The cast relies on the base class always passing InvokeCompletedEventArgs to this
            ' callback.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The typed arguments keep the error and cancel flag, so a handler that reads Result
            ' after a failed call gets the exception instead of a value.
            RaiseEvent pushBrowserChannelCompleted(Me, New pushBrowserChannelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.welvitec.net/deleteBrowserChannelForList", RequestNamespace:="http://services.welvitec.net/", ResponseNamespace:="http://services.welvitec.net/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function deleteBrowserChannelForList(ByVal channelId As String, ByVal notifyURL As String, ByVal targetList() As String) As pushResult()
        ' Invoke needs channelId, notifyURL and targetList in this positional order. The call
        ' blocks until the service replies or faults.
        Dim results() As Object = Me.Invoke("deleteBrowserChannelForList", New Object() {channelId, notifyURL, targetList})
        ' Element 0 is the array of per-target results. It is Nothing when the reply omits it.
        Return CType(results(0),pushResult())
    End Function
    
    '''<remarks/>
    Public Overloads Sub deleteBrowserChannelForListAsync(ByVal channelId As String, ByVal notifyURL As String, ByVal targetList() As String)
        ' Uses no state object, so overlapping calls of this kind can't be told apart in the
        ' completion handler.
        Me.deleteBrowserChannelForListAsync(channelId, notifyURL, targetList, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub deleteBrowserChannelForListAsync(ByVal channelId As String, ByVal notifyURL As String, ByVal targetList() As String, ByVal userState As Object)
        ' The callback is created once, on the first asynchronous call, and then reused.
        If (Me.deleteBrowserChannelForListOperationCompleted Is Nothing) Then
            ' The delegate points at the private handler that raises the typed completion event.
            Me.deleteBrowserChannelForListOperationCompleted = AddressOf Me.OndeleteBrowserChannelForListOperationCompleted
        End If
        ' Sends the same three values in the same order as the synchronous method and returns
        ' without waiting.
        Me.InvokeAsync("deleteBrowserChannelForList", New Object() {channelId, notifyURL, targetList}, Me.deleteBrowserChannelForListOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' The base class calls this with an InvokeCompletedEventArgs once the asynchronous delete for
    ''' the list finishes.
    ''' </summary>
    Private Sub OndeleteBrowserChannelForListOperationCompleted(ByVal arg As Object)
        ' With no handler attached, the result and any error are discarded.
        If (Not (Me.deleteBrowserChannelForListCompletedEvent) Is Nothing) Then
            ' The base class always supplies InvokeCompletedEventArgs here, so the cast holds.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The error and cancel state travel with the results, so Result throws for a failed
            ' call.
            RaiseEvent deleteBrowserChannelForListCompleted(Me, New deleteBrowserChannelForListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.welvitec.net/deleteBrowserChannel", RequestNamespace:="http://services.welvitec.net/", ResponseNamespace:="http://services.welvitec.net/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function deleteBrowserChannel(ByVal channelId As String, ByVal notifyURL As String) As pushResult()
        ' The order channelId, notifyURL must match the parameter order. Invoke blocks until the
        ' service answers or faults.
        Dim results() As Object = Me.Invoke("deleteBrowserChannel", New Object() {channelId, notifyURL})
        ' Returns element 0, which is Nothing if the reply carries no result array.
        Return CType(results(0),pushResult())
    End Function
    
    '''<remarks/>
    Public Overloads Sub deleteBrowserChannelAsync(ByVal channelId As String, ByVal notifyURL As String)
        ' Forwards with Nothing as userState.
        Me.deleteBrowserChannelAsync(channelId, notifyURL, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub deleteBrowserChannelAsync(ByVal channelId As String, ByVal notifyURL As String, ByVal userState As Object)
        ' The completion delegate is created only once, on first use.
        If (Me.deleteBrowserChannelOperationCompleted Is Nothing) Then
            ' The delegate points at the private handler for this operation.
            Me.deleteBrowserChannelOperationCompleted = AddressOf Me.OndeleteBrowserChannelOperationCompleted
        End If
        ' Returns immediately. The reply comes back through the cached callback, together with
        ' userState.
        Me.InvokeAsync("deleteBrowserChannel", New Object() {channelId, notifyURL}, Me.deleteBrowserChannelOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' The base class calls this with an InvokeCompletedEventArgs once the asynchronous delete
    ''' completes.
    ''' </summary>
    Private Sub OndeleteBrowserChannelOperationCompleted(ByVal arg As Object)
        ' The event's hidden backing field is Nothing when no handler is attached. The outcome is
        ' then ignored.
        If (Not (Me.deleteBrowserChannelCompletedEvent) Is Nothing) Then
            ' The cast relies on the base class always passing InvokeCompletedEventArgs.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The exception and cancel flag travel with the results, so Result throws for a failed
            ' call.
            RaiseEvent deleteBrowserChannelCompleted(Me, New deleteBrowserChannelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.welvitec.net/getPushLists", RequestNamespace:="http://services.welvitec.net/", ResponseNamespace:="http://services.welvitec.net/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function getPushLists() As pushList()
        ' New Object(-1) {} is an array with no elements, because an upper bound of -1 means zero
        ' items. The web method takes no parameters.
        Dim results() As Object = Me.Invoke("getPushLists", New Object(-1) {})
        ' Element 0 is the array of lists, or Nothing when the reply has none.
        Return CType(results(0),pushList())
    End Function
    
    '''<remarks/>
    Public Overloads Sub getPushListsAsync()
        ' Forwards with Nothing as userState.
        Me.getPushListsAsync(Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub getPushListsAsync(ByVal userState As Object)
        ' The completion delegate is built only on the first asynchronous request.
        If (Me.getPushListsOperationCompleted Is Nothing) Then
            ' The delegate points at the private handler that raises getPushListsCompleted.
            Me.getPushListsOperationCompleted = AddressOf Me.OngetPushListsOperationCompleted
        End If
        ' Sends the same empty parameter array as the synchronous call and returns without
        ' waiting.
        Me.InvokeAsync("getPushLists", New Object(-1) {}, Me.getPushListsOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' The base class calls this with an InvokeCompletedEventArgs once the asynchronous list
    ''' request completes.
    ''' </summary>
    Private Sub OngetPushListsOperationCompleted(ByVal arg As Object)
        ' Nothing is raised when no handler is attached, so failures go unseen.
        If (Not (Me.getPushListsCompletedEvent) Is Nothing) Then
            ' The base class always passes InvokeCompletedEventArgs, so the cast holds.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Result on these arguments throws if the request failed or was cancelled.
            RaiseEvent getPushListsCompleted(Me, New getPushListsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Shadows hides the base method but calls it unchanged. It cancels the pending call that
        ' was started with this userState. The completion event then reports Cancelled, and
        ' reading Result throws.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.welvitec.net/")>  _
Partial Public Class pushResult
    
    ''' <summary>
    ''' The property names of this class carry no XmlElement attribute. The XML serializer
    ''' therefore maps each public property name, case-sensitively, to an element in the service
    ''' namespace. Renaming a property breaks the mapping to the reply.
    ''' </summary>
    Private actionField As pushAction
    
    ''' <summary>
    ''' Reads as 0 when the reply omits the element, which looks the same as a real code of 0.
    ''' </summary>
    Private resultCodeField As Integer
    
    ''' <summary>
    ''' Every String field here stays Nothing when its element is absent from the reply.
    ''' </summary>
    Private resultField As String
    
    ''' <summary>
    ''' Filled from the email element of the reply. The serializer matches the property name, not
    ''' this field name.
    ''' </summary>
    Private emailField As String
    
    ''' <summary>
    ''' Filled from the pin element of the reply.
    ''' </summary>
    Private pinField As String
    
    ''' <summary>
    ''' Filled from the channelId element of the reply.
    ''' </summary>
    Private channelIdField As String
    
    ''' <summary>
    ''' Filled from the pushId element of the reply.
    ''' </summary>
    Private pushIdField As String
    
    '''<remarks/>
    Public Property action() As pushAction
        Get
            ' Reads as the first enum member, none, when the reply omits the element.
            Return Me.actionField
        End Get
        Set
            ' The serializer calls this while reading the reply. If the text is not a pushAction
            ' member name, deserialization fails before this setter runs.
            Me.actionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property resultCode() As Integer
        Get
            ' The value can't tell a missing element from a real 0.
            Return Me.resultCodeField
        End Get
        Set
            ' No range check is made, so any Integer from the reply is stored.
            Me.resultCodeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property result() As String
        Get
            ' Returns Nothing when the reply had no result element.
            Return Me.resultField
        End Get
        Set
            ' Any string is accepted, including Nothing.
            Me.resultField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property email() As String
        Get
            ' Returns Nothing when the email element is absent.
            Return Me.emailField
        End Get
        Set
            ' Any string is accepted without checking.
            Me.emailField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property pin() As String
        Get
            ' Returns Nothing when the pin element is absent.
            Return Me.pinField
        End Get
        Set
            ' Any string is accepted without checking.
            Me.pinField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property channelId() As String
        Get
            ' Returns Nothing when the reply has no channelId element.
            Return Me.channelIdField
        End Get
        Set
            ' Any string is accepted without checking.
            Me.channelIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property pushId() As String
        Get
            ' Returns Nothing when the pushId element is absent.
            Return Me.pushIdField
        End Get
        Set
            ' Any string is accepted without checking.
            Me.pushIdField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.welvitec.net/")>  _
Partial Public Class pushList
    
    ''' <summary>
    ''' As in pushResult, each property name must match the service's element name exactly for
    ''' the value to be filled in.
    ''' </summary>
    Private nameField As String
    
    ''' <summary>
    ''' Filled from the channelId element of each list entry. It stays Nothing if that element is
    ''' absent.
    ''' </summary>
    Private channelIdField As String
    
    ''' <summary>
    ''' Filled from the title element. It stays Nothing if that element is absent.
    ''' </summary>
    Private titleField As String
    
    ''' <summary>
    ''' Filled from contentUrl. The property's casing must match the element exactly, so contentURL
    ''' would not match.
    ''' </summary>
    Private contentUrlField As String
    
    ''' <summary>
    ''' Filled from the type element, which is kept as free text rather than an enum.
    ''' </summary>
    Private typeField As String
    
    '''<remarks/>
    Public Property name() As String
        Get
            ' Returns Nothing when the reply had no name element.
            Return Me.nameField
        End Get
        Set
            ' Any string is accepted, with no validation.
            Me.nameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property channelId() As String
        Get
            ' Returns Nothing when channelId is absent.
            Return Me.channelIdField
        End Get
        Set
            ' Any string is accepted, with no validation.
            Me.channelIdField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property title() As String
        Get
            ' Returns Nothing when title is absent.
            Return Me.titleField
        End Get
        Set
            ' Any string is accepted, with no validation.
            Me.titleField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property contentUrl() As String
        Get
            ' Returns Nothing when contentUrl is absent.
            Return Me.contentUrlField
        End Get
        Set
            ' Any string is accepted, with no validation.
            Me.contentUrlField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property type() As String
        Get
            ' Returns Nothing when type is absent.
            Return Me.typeField
        End Get
        Set
            ' Any string is accepted, with no validation.
            Me.typeField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class pushBrowserChannelCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the raw return values of the web method, indexed by position in the reply.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly builds these arguments for the completion event.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base class keeps exception, cancelled and userState. RaiseExceptionIfNecessary
        ' reads them later, so they must be passed through unchanged.
        MyBase.New(exception, cancelled, userState)
        ' Only the array reference is kept, not a copy. Later changes to that array show
        ' through Result.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As pushResult()
        Get
            ' This check must stay ahead of the read below. It throws if the call failed or
            ' was cancelled, so Result never hands back a value from a failed call.
            Me.RaiseExceptionIfNecessary
            ' The service's return value is always the first element of results. The cast
            ' yields Nothing when the reply carried no array, so callers must handle a null
            ' Result as well as an empty one.
            Return CType(Me.results(0),pushResult())
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class deleteBrowserChannelForListCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply values for the list delete. Element 0 holds the result array.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Same pattern as the push completion arguments: the base class keeps the state, and this
    ''' class keeps the raw return array.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base class keeps the error, the cancel flag and the state that
        ' RaiseExceptionIfNecessary checks.
        MyBase.New(exception, cancelled, userState)
        ' Only the reference is stored, so changes to the passed array show through Result.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As pushResult()
        Get
            ' Throws on failure or cancellation before results is read, since results may not
            ' hold a usable value in those cases.
            Me.RaiseExceptionIfNecessary
            ' Element 0 is the result array. It is Nothing when the reply carried none.
            Return CType(Me.results(0),pushResult())
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class deleteBrowserChannelCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply values for the single-channel delete. Element 0 holds the result array.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Only code in this assembly can create these arguments, and it does so from the completion
    ''' handler.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base class keeps the error, the cancel flag and the state used later by
        ' RaiseExceptionIfNecessary.
        MyBase.New(exception, cancelled, userState)
        ' The array reference is stored as is, without a copy.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As pushResult()
        Get
            ' Throws on failure or cancellation before results is read, since results may not
            ' hold a usable value in those cases.
            Me.RaiseExceptionIfNecessary
            ' Returns element 0, which is Nothing if the reply carried no array.
            Return CType(Me.results(0),pushResult())
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class getPushListsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply values for the list request. Element 0 holds the pushList array.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Only code in this assembly can create these arguments, and it does so from the completion
    ''' handler.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base class keeps the error, the cancel flag and the state that the Result check
        ' reads.
        MyBase.New(exception, cancelled, userState)
        ' The reference is kept without a copy, so later changes to the array show through Result.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As pushList()
        Get
            ' Throws on failure or cancellation before results is read, since results may not
            ' hold a usable value in those cases.
            Me.RaiseExceptionIfNecessary
            ' Element 0 is the list array returned by the service. It is Nothing when the
            ' reply carried no array.
            Return CType(Me.results(0),pushList())
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.welvitec.net/")>  _
Public Enum pushAction
    
    '''<remarks/>
    none
    
    '''<remarks/>
    browserChannel
    
    '''<remarks/>
    browserContent
    
    '''<remarks/>
    browserMessage
    
    '''<remarks/>
    browserChannelDelete
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
Public Delegate Sub pushBrowserChannelCompletedEventHandler(ByVal sender As Object, ByVal e As pushBrowserChannelCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
Public Delegate Sub deleteBrowserChannelForListCompletedEventHandler(ByVal sender As Object, ByVal e As deleteBrowserChannelForListCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
Public Delegate Sub deleteBrowserChannelCompletedEventHandler(ByVal sender As Object, ByVal e As deleteBrowserChannelCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
Public Delegate Sub getPushListsCompletedEventHandler(ByVal sender As Object, ByVal e As getPushListsCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.1433"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.welvitec.net/")>  _
Public Enum pushPriority
    
    '''<remarks/>
    none
    
    '''<remarks/>
    low
    
    '''<remarks/>
    medium
    
    '''<remarks/>
    high
End Enum
