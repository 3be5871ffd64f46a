' The rest of the ReWiDe web service client (ReWiDeWs.vb): the authentication SOAP header and
' the completion delegates and event arguments of the asynchronous calls.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ReWiDe

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://rewide.it/"),
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://rewide.it/", IsNullable:=False)>
    Partial Public Class ReWiDeWsAuthentication
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' The header carries only these two values; XmlSerializer writes each public property as a
        ''' child element of the header, so renaming a property changes the element name the service
        ''' receives.
        ''' </summary>
        Public Property UserName As String

        ''' <summary>
        ''' As with UserName, a property left as Nothing is left out of the serialized header rather
        ''' than sent empty, so both values must be set before a call whose header the service
        ''' checks.
        ''' </summary>
        Public Property Password As String
    End Class

    ''' <summary>
    ''' Handlers of this shape receive the outcome of the matching asynchronous call; every delegate
    ''' below pairs one handler type with its own argument class, because each completion event is
    ''' typed by its arguments.
    ''' </summary>
    Public Delegate Sub ReWiDeInsCausaliMagaCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsCausaliMagaCompletedEventArgs)

    Partial Public Class ReWiDeInsCausaliMagaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the return values of the finished call in order; only element 0 is ever read, by
        ''' Result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend keeps construction inside this assembly; exception and cancelled go to the base
        ''' class, which exposes them as Error and Cancelled and which Result consults before
        ''' touching results.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws instead of returning when the call failed or was cancelled: a non-null
                ' Error comes back wrapped in a TargetInvocationException and a cancellation
                ' raises InvalidOperationException, so a handler should test e.Error and
                ' e.Cancelled first.
                Me.RaiseExceptionIfNecessary()
                ' With Option Strict Off this conversion is done at run time; a Nothing first
                ' element becomes False, so an empty reply reads the same as a False answer from
                ' the service.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This argument class repeats the Boolean-result pattern above unchanged, so the same reading
    ''' rules apply to its handler.
    ''' </summary>
    Public Delegate Sub ReWiDeInsSoggettiCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsSoggettiCompletedEventArgs)

    Partial Public Class ReWiDeInsSoggettiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept as given, so its contents are decided by whoever builds the
            ' arguments; an empty array makes Result fail with IndexOutOfRangeException on
            ' results(0).
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' As above, reading Result after a failed or cancelled call throws rather than
                ' returning False.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same Boolean-result pattern; only the delegate and argument type names differ, so handlers
    ''' for different calls cannot be attached to the wrong event.
    ''' </summary>
    Public Delegate Sub ReWiDeInsTrasportatoriCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsTrasportatoriCompletedEventArgs)

    Partial Public Class ReWiDeInsTrasportatoriCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                ' A False here can mean either a service answer of False or a missing first
                ' element, for the reason given on the first class.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Another Boolean-result pair; its Result follows the same check-then-convert order as the
    ''' classes above.
    ''' </summary>
    Public Delegate Sub ReWiDeInsProdottiCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsProdottiCompletedEventArgs)

    Partial Public Class ReWiDeInsProdottiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The V1 call gets its own handler and argument types even though the shape is identical,
    ''' because each completion event needs a distinct argument class.
    ''' </summary>
    Public Delegate Sub ReWiDeInsProdottiV1CompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsProdottiV1CompletedEventArgs)

    Partial Public Class ReWiDeInsProdottiV1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' Checking Error and Cancelled first is what keeps a half-finished call from being
                ' read as a valid answer.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Boolean-result pair for another document call; nothing in its handling differs from the
    ''' classes above.
    ''' </summary>
    Public Delegate Sub ReWiDeInsDocCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsDocCompletedEventArgs)

    Partial Public Class ReWiDeInsDocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern again: handlers must check Error and Cancelled before reading Result.
    ''' </summary>
    Public Delegate Sub ReWiDeDelDocCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeDelDocCompletedEventArgs)

    Partial Public Class ReWiDeDelDocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Boolean-result pair; the conversion of a Nothing element to False applies here too.
    ''' </summary>
    Public Delegate Sub ReWiDeInsMvvCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeInsMvvCompletedEventArgs)

    Partial Public Class ReWiDeInsMvvCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same Boolean-result pattern as the preceding classes.
    ''' </summary>
    Public Delegate Sub ReWiDeDelMvvCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeDelMvvCompletedEventArgs)

    Partial Public Class ReWiDeDelMvvCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The last Boolean-result pair; every class after it returns a DataTable instead.
    ''' </summary>
    Public Delegate Sub ReWiDeTraMvvCompletedEventHandler(ByVal sender As Object, ByVal e As ReWiDeTraMvvCompletedEventArgs)

    Partial Public Class ReWiDeTraMvvCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' From here Result is a DataTable rather than a Boolean; the delegate, constructor and error
    ''' checks are otherwise identical.
    ''' </summary>
    Public Delegate Sub PlusInsProdottiCompletedEventHandler(ByVal sender As Object, ByVal e As PlusInsProdottiCompletedEventArgs)

    Partial Public Class PlusInsProdottiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Returns the table from the first slot; a Nothing slot yields Nothing, not an empty
        ''' table, so callers must check for Nothing before reading its rows.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                ' This is a reference cast: an element of another type fails with
                ' InvalidCastException when Result is read, not when the arguments are built.
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusInsProdottiV1CompletedEventHandler(ByVal sender As Object, ByVal e As PlusInsProdottiV1CompletedEventArgs)

    Partial Public Class PlusInsProdottiV1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Same DataTable pattern; reading Result on an errored or cancelled call throws before the
        ''' cast is reached.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusInsProdottiV2CompletedEventHandler(ByVal sender As Object, ByVal e As PlusInsProdottiV2CompletedEventArgs)

    Partial Public Class PlusInsProdottiV2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' The V2 call keeps its own argument type for the same reason as V1, though the Result
        ''' code is the same.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusInsDocCompletedEventHandler(ByVal sender As Object, ByVal e As PlusInsDocCompletedEventArgs)

    Partial Public Class PlusInsDocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' DataTable result; as in every class here, only results(0) is used and any further
        ''' elements are ignored.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusDelDocCompletedEventHandler(ByVal sender As Object, ByVal e As PlusDelDocCompletedEventArgs)

    Partial Public Class PlusDelDocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Same DataTable pattern; a Nothing table must be handled by the caller.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusUpdMvvCompletedEventHandler(ByVal sender As Object, ByVal e As PlusUpdMvvCompletedEventArgs)

    Partial Public Class PlusUpdMvvCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' DataTable result read under the same error-then-cast order.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusParamRwdCompletedEventHandler(ByVal sender As Object, ByVal e As PlusParamRwdCompletedEventArgs)

    Partial Public Class PlusParamRwdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Same DataTable pattern as the classes above; the check and cast order is unchanged.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

    Public Delegate Sub PlusGiacenzeCompletedEventHandler(ByVal sender As Object, ByVal e As PlusGiacenzeCompletedEventArgs)

    Partial Public Class PlusGiacenzeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Last DataTable pair; RaiseExceptionIfNecessary runs first here too, so a failed call
        ''' never returns a partial table through this property.
        ''' </summary>
        Public ReadOnly Property Result() As DataTable
            Get
                Me.RaiseExceptionIfNecessary()
                ' Returns the same table object held in results, so changes a handler makes to it
                ' are seen by any other reader of these arguments.
                Return CType(Me.results(0), DataTable)
            End Get
        End Property
    End Class

End Namespace
