' Acts as a SOAP client proxy. Each public operation packs its arguments into an object array and
' passes them, with the operation name, to the SoapHttpClientProtocol base, which serializes the
' request and returns the response parts. Every operation comes in three forms that share one
' path. A blocking function reads element 0 of the results. An Async overload pair starts the same
' call in the background. A private callback turns the base class's InvokeCompletedEventArgs into
' the operation's own Completed event. The state shared by all calls is the endpoint Url, the
' header object bound to every operation, the completion delegates created on first use, and a
' flag that stops automatic default-credential handling from overriding a caller's explicit
' choice.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ReWiDe
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ReWiDeWsSoap", [Namespace]:="https://rewide.it/")>  _
    Partial Public Class ReWiDeWs
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for the SOAP header. Every operation's SoapHeaderAttribute names the
        ''' ReWiDeWsAuthenticationValue property, so the object assigned there before a call starts
        ''' is the one that call sends. The property can be changed between calls; one instance
        ''' serves all eighteen operations.
        ''' </summary>
        Private reWiDeWsAuthenticationValueField As ReWiDeWsAuthentication
        
        ''' <summary>
        ''' One completion delegate per operation, paired by name with an On...OperationCompleted
        ''' method. Each starts as Nothing and is filled in on the first Async call of its
        ''' operation. Later calls reuse it, so every pending call of one operation finishes through
        ''' the same delegate instance.
        ''' </summary>
        Private ReWiDeInsCausaliMagaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsSoggettiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsTrasportatoriOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsProdottiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsProdottiV1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsDocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeDelDocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeInsMvvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeDelMvvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReWiDeTraMvvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusInsProdottiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusInsProdottiV1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusInsProdottiV2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusInsDocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusDelDocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusUpdMvvOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusParamRwdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PlusGiacenzeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True when a caller has set UseDefaultCredentials, or when the endpoint was not local at
        ''' construction. It is false only while the constructor's automatic local-host choice is
        ''' still in force. Nothing in this class sets it back to false after construction, so once
        ''' true, the Url setter never touches credentials again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes the endpoint from application settings. Assigning Me.Url runs the shadowed setter,
        ''' whose test looks at the previous base URL, so the credential reset there does not fire
        ''' during construction. An unparsable configured URL throws from the local-host check on
        ''' the next line, so construction fails.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.GoPlusService_ReWiDe_PlusWebService
            ' Worked case: a configured host of localhost on port 8080 gives True. Default
            ' credentials are then switched on through the shadowed property, which marks them
            ' explicit, so the next line must clear the flag to record the choice as automatic.
            ' Swapping the two lines would leave the flag true and disable the later reset.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote endpoint, or localhost on a port below 1024, lands here. Marking the
                ' flag now means changing Url later never switches default credentials off on this
                ' instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Public property, not a field, because SoapHeaderAttribute binds by member name. Renaming
        ''' it means changing the string in every operation's attribute, or the header is no longer
        ''' found.
        ''' </summary>
        Public Property ReWiDeWsAuthenticationValue() As ReWiDeWsAuthentication
            Get
                Return Me.reWiDeWsAuthenticationValueField
            End Get
            Set
                Me.reWiDeWsAuthenticationValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base Url so that leaving an automatically credentialed local endpoint also
        ''' drops those credentials. Because Shadows is not an override, code holding this object as
        ''' SoapHttpClientProtocol calls the base property and skips this logic. Worked case:
        ''' constructed on localhost port 8080 (credentials on, flag false), then given a remote
        ''' URL. The old URL is local, the flag is false and the new URL is not local, so
        ''' credentials go off before the URL is stored.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly rather than the shadowed one, so the flag
                    ' stays false. Another later move between local and remote endpoints is then
                    ' still handled as automatic.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this shadows the base property. Any assignment through this class, even one
        ''' that repeats the current value, marks the choice as the caller's. From then on the Url
        ''' setter leaves it alone.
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
        ''' The Completed events are raised only from the private On...OperationCompleted callbacks.
        ''' So they fire after the Async methods and never after the blocking functions, which
        ''' return their result directly.
        ''' </summary>
        Public Event ReWiDeInsCausaliMagaCompleted As ReWiDeInsCausaliMagaCompletedEventHandler
        
        Public Event ReWiDeInsSoggettiCompleted As ReWiDeInsSoggettiCompletedEventHandler
        
        Public Event ReWiDeInsTrasportatoriCompleted As ReWiDeInsTrasportatoriCompletedEventHandler
        
        Public Event ReWiDeInsProdottiCompleted As ReWiDeInsProdottiCompletedEventHandler
        
        Public Event ReWiDeInsProdottiV1Completed As ReWiDeInsProdottiV1CompletedEventHandler
        
        Public Event ReWiDeInsDocCompleted As ReWiDeInsDocCompletedEventHandler
        
        Public Event ReWiDeDelDocCompleted As ReWiDeDelDocCompletedEventHandler
        
        Public Event ReWiDeInsMvvCompleted As ReWiDeInsMvvCompletedEventHandler
        
        Public Event ReWiDeDelMvvCompleted As ReWiDeDelMvvCompletedEventHandler
        
        Public Event ReWiDeTraMvvCompleted As ReWiDeTraMvvCompletedEventHandler
        
        ''' <summary>
        ''' These pair with the Plus operations, whose blocking forms return a DataTable instead of
        ''' a Boolean.
        ''' </summary>
        Public Event PlusInsProdottiCompleted As PlusInsProdottiCompletedEventHandler
        
        Public Event PlusInsProdottiV1Completed As PlusInsProdottiV1CompletedEventHandler
        
        Public Event PlusInsProdottiV2Completed As PlusInsProdottiV2CompletedEventHandler
        
        Public Event PlusInsDocCompleted As PlusInsDocCompletedEventHandler
        
        Public Event PlusDelDocCompleted As PlusDelDocCompletedEventHandler
        
        Public Event PlusUpdMvvCompleted As PlusUpdMvvCompletedEventHandler
        
        Public Event PlusParamRwdCompleted As PlusParamRwdCompletedEventHandler
        
        Public Event PlusGiacenzeCompleted As PlusGiacenzeCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call that waits for the response. Invoke serializes the five arguments as one
        ''' wrapped request element, with the header from ReWiDeWsAuthenticationValue, and returns
        ''' the response parts as an object array. A SOAP fault or transport error is thrown as an
        ''' exception from Invoke, so a False return means the service itself answered false.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsCausaliMaga", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsCausaliMaga(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal CausaliMaga As DataTable) As Boolean
            ' The string must equal this method's own name. Invoke uses it to find this method's
            ' SOAP attributes and parameter list, then matches the array to that list by position,
            ' so reordering either one swaps values on the wire.
            Dim results() As Object = Me.Invoke("ReWiDeInsCausaliMaga", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, CausaliMaga})
            ' Element 0 holds the wrapped response's return value. With Option Strict Off, CType
            ' of Nothing to Boolean yields False, so a missing value reads the same as a returned
            ' False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the completion event's UserState is Nothing. Use the
        ''' six-argument overload when several calls must be told apart.
        ''' </summary>
        Public Overloads Sub ReWiDeInsCausaliMagaAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal CausaliMaga As DataTable)
            Me.ReWiDeInsCausaliMagaAsync(CodUtente, PswUtente, CodDominio, CodAzienda, CausaliMaga, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request is started; the outcome arrives through
        ''' OnReWiDeInsCausaliMagaOperationCompleted. The base class posts that callback through the
        ''' synchronization context captured at start, so a caller on a UI thread gets its event on
        ''' that thread.
        ''' </summary>
        Public Overloads Sub ReWiDeInsCausaliMagaAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal CausaliMaga As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsCausaliMagaOperationCompleted Is Nothing) Then
                ' Lazy, one-time creation of the cached delegate described at its field.
                ' Concurrent calls share it and are told apart only by their userState.
                Me.ReWiDeInsCausaliMagaOperationCompleted = AddressOf Me.OnReWiDeInsCausaliMagaOperationCompleted
            End If
            ' Failures of the remote call do not throw here. They come back as the Error of the
            ' completion args, so handlers must check Error before reading the result.
            Me.InvokeAsync("ReWiDeInsCausaliMaga", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, CausaliMaga}, Me.ReWiDeInsCausaliMagaOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Callback for SendOrPostCallback, which types its argument as Object.
        ''' </summary>
        Private Sub OnReWiDeInsCausaliMagaOperationCompleted(ByVal arg As Object)
            ' VB exposes an event's delegate list as a hidden field whose name is the event name
            ' plus Event. When no handler is attached it is Nothing, and the completed call's
            ' result is dropped without building args.
            If (Not (Me.ReWiDeInsCausaliMagaCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands its callback an InvokeCompletedEventArgs. Results, Error,
                ' Cancelled and UserState are copied unchanged into the operation's own args type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsCausaliMagaCompleted(Me, New ReWiDeInsCausaliMagaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same request shape and error behaviour as ReWiDeInsCausaliMaga, with the Soggetti table
        ''' as the fifth part. A DataTable is written by the XML serializer together with its
        ''' schema, which needs the table's TableName to be set.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsSoggetti", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsSoggetti(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Soggetti As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsSoggetti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Soggetti})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Short form; completion arrives with UserState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsSoggettiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Soggetti As DataTable)
            Me.ReWiDeInsSoggettiAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Soggetti, Nothing)
        End Sub
        
        ''' <summary>
        ''' Uses its own cached delegate, so completions of this operation never reach the handlers
        ''' of the other operations even when calls overlap.
        ''' </summary>
        Public Overloads Sub ReWiDeInsSoggettiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Soggetti As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsSoggettiOperationCompleted Is Nothing) Then
                Me.ReWiDeInsSoggettiOperationCompleted = AddressOf Me.OnReWiDeInsSoggettiOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsSoggetti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Soggetti}, Me.ReWiDeInsSoggettiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ReWiDeInsSoggettiCompleted only when a handler is attached, on the context
        ''' captured at start.
        ''' </summary>
        Private Sub OnReWiDeInsSoggettiOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsSoggettiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsSoggettiCompleted(Me, New ReWiDeInsSoggettiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call with the Trasportatori table in fifth position. The five values are sent
        ''' in the order of this parameter list.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsTrasportatori", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsTrasportatori(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Trasportatori As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsTrasportatori", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Trasportatori})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Defaults userState to Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsTrasportatoriAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Trasportatori As DataTable)
            Me.ReWiDeInsTrasportatoriAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Trasportatori, Nothing)
        End Sub
        
        ''' <summary>
        ''' A non-Nothing userState identifies this call to CancelAsync and to the completion
        ''' handler. It should differ from the state of any other call still pending on this
        ''' instance.
        ''' </summary>
        Public Overloads Sub ReWiDeInsTrasportatoriAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Trasportatori As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsTrasportatoriOperationCompleted Is Nothing) Then
                Me.ReWiDeInsTrasportatoriOperationCompleted = AddressOf Me.OnReWiDeInsTrasportatoriOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsTrasportatori", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Trasportatori}, Me.ReWiDeInsTrasportatoriOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Builds ReWiDeInsTrasportatoriCompletedEventArgs from the base completion data and raises
        ''' the event.
        ''' </summary>
        Private Sub OnReWiDeInsTrasportatoriOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsTrasportatoriCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsTrasportatoriCompleted(Me, New ReWiDeInsTrasportatoriCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the Prodotti table. Its wire name ReWiDeInsProdotti is distinct
        ''' from ReWiDeInsProdottiV1, so the two are separate SOAP actions even though their
        ''' parameter lists match.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsProdotti", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsProdotti(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsProdotti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsProdottiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable)
            Me.ReWiDeInsProdottiAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts ReWiDeInsProdotti in the background. The delegate field is created only on the
        ''' first call.
        ''' </summary>
        Public Overloads Sub ReWiDeInsProdottiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsProdottiOperationCompleted Is Nothing) Then
                Me.ReWiDeInsProdottiOperationCompleted = AddressOf Me.OnReWiDeInsProdottiOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsProdotti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti}, Me.ReWiDeInsProdottiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion path for ReWiDeInsProdotti; does nothing when no handler is attached.
        ''' </summary>
        Private Sub OnReWiDeInsProdottiOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsProdottiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsProdottiCompleted(Me, New ReWiDeInsProdottiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same parameters and return type as ReWiDeInsProdotti, but the name string and SOAPAction
        ''' both end in V1. Editing one without the other would call the wrong service operation or
        ''' fail to find this method's metadata.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsProdottiV1", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsProdottiV1(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsProdottiV1", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsProdottiV1Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable)
            Me.ReWiDeInsProdottiV1Async(CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts ReWiDeInsProdottiV1 and wires completion to its own V1 callback.
        ''' </summary>
        Public Overloads Sub ReWiDeInsProdottiV1Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Prodotti As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsProdottiV1OperationCompleted Is Nothing) Then
                Me.ReWiDeInsProdottiV1OperationCompleted = AddressOf Me.OnReWiDeInsProdottiV1OperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsProdottiV1", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Prodotti}, Me.ReWiDeInsProdottiV1OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ReWiDeInsProdottiV1Completed with the copied results, error, cancel flag and user
        ''' state.
        ''' </summary>
        Private Sub OnReWiDeInsProdottiV1OperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsProdottiV1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsProdottiV1Completed(Me, New ReWiDeInsProdottiV1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the Doc table under the ReWiDeInsDoc action. Its signature is
        ''' the same as ReWiDeDelDoc's, so only the name string decides which operation runs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsDoc", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsDoc(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable)
            Me.ReWiDeInsDocAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Doc, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of ReWiDeInsDoc. Its events reach ReWiDeInsDocCompleted handlers only.
        ''' </summary>
        Public Overloads Sub ReWiDeInsDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsDocOperationCompleted Is Nothing) Then
                Me.ReWiDeInsDocOperationCompleted = AddressOf Me.OnReWiDeInsDocOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc}, Me.ReWiDeInsDocOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for ReWiDeInsDoc.
        ''' </summary>
        Private Sub OnReWiDeInsDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsDocCompleted(Me, New ReWiDeInsDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for ReWiDeDelDoc, also sending a Doc table. The parameter name Doc becomes
        ''' the element name in the wrapped request, so renaming it changes the message.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeDelDoc", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeDelDoc(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeDelDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeDelDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable)
            Me.ReWiDeDelDocAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Doc, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of ReWiDeDelDoc with its own cached delegate.
        ''' </summary>
        Public Overloads Sub ReWiDeDelDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable, ByVal userState As Object)
            If (Me.ReWiDeDelDocOperationCompleted Is Nothing) Then
                Me.ReWiDeDelDocOperationCompleted = AddressOf Me.OnReWiDeDelDocOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeDelDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc}, Me.ReWiDeDelDocOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ReWiDeDelDocCompleted when a handler is attached.
        ''' </summary>
        Private Sub OnReWiDeDelDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeDelDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeDelDocCompleted(Me, New ReWiDeDelDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends the Mvv table under the ReWiDeInsMvv action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeInsMvv", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeInsMvv(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Mvv As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeInsMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Mvv})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeInsMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Mvv As DataTable)
            Me.ReWiDeInsMvvAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Mvv, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of ReWiDeInsMvv.
        ''' </summary>
        Public Overloads Sub ReWiDeInsMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Mvv As DataTable, ByVal userState As Object)
            If (Me.ReWiDeInsMvvOperationCompleted Is Nothing) Then
                Me.ReWiDeInsMvvOperationCompleted = AddressOf Me.OnReWiDeInsMvvOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeInsMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Mvv}, Me.ReWiDeInsMvvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for ReWiDeInsMvv.
        ''' </summary>
        Private Sub OnReWiDeInsMvvOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeInsMvvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeInsMvvCompleted(Me, New ReWiDeInsMvvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for ReWiDeDelMvv. Its table parameter is named Doc, not Mvv, and that name
        ''' is what the wrapped request element carries.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeDelMvv", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeDelMvv(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeDelMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeDelMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable)
            Me.ReWiDeDelMvvAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Doc, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of ReWiDeDelMvv.
        ''' </summary>
        Public Overloads Sub ReWiDeDelMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable, ByVal userState As Object)
            If (Me.ReWiDeDelMvvOperationCompleted Is Nothing) Then
                Me.ReWiDeDelMvvOperationCompleted = AddressOf Me.OnReWiDeDelMvvOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeDelMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc}, Me.ReWiDeDelMvvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ReWiDeDelMvvCompleted from the base completion data.
        ''' </summary>
        Private Sub OnReWiDeDelMvvOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeDelMvvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeDelMvvCompleted(Me, New ReWiDeDelMvvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for ReWiDeTraMvv, the last operation that sends a table and returns a
        ''' Boolean. Its table parameter is also named Doc.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/ReWiDeTraMvv", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReWiDeTraMvv(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable) As Boolean
            Dim results() As Object = Me.Invoke("ReWiDeTraMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub ReWiDeTraMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable)
            Me.ReWiDeTraMvvAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Doc, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of ReWiDeTraMvv.
        ''' </summary>
        Public Overloads Sub ReWiDeTraMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal Doc As DataTable, ByVal userState As Object)
            If (Me.ReWiDeTraMvvOperationCompleted Is Nothing) Then
                Me.ReWiDeTraMvvOperationCompleted = AddressOf Me.OnReWiDeTraMvvOperationCompleted
            End If
            Me.InvokeAsync("ReWiDeTraMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, Doc}, Me.ReWiDeTraMvvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for ReWiDeTraMvv.
        ''' </summary>
        Private Sub OnReWiDeTraMvvOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReWiDeTraMvvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReWiDeTraMvvCompleted(Me, New ReWiDeTraMvvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' First of the operations that send only the four leading strings and get a table back.
        ''' Element 0 is cast to DataTable; if the response carries no table, CType of Nothing gives
        ''' Nothing, so callers should test for Nothing before reading Rows.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusInsProdotti", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusInsProdotti(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusInsProdotti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusInsProdottiAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusInsProdotti. The table reaches handlers through the completion
        ''' args rather than as a return value.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusInsProdottiOperationCompleted Is Nothing) Then
                Me.PlusInsProdottiOperationCompleted = AddressOf Me.OnPlusInsProdottiOperationCompleted
            End If
            Me.InvokeAsync("PlusInsProdotti", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusInsProdottiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Copies the results array into PlusInsProdottiCompletedEventArgs, which is where handlers
        ''' find the returned table.
        ''' </summary>
        Private Sub OnPlusInsProdottiOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusInsProdottiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusInsProdottiCompleted(Me, New PlusInsProdottiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as PlusInsProdotti under the separate PlusInsProdottiV1 action. The returned
        ''' table's columns are whatever the service sends.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusInsProdottiV1", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusInsProdottiV1(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusInsProdottiV1", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiV1Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusInsProdottiV1Async(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusInsProdottiV1.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiV1Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusInsProdottiV1OperationCompleted Is Nothing) Then
                Me.PlusInsProdottiV1OperationCompleted = AddressOf Me.OnPlusInsProdottiV1OperationCompleted
            End If
            Me.InvokeAsync("PlusInsProdottiV1", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusInsProdottiV1OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for PlusInsProdottiV1.
        ''' </summary>
        Private Sub OnPlusInsProdottiV1OperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusInsProdottiV1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusInsProdottiV1Completed(Me, New PlusInsProdottiV1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PlusInsProdottiV2 takes the same four strings and returns a DataTable. Only the action
        ''' name tells it apart from the V1 and unversioned forms.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusInsProdottiV2", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusInsProdottiV2(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusInsProdottiV2", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiV2Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusInsProdottiV2Async(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusInsProdottiV2.
        ''' </summary>
        Public Overloads Sub PlusInsProdottiV2Async(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusInsProdottiV2OperationCompleted Is Nothing) Then
                Me.PlusInsProdottiV2OperationCompleted = AddressOf Me.OnPlusInsProdottiV2OperationCompleted
            End If
            Me.InvokeAsync("PlusInsProdottiV2", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusInsProdottiV2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises PlusInsProdottiV2Completed when subscribed.
        ''' </summary>
        Private Sub OnPlusInsProdottiV2OperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusInsProdottiV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusInsProdottiV2Completed(Me, New PlusInsProdottiV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for PlusInsDoc. It sends no table, unlike ReWiDeInsDoc, and returns one
        ''' instead.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusInsDoc", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusInsDoc(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusInsDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusInsDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusInsDocAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusInsDoc.
        ''' </summary>
        Public Overloads Sub PlusInsDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusInsDocOperationCompleted Is Nothing) Then
                Me.PlusInsDocOperationCompleted = AddressOf Me.OnPlusInsDocOperationCompleted
            End If
            Me.InvokeAsync("PlusInsDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusInsDocOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for PlusInsDoc.
        ''' </summary>
        Private Sub OnPlusInsDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusInsDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusInsDocCompleted(Me, New PlusInsDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for PlusDelDoc that returns the response table, or Nothing if element 0 is
        ''' empty.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusDelDoc", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusDelDoc(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusDelDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusDelDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusDelDocAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusDelDoc.
        ''' </summary>
        Public Overloads Sub PlusDelDocAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusDelDocOperationCompleted Is Nothing) Then
                Me.PlusDelDocOperationCompleted = AddressOf Me.OnPlusDelDocOperationCompleted
            End If
            Me.InvokeAsync("PlusDelDoc", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusDelDocOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for PlusDelDoc.
        ''' </summary>
        Private Sub OnPlusDelDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusDelDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusDelDocCompleted(Me, New PlusDelDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for PlusUpdMvv with the four leading strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusUpdMvv", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusUpdMvv(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusUpdMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusUpdMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusUpdMvvAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusUpdMvv.
        ''' </summary>
        Public Overloads Sub PlusUpdMvvAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusUpdMvvOperationCompleted Is Nothing) Then
                Me.PlusUpdMvvOperationCompleted = AddressOf Me.OnPlusUpdMvvOperationCompleted
            End If
            Me.InvokeAsync("PlusUpdMvv", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusUpdMvvOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises PlusUpdMvvCompleted from the base completion data.
        ''' </summary>
        Private Sub OnPlusUpdMvvOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusUpdMvvCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusUpdMvvCompleted(Me, New PlusUpdMvvCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call for PlusParamRwd, returning the response table.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusParamRwd", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusParamRwd(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String) As DataTable
            Dim results() As Object = Me.Invoke("PlusParamRwd", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing.
        ''' </summary>
        Public Overloads Sub PlusParamRwdAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String)
            Me.PlusParamRwdAsync(CodUtente, PswUtente, CodDominio, CodAzienda, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusParamRwd.
        ''' </summary>
        Public Overloads Sub PlusParamRwdAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal userState As Object)
            If (Me.PlusParamRwdOperationCompleted Is Nothing) Then
                Me.PlusParamRwdOperationCompleted = AddressOf Me.OnPlusParamRwdOperationCompleted
            End If
            Me.InvokeAsync("PlusParamRwd", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda}, Me.PlusParamRwdOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback for PlusParamRwd.
        ''' </summary>
        Private Sub OnPlusParamRwdOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusParamRwdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusParamRwdCompleted(Me, New PlusParamRwdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation with a non-string scalar argument. DataEsi is boxed into the array as
        ''' an Integer in fifth position and serialized as an integer element, so its value reaches
        ''' the service unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ReWiDeWsAuthenticationValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://rewide.it/PlusGiacenze", RequestNamespace:="https://rewide.it/", ResponseNamespace:="https://rewide.it/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlusGiacenze(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal DataEsi As Integer) As DataTable
            ' The array order here must follow the parameter list, with DataEsi last. Moving it
            ' would make the positional match in Invoke fail or send values under the wrong
            ' elements.
            Dim results() As Object = Me.Invoke("PlusGiacenze", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, DataEsi})
            Return CType(results(0),DataTable)
        End Function
        
        ''' <summary>
        ''' Forwards with userState Nothing, keeping DataEsi in place.
        ''' </summary>
        Public Overloads Sub PlusGiacenzeAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal DataEsi As Integer)
            Me.PlusGiacenzeAsync(CodUtente, PswUtente, CodDominio, CodAzienda, DataEsi, Nothing)
        End Sub
        
        ''' <summary>
        ''' Background form of PlusGiacenze, carrying DataEsi in the same position as the blocking
        ''' call.
        ''' </summary>
        Public Overloads Sub PlusGiacenzeAsync(ByVal CodUtente As String, ByVal PswUtente As String, ByVal CodDominio As String, ByVal CodAzienda As String, ByVal DataEsi As Integer, ByVal userState As Object)
            If (Me.PlusGiacenzeOperationCompleted Is Nothing) Then
                Me.PlusGiacenzeOperationCompleted = AddressOf Me.OnPlusGiacenzeOperationCompleted
            End If
            Me.InvokeAsync("PlusGiacenze", New Object() {CodUtente, PswUtente, CodDominio, CodAzienda, DataEsi}, Me.PlusGiacenzeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Last completion callback; raises PlusGiacenzeCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnPlusGiacenzeOperationCompleted(ByVal arg As Object)
            If (Not (Me.PlusGiacenzeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PlusGiacenzeCompleted(Me, New PlusGiacenzeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Hands the userState straight to the base class, which cancels the pending Async call
        ''' started with that state. That call's completion event then reports Cancelled as True
        ''' instead of a result.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as a local host service for the automatic
        ''' default-credential choice. It is used by the constructor and the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or an empty reference means no endpoint is set yet. That is treated as not
            ' local and returns before parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string, so
            ' a bad configured endpoint fails the constructor here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
