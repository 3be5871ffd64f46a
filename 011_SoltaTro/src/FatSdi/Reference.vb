' Wraps a remote SOAP web service as a client class. Each of the twelve operations sends
' CodTrasmittente and PartitaIva first, and the Put and Commit operations also send a typed array;
' each returns one deserialized response object. Every operation has a blocking form built on
' Invoke and two non-blocking overloads built on InvokeAsync. The non-blocking forms route
' completion through a lazily created callback field to a private handler, which re-raises the
' outcome as a typed Completed event. All calls on an instance share the endpoint Url, the
' credential setting and the FatSdiWebAuthenticationValue object, which every operation attaches
' as a SOAP header. The Url and UseDefaultCredentials properties share a flag, so default
' credentials switched on automatically for a local high-port endpoint are switched off when the
' client moves to another host, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FatSdi
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members. DesignerCategory("code")
    ''' opens the file as code rather than in a designer. The binding name and namespace, together
    ''' with each method's SoapDocumentMethod action, decide the SOAP action and XML namespace the
    ''' server receives, so changing any of them breaks matching on the server side.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="FatSdiWebSoap", [Namespace]:="http://www.fatturapa.it")>  _
    Public Class FatSdiWeb
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for the header object. Every call on this instance serializes whatever
        ''' object this field references at call time into the SOAP header, so it must be assigned
        ''' before any call whose request should carry it.
        ''' </summary>
        Private fatSdiWebAuthenticationValueField As FatSdiWebAuthentication
        
        ''' <summary>
        ''' One completion delegate per operation. Each is Nothing until that operation's userState
        ''' overload first runs, then it is created once and reused by every later async call of
        ''' that operation.
        ''' </summary>
        Private PutFattureTxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEsitiTxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CommitEsitiTxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMessaggiTxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CommitMessaggiTxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The callbacks for the Rx operations follow the same lazy, create-once pattern as the Tx
        ''' ones above.
        ''' </summary>
        Private GetFattureRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CommitFattureRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private PutRisposteRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEsitiRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CommitEsitiRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetNotificheDecTerRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        Private CommitNotificheDecTerRxV10OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a local
        ''' endpoint, which is the one state the Url setter may undo. It becomes True when the
        ''' constructor sees a non-local endpoint, or when the caller assigns UseDefaultCredentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Construction order matters here. The Url is assigned before the local check, so the
        ''' check reads the configured endpoint, and the flag is reset last.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from the application setting SoltaTro_FatSdi_FatSdiWeb, so
            ' pointing the client elsewhere needs no code change. This assignment runs through the
            ' shadowing Url setter below.
            Me.Url = My.MySettings.Default.SoltaTro_FatSdi_FatSdiWeb
            ' Only a localhost URL on port 1024 or above passes. For example, localhost on port
            ' 8080 turns default credentials on, while localhost on port 80, or any other host
            ' name, leaves them at the base value.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Goes through the shadowing property, which also sets the flag to True as a side
                ' effect.
                Me.UseDefaultCredentials = true
                ' Must follow the line above. It undoes the flag that the property setter just
                ' raised, marking the credentials as automatic so the Url setter may revert them.
                ' Swapping the two lines would leave the flag True, and credentials would stay on
                ' after moving to a remote host.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint leaves UseDefaultCredentials at its base value and locks
                ' the flag, so later Url changes on this instance never touch credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' The SoapHeader attributes on every operation name this property by the string
        ''' "FatSdiWebAuthenticationValue". Renaming it without updating those strings would leave
        ''' the header unbound.
        ''' </summary>
        Public Property FatSdiWebAuthenticationValue() As FatSdiWebAuthentication
            Get
                Return Me.fatSdiWebAuthenticationValueField
            End Get
            Set
                Me.fatSdiWebAuthenticationValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base Url so that changing endpoints can also revert automatic default
        ''' credentials. Code that assigns Url through a reference typed as the base class goes
        ''' straight to MyBase.Url and skips this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current endpoint is local, the credentials
                ' were switched on automatically, and the new endpoint is not local. Moving from
                ' localhost port 8080 to a remote host turns them off; moving from localhost 8080
                ' to localhost 9090 leaves them on. AndAlso short-circuits, so the new value is
                ' parsed by Uri only when the first two conditions hold.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes to MyBase, not Me, so the flag stays False; assigning through the
                    ' shadowing property would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned last so that the check above compares the old endpoint with the new
                ' one.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment by a caller, True or False, marks the credential choice as explicit. From
        ''' then on the Url setter leaves credentials alone.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Only the async overloads raise these events, each once per finished call, whether it
        ''' succeeded, failed or was cancelled. The blocking methods return their result directly
        ''' and never raise them.
        ''' </summary>
        Public Event PutFattureTxV10Completed As PutFattureTxV10CompletedEventHandler
        
        Public Event GetEsitiTxV10Completed As GetEsitiTxV10CompletedEventHandler
        
        Public Event CommitEsitiTxV10Completed As CommitEsitiTxV10CompletedEventHandler
        
        Public Event GetMessaggiTxV10Completed As GetMessaggiTxV10CompletedEventHandler
        
        Public Event CommitMessaggiTxV10Completed As CommitMessaggiTxV10CompletedEventHandler
        
        Public Event GetFattureRxV10Completed As GetFattureRxV10CompletedEventHandler
        
        Public Event CommitFattureRxV10Completed As CommitFattureRxV10CompletedEventHandler
        
        Public Event PutRisposteRxV10Completed As PutRisposteRxV10CompletedEventHandler
        
        Public Event GetEsitiRxV10Completed As GetEsitiRxV10CompletedEventHandler
        
        Public Event CommitEsitiRxV10Completed As CommitEsitiRxV10CompletedEventHandler
        
        Public Event GetNotificheDecTerRxV10Completed As GetNotificheDecTerRxV10CompletedEventHandler
        
        Public Event CommitNotificheDecTerRxV10Completed As CommitNotificheDecTerRxV10CompletedEventHandler
        
        ''' <summary>
        ''' SoapHeader names the property whose value travels as a request header.
        ''' SoapDocumentMethod fixes the SOAP action and the wrapped literal style, so the three
        ''' arguments become child elements of one request element, in parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/PutFattureTxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PutFattureTxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal FattureTx() As FatturaTxV10_Type) As FatturaTxOutV10_Type
            ' Invoke looks the method up by this name string, which must equal the method's own
            ' name. It serializes the argument array, posts the request and blocks until the reply
            ' arrives. A SOAP fault or transport failure surfaces as an exception rather than a
            ' result.
            Dim results() As Object = Me.Invoke("PutFattureTxV10", New Object() {CodTrasmittente, PartitaIva, FattureTx})
            ' The wrapped response has a single return value, so element 0 of the results array
            ' holds the whole FatturaTxOutV10_Type.
            Return CType(results(0),FatturaTxOutV10_Type)
        End Function
        
        ''' <summary>
        ''' Shorthand overload that passes Nothing as userState, so its Completed event reports
        ''' Nothing there.
        ''' </summary>
        Public Overloads Sub PutFattureTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal FattureTx() As FatturaTxV10_Type)
            Me.PutFattureTxV10Async(CodTrasmittente, PartitaIva, FattureTx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request is queued. The outcome arrives only through
        ''' PutFattureTxV10Completed.
        ''' </summary>
        Public Overloads Sub PutFattureTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal FattureTx() As FatturaTxV10_Type, ByVal userState As Object)
            ' Lazy creation means the first async call of this operation pays for the delegate,
            ' and every later call reuses it.
            If (Me.PutFattureTxV10OperationCompleted Is Nothing) Then
                Me.PutFattureTxV10OperationCompleted = AddressOf Me.OnPutFattureTxV10OperationCompleted
            End If
            ' The base class captures the caller's synchronization context here, so the callback,
            ' and therefore the event, runs on that context (for example a UI thread) rather than
            ' on a network thread.
            Me.InvokeAsync("PutFattureTxV10", New Object() {CodTrasmittente, PartitaIva, FattureTx}, Me.PutFattureTxV10OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion data as a plain Object, which is why it is cast
        ''' back to InvokeCompletedEventArgs before the typed args are built.
        ''' </summary>
        Private Sub OnPutFattureTxV10OperationCompleted(ByVal arg As Object)
            ' The hidden event field is Nothing when no handler is attached. In that case the
            ' reply, or any error, is not passed on to anyone.
            If (Not (Me.PutFattureTxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed args, so one
                ' handler sees the value, the failure and the caller's token together.
                RaiseEvent PutFattureTxV10Completed(Me, New PutFattureTxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same header and wrapped binding as PutFattureTxV10, but the request carries only the two
        ''' identifying strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/GetEsitiTxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEsitiTxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String) As EsitoTxOutV10_Type
            ' Blocks until the service answers. The argument array has two entries because this
            ' operation takes no item array.
            Dim results() As Object = Me.Invoke("GetEsitiTxV10", New Object() {CodTrasmittente, PartitaIva})
            Return CType(results(0),EsitoTxOutV10_Type)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so callers that run several of these calls at once cannot
        ''' tell their completions apart through userState.
        ''' </summary>
        Public Overloads Sub GetEsitiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String)
            Me.GetEsitiTxV10Async(CodTrasmittente, PartitaIva, Nothing)
        End Sub
        
        Public Overloads Sub GetEsitiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal userState As Object)
            ' Created only once, on the first async call of this operation.
            If (Me.GetEsitiTxV10OperationCompleted Is Nothing) Then
                Me.GetEsitiTxV10OperationCompleted = AddressOf Me.OnGetEsitiTxV10OperationCompleted
            End If
            ' The userState given here comes back unchanged in GetEsitiTxV10CompletedEventArgs and
            ' also identifies the call for CancelAsync.
            Me.InvokeAsync("GetEsitiTxV10", New Object() {CodTrasmittente, PartitaIva}, Me.GetEsitiTxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetEsitiTxV10OperationCompleted(ByVal arg As Object)
            ' No handler attached means the outcome is not passed on.
            If (Not (Me.GetEsitiTxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEsitiTxV10Completed(Me, New GetEsitiTxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The third argument is an array of CommitEsitoTxV10_Type, serialized as a single
        ''' parameter element after the two identifying strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/CommitEsitiTxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CommitEsitiTxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiTx() As CommitEsitoTxV10_Type) As CommitEsitoTxOutV10_Type
            ' The argument order must match the parameter order declared above, because the array
            ' is bound to the request element's children by position.
            Dim results() As Object = Me.Invoke("CommitEsitiTxV10", New Object() {CodTrasmittente, PartitaIva, CommitEsitiTx})
            Return CType(results(0),CommitEsitoTxOutV10_Type)
        End Function
        
        Public Overloads Sub CommitEsitiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiTx() As CommitEsitoTxV10_Type)
            Me.CommitEsitiTxV10Async(CodTrasmittente, PartitaIva, CommitEsitiTx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same async pattern as the other operations, with the CommitEsitiTx array passed through
        ''' unchanged in the argument array.
        ''' </summary>
        Public Overloads Sub CommitEsitiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiTx() As CommitEsitoTxV10_Type, ByVal userState As Object)
            If (Me.CommitEsitiTxV10OperationCompleted Is Nothing) Then
                Me.CommitEsitiTxV10OperationCompleted = AddressOf Me.OnCommitEsitiTxV10OperationCompleted
            End If
            Me.InvokeAsync("CommitEsitiTxV10", New Object() {CodTrasmittente, PartitaIva, CommitEsitiTx}, Me.CommitEsitiTxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnCommitEsitiTxV10OperationCompleted(ByVal arg As Object)
            ' Handlers are read at completion time, so a handler attached after the call was
            ' queued but before it finished still receives the result.
            If (Not (Me.CommitEsitiTxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CommitEsitiTxV10Completed(Me, New CommitEsitiTxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same two identifying strings as GetEsitiTxV10 and returns a
        ''' MessaggioTxOutV10_Type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/GetMessaggiTxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMessaggiTxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String) As MessaggioTxOutV10_Type
            ' Any exception thrown by Invoke propagates unchanged to the caller of this method.
            Dim results() As Object = Me.Invoke("GetMessaggiTxV10", New Object() {CodTrasmittente, PartitaIva})
            Return CType(results(0),MessaggioTxOutV10_Type)
        End Function
        
        Public Overloads Sub GetMessaggiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String)
            Me.GetMessaggiTxV10Async(CodTrasmittente, PartitaIva, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback field for this operation is separate from the others, so its completions
        ''' are never routed to another operation's event.
        ''' </summary>
        Public Overloads Sub GetMessaggiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal userState As Object)
            If (Me.GetMessaggiTxV10OperationCompleted Is Nothing) Then
                Me.GetMessaggiTxV10OperationCompleted = AddressOf Me.OnGetMessaggiTxV10OperationCompleted
            End If
            ' Queued in the background, and control returns at once.
            Me.InvokeAsync("GetMessaggiTxV10", New Object() {CodTrasmittente, PartitaIva}, Me.GetMessaggiTxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMessaggiTxV10OperationCompleted(ByVal arg As Object)
            ' The guard and the raise both use the same hidden event field.
            If (Not (Me.GetMessaggiTxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetMessaggiTxV10Completed(Me, New GetMessaggiTxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same binding as the other operations, with an array of CommitMessaggioTxV10_Type as the
        ''' third argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/CommitMessaggiTxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CommitMessaggiTxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitMessaggiTx() As CommitMessaggioTxV10_Type) As CommitMessaggioTxOutV10_Type
            ' A blocking round trip that returns once the CommitMessaggioTxOutV10_Type reply has
            ' been deserialized.
            Dim results() As Object = Me.Invoke("CommitMessaggiTxV10", New Object() {CodTrasmittente, PartitaIva, CommitMessaggiTx})
            Return CType(results(0),CommitMessaggioTxOutV10_Type)
        End Function
        
        Public Overloads Sub CommitMessaggiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitMessaggiTx() As CommitMessaggioTxV10_Type)
            Me.CommitMessaggiTxV10Async(CodTrasmittente, PartitaIva, CommitMessaggiTx, Nothing)
        End Sub
        
        ''' <summary>
        ''' The overload without userState delegates here with Nothing.
        ''' </summary>
        Public Overloads Sub CommitMessaggiTxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitMessaggiTx() As CommitMessaggioTxV10_Type, ByVal userState As Object)
            If (Me.CommitMessaggiTxV10OperationCompleted Is Nothing) Then
                Me.CommitMessaggiTxV10OperationCompleted = AddressOf Me.OnCommitMessaggiTxV10OperationCompleted
            End If
            Me.InvokeAsync("CommitMessaggiTxV10", New Object() {CodTrasmittente, PartitaIva, CommitMessaggiTx}, Me.CommitMessaggiTxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnCommitMessaggiTxV10OperationCompleted(ByVal arg As Object)
            ' Raised on the captured synchronization context, like every Completed event in this
            ' class.
            If (Not (Me.CommitMessaggiTxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CommitMessaggiTxV10Completed(Me, New CommitMessaggiTxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetFattureRxV10 and the operations after it carry the Rx suffix but share the same
        ''' header, wrapped style and leading two string parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/GetFattureRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFattureRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String) As FatturaRxOutV10_Type
            ' The two strings are the only request content; the reply's size depends entirely on
            ' the service.
            Dim results() As Object = Me.Invoke("GetFattureRxV10", New Object() {CodTrasmittente, PartitaIva})
            Return CType(results(0),FatturaRxOutV10_Type)
        End Function
        
        Public Overloads Sub GetFattureRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String)
            Me.GetFattureRxV10Async(CodTrasmittente, PartitaIva, Nothing)
        End Sub
        
        ''' <summary>
        ''' The completion delegate is created lazily, as for every other operation.
        ''' </summary>
        Public Overloads Sub GetFattureRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal userState As Object)
            If (Me.GetFattureRxV10OperationCompleted Is Nothing) Then
                Me.GetFattureRxV10OperationCompleted = AddressOf Me.OnGetFattureRxV10OperationCompleted
            End If
            ' Returns before any network reply; read the result in GetFattureRxV10Completed.
            Me.InvokeAsync("GetFattureRxV10", New Object() {CodTrasmittente, PartitaIva}, Me.GetFattureRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFattureRxV10OperationCompleted(ByVal arg As Object)
            ' With no handler attached, the FatturaRxOutV10_Type result of the async call is
            ' discarded.
            If (Not (Me.GetFattureRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFattureRxV10Completed(Me, New GetFattureRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Third argument is an array of CommitFatturaRxV10_Type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/CommitFattureRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CommitFattureRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitFattureRx() As CommitFatturaRxV10_Type) As CommitFatturaRxOutV10_Type
            ' Argument order follows the declared parameters, which is the order the wrapped
            ' request element expects.
            Dim results() As Object = Me.Invoke("CommitFattureRxV10", New Object() {CodTrasmittente, PartitaIva, CommitFattureRx})
            Return CType(results(0),CommitFatturaRxOutV10_Type)
        End Function
        
        Public Overloads Sub CommitFattureRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitFattureRx() As CommitFatturaRxV10_Type)
            Me.CommitFattureRxV10Async(CodTrasmittente, PartitaIva, CommitFattureRx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same pattern: lazy delegate, then InvokeAsync with the full argument array and the
        ''' caller's userState.
        ''' </summary>
        Public Overloads Sub CommitFattureRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitFattureRx() As CommitFatturaRxV10_Type, ByVal userState As Object)
            If (Me.CommitFattureRxV10OperationCompleted Is Nothing) Then
                Me.CommitFattureRxV10OperationCompleted = AddressOf Me.OnCommitFattureRxV10OperationCompleted
            End If
            Me.InvokeAsync("CommitFattureRxV10", New Object() {CodTrasmittente, PartitaIva, CommitFattureRx}, Me.CommitFattureRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnCommitFattureRxV10OperationCompleted(ByVal arg As Object)
            ' Handlers attached at the moment of completion are the ones that run.
            If (Not (Me.CommitFattureRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CommitFattureRxV10Completed(Me, New CommitFattureRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an array of RispostaRxV10_Type after the two identifying strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/PutRisposteRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PutRisposteRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal RisposteRx() As RispostaRxV10_Type) As RispostaRxOutV10_Type
            ' Blocks for the full round trip and throws on any SOAP fault.
            Dim results() As Object = Me.Invoke("PutRisposteRxV10", New Object() {CodTrasmittente, PartitaIva, RisposteRx})
            Return CType(results(0),RispostaRxOutV10_Type)
        End Function
        
        Public Overloads Sub PutRisposteRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal RisposteRx() As RispostaRxV10_Type)
            Me.PutRisposteRxV10Async(CodTrasmittente, PartitaIva, RisposteRx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Distinct userState objects let one handler match each completion to the batch that
        ''' produced it.
        ''' </summary>
        Public Overloads Sub PutRisposteRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal RisposteRx() As RispostaRxV10_Type, ByVal userState As Object)
            If (Me.PutRisposteRxV10OperationCompleted Is Nothing) Then
                Me.PutRisposteRxV10OperationCompleted = AddressOf Me.OnPutRisposteRxV10OperationCompleted
            End If
            Me.InvokeAsync("PutRisposteRxV10", New Object() {CodTrasmittente, PartitaIva, RisposteRx}, Me.PutRisposteRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnPutRisposteRxV10OperationCompleted(ByVal arg As Object)
            ' With no handler attached, nothing reports whether the async send succeeded.
            If (Not (Me.PutRisposteRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PutRisposteRxV10Completed(Me, New PutRisposteRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Reply type is EsitoRxOutV10_Type, distinct from the Tx counterpart, so the two result
        ''' shapes cannot be mixed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/GetEsitiRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEsitiRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String) As EsitoRxOutV10_Type
            ' Only the two strings are sent.
            Dim results() As Object = Me.Invoke("GetEsitiRxV10", New Object() {CodTrasmittente, PartitaIva})
            Return CType(results(0),EsitoRxOutV10_Type)
        End Function
        
        Public Overloads Sub GetEsitiRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String)
            Me.GetEsitiRxV10Async(CodTrasmittente, PartitaIva, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback is fixed per instance, and the per-call distinction travels only in
        ''' userState.
        ''' </summary>
        Public Overloads Sub GetEsitiRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal userState As Object)
            If (Me.GetEsitiRxV10OperationCompleted Is Nothing) Then
                Me.GetEsitiRxV10OperationCompleted = AddressOf Me.OnGetEsitiRxV10OperationCompleted
            End If
            Me.InvokeAsync("GetEsitiRxV10", New Object() {CodTrasmittente, PartitaIva}, Me.GetEsitiRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetEsitiRxV10OperationCompleted(ByVal arg As Object)
            ' No handler attached means the result is dropped.
            If (Not (Me.GetEsitiRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEsitiRxV10Completed(Me, New GetEsitiRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes an array of CommitEsitoRxV10_Type as its third argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/CommitEsitiRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CommitEsitiRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiRx() As CommitEsitoRxV10_Type) As CommitEsitoRxOutV10_Type
            ' The call name must match this method's name, since Invoke looks up the binding by
            ' that string.
            Dim results() As Object = Me.Invoke("CommitEsitiRxV10", New Object() {CodTrasmittente, PartitaIva, CommitEsitiRx})
            Return CType(results(0),CommitEsitoRxOutV10_Type)
        End Function
        
        Public Overloads Sub CommitEsitiRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiRx() As CommitEsitoRxV10_Type)
            Me.CommitEsitiRxV10Async(CodTrasmittente, PartitaIva, CommitEsitiRx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion is reported only through CommitEsitiRxV10Completed.
        ''' </summary>
        Public Overloads Sub CommitEsitiRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitEsitiRx() As CommitEsitoRxV10_Type, ByVal userState As Object)
            If (Me.CommitEsitiRxV10OperationCompleted Is Nothing) Then
                Me.CommitEsitiRxV10OperationCompleted = AddressOf Me.OnCommitEsitiRxV10OperationCompleted
            End If
            Me.InvokeAsync("CommitEsitiRxV10", New Object() {CodTrasmittente, PartitaIva, CommitEsitiRx}, Me.CommitEsitiRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnCommitEsitiRxV10OperationCompleted(ByVal arg As Object)
            ' Handlers attached when the call completes are the ones that run.
            If (Not (Me.CommitEsitiRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CommitEsitiRxV10Completed(Me, New CommitEsitiRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as the other Get operations: two strings in, one NotificaDecTerRxOutV10_Type
        ''' out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/GetNotificheDecTerRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetNotificheDecTerRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String) As NotificaDecTerRxOutV10_Type
            ' A blocking call; for a non-blocking call, use GetNotificheDecTerRxV10Async.
            Dim results() As Object = Me.Invoke("GetNotificheDecTerRxV10", New Object() {CodTrasmittente, PartitaIva})
            Return CType(results(0),NotificaDecTerRxOutV10_Type)
        End Function
        
        Public Overloads Sub GetNotificheDecTerRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String)
            Me.GetNotificheDecTerRxV10Async(CodTrasmittente, PartitaIva, Nothing)
        End Sub
        
        ''' <summary>
        ''' The lazily created delegate is reused across calls.
        ''' </summary>
        Public Overloads Sub GetNotificheDecTerRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal userState As Object)
            If (Me.GetNotificheDecTerRxV10OperationCompleted Is Nothing) Then
                Me.GetNotificheDecTerRxV10OperationCompleted = AddressOf Me.OnGetNotificheDecTerRxV10OperationCompleted
            End If
            ' Passes the caller's userState through, to be returned in the event args.
            Me.InvokeAsync("GetNotificheDecTerRxV10", New Object() {CodTrasmittente, PartitaIva}, Me.GetNotificheDecTerRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetNotificheDecTerRxV10OperationCompleted(ByVal arg As Object)
            ' No handler attached means the outcome is dropped.
            If (Not (Me.GetNotificheDecTerRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetNotificheDecTerRxV10Completed(Me, New GetNotificheDecTerRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes an array of CommitNotificaDecTerRxV10_Type as its third argument, like the other
        ''' Commit operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("FatSdiWebAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.fatturapa.it/CommitNotificheDecTerRxV10", RequestNamespace:="http://www.fatturapa.it", ResponseNamespace:="http://www.fatturapa.it", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CommitNotificheDecTerRxV10(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitNotificheDecTerRx() As CommitNotificaDecTerRxV10_Type) As CommitNotificaDecTerRxOutV10_Type
            ' Argument order must match the declared parameter order.
            Dim results() As Object = Me.Invoke("CommitNotificheDecTerRxV10", New Object() {CodTrasmittente, PartitaIva, CommitNotificheDecTerRx})
            Return CType(results(0),CommitNotificaDecTerRxOutV10_Type)
        End Function
        
        Public Overloads Sub CommitNotificheDecTerRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitNotificheDecTerRx() As CommitNotificaDecTerRxV10_Type)
            Me.CommitNotificheDecTerRxV10Async(CodTrasmittente, PartitaIva, CommitNotificheDecTerRx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Uses the same async pattern as every other operation in this class.
        ''' </summary>
        Public Overloads Sub CommitNotificheDecTerRxV10Async(ByVal CodTrasmittente As String, ByVal PartitaIva As String, ByVal CommitNotificheDecTerRx() As CommitNotificaDecTerRxV10_Type, ByVal userState As Object)
            If (Me.CommitNotificheDecTerRxV10OperationCompleted Is Nothing) Then
                Me.CommitNotificheDecTerRxV10OperationCompleted = AddressOf Me.OnCommitNotificheDecTerRxV10OperationCompleted
            End If
            Me.InvokeAsync("CommitNotificheDecTerRxV10", New Object() {CodTrasmittente, PartitaIva, CommitNotificheDecTerRx}, Me.CommitNotificheDecTerRxV10OperationCompleted, userState)
        End Sub
        
        Private Sub OnCommitNotificheDecTerRxV10OperationCompleted(ByVal arg As Object)
            ' This operation's event is checked and raised independently of all the others.
            If (Not (Me.CommitNotificheDecTerRxV10CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CommitNotificheDecTerRxV10Completed(Me, New CommitNotificheDecTerRxV10CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Re-exposes the base cancellation as a public member. It cancels the pending async call
        ''' registered with this userState, whose Completed event then reports Cancelled together
        ''' with that same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as a local development service. The constructor uses
        ''' the answer to enable default credentials, and the Url setter uses it to decide whether
        ''' to revert them.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local, which also keeps the Url setter from parsing an
            ' unset base URL the first time the constructor assigns one.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for a relative or malformed string. A bad
            ' configured endpoint therefore fails while the constructor runs, rather than at the
            ' first call.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must pass: the port must be at least 1024, and the host must equal
            ' "localHost" ignoring case. For example, LOCALHOST on port 5000 returns True, and
            ' localhost on port 443 returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
