' Declares callback delegate types for finished asynchronous web service calls, plus the
' event-argument classes that carry each call's outcome back to a handler. Each argument class
' receives the raw array of reply values together with any exception, the cancellation flag and
' the caller's state token. A handler reads the typed reply only through Result, which checks the
' recorded error and cancellation state before touching the array. So a failed or cancelled call
' makes Result throw instead of returning data.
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
    ''' The argument type in each delegate's signature fixes which Result type a handler attached
    ''' through it can read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetFattureRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As GetFattureRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CommitFattureRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As CommitFattureRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetEsitiRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As GetEsitiRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CommitEsitiRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As CommitEsitiRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CommitEsitiRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only index 0 is ever read. A Nothing array makes Result throw a NullReferenceException,
        ''' and an empty one an IndexOutOfRangeException.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly. The array reference is stored as passed.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps these three values, exposes them as Error, Cancelled and
            ' UserState, and consults the first two in RaiseExceptionIfNecessary.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CommitEsitoRxOutV10_Type
            Get
                ' When Error is set, this throws a TargetInvocationException wrapping it.
                ' Otherwise, when Cancelled is True, it throws an InvalidOperationException. An
                ' error therefore takes precedence over cancellation.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element comes back as Nothing. An element of an unrelated type raises
                ' an InvalidCastException.
                Return CType(Me.results(0),CommitEsitoRxOutV10_Type)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetEsitiTxV10CompletedEventHandler(ByVal sender As Object, ByVal e As GetEsitiTxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CommitEsitiTxV10CompletedEventHandler(ByVal sender As Object, ByVal e As CommitEsitiTxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub PutFattureTxV10CompletedEventHandler(ByVal sender As Object, ByVal e As PutFattureTxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetMessaggiTxV10CompletedEventHandler(ByVal sender As Object, ByVal e As GetMessaggiTxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CommitMessaggiTxV10CompletedEventHandler(ByVal sender As Object, ByVal e As CommitMessaggiTxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub PutRisposteRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As PutRisposteRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetNotificheDecTerRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As GetNotificheDecTerRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetNotificheDecTerRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same layout as the field above: element 0 holds the whole reply.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Works like the constructor above. Exception, cancelled and userState go to the base
        ''' class before the array is kept.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As NotificaDecTerRxOutV10_Type
            Get
                ' A cancelled call throws here even if a reply array was supplied. Handlers that
                ' want no exception should test Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' For an array such as {reply, extra}, the cast returns reply and extra is
                ' ignored.
                Return CType(Me.results(0),NotificaDecTerRxOutV10_Type)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CommitNotificheDecTerRxV10CompletedEventHandler(ByVal sender As Object, ByVal e As CommitNotificheDecTerRxV10CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CommitNotificheDecTerRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the decoded reply values. Result reads just the first element.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Nothing is validated here, so a Nothing or empty array surfaces only when Result is
        ''' read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CommitNotificaDecTerRxOutV10_Type
            Get
                ' The check runs on every read and nothing is cached, so each read of Result on a
                ' failed call throws again.
                Me.RaiseExceptionIfNecessary
                ' Returns the same element on every read. A handler that changes the returned
                ' object changes what later reads see.
                Return CType(Me.results(0),CommitNotificaDecTerRxOutV10_Type)
            End Get
        End Property
    End Class
    
End Namespace
