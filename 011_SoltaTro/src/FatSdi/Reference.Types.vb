Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

' The rest of the service client FatSdi/Reference.vb: the authentication header, the data classes
' of the 12 operations and the Completed event arguments missing from Reference.CompletedEvents.vb,
' shaped as wsdl.exe shapes them (namespace http://www.fatturapa.it).
Namespace FatSdi

    <System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.fatturapa.it", IsNullable:=False)>
    Public Class FatSdiWebAuthentication
        Inherits System.Web.Services.Protocols.SoapHeader

        Public UserName As String

        Public Password As String
    End Class

    ''' <summary>
    ''' Input item of the send operation. XmlSerializer writes each public field as a child element
    ''' of the same name, in declaration order.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class FatturaTxV10_Type
        ''' <summary>
        ''' Integer fields are value types with no Specified companion, so they are always written,
        ''' as 0 when unset.
        ''' </summary>
        Public FatturaIdCli As Integer
        Public TpAmbiente As String
        Public YFat As String
        Public DFat As Integer
        Public NomeFile As String
        ''' <summary>
        ''' Byte arrays are carried as base64 text, and a Nothing array leaves the element out.
        ''' </summary>
        Public StreamFile As Byte()
    End Class

    ''' <summary>
    ''' One entry of the send reply, giving for each sent file its FatturaId and NomeFile.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class FatturaTxOutItemV10_Type
        Public FatturaId As Integer
        Public NomeFile As String
    End Class

    ''' <summary>
    ''' Reply shape shared by the Out types: a MsgErrore text and, for the fetch calls, one array. A
    ''' Nothing string or array is omitted on write and stays Nothing when absent on read.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class FatturaTxOutV10_Type
        Public MsgErrore As String
        ''' <summary>
        ''' Serialized as a FattureTx element wrapping one FatturaTxOutItemV10_Type element per
        ''' item.
        ''' </summary>
        Public FattureTx As FatturaTxOutItemV10_Type()
    End Class

    ''' <summary>
    ''' Date and time come as two separate Integer fields, a split the types below repeat with
    ''' DMsg/TMsg and DEsito/TEsito.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class EsitoTxV10_Type
        Public FatturaId As Integer
        Public IdentificativoSdI As String
        Public DRicezione As Integer
        Public TRicezione As Integer
        Public Errore As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class EsitoTxOutV10_Type
        Public MsgErrore As String
        Public EsitiTx As EsitoTxV10_Type()
    End Class

    ''' <summary>
    ''' The Commit input types hold only FatturaId, plus TpMsg or TpAmbiente in two of them.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitEsitoTxV10_Type
        Public FatturaId As Integer
    End Class

    ''' <summary>
    ''' Commit replies return only MsgErrore, with no array.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitEsitoTxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Message item carrying a file as NomeFile and StreamFile, with its TpMsg and the DMsg/TMsg
    ''' pair.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class MessaggioTxV10_Type
        Public FatturaId As Integer
        Public TpMsg As String
        Public IdentificativoSdI As String
        Public NomeFile As String
        Public StreamFile As Byte()
        Public DMsg As Integer
        Public TMsg As Integer
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class MessaggioTxOutV10_Type
        Public MsgErrore As String
        Public MessaggiTx As MessaggioTxV10_Type()
    End Class

    ''' <summary>
    ''' The only commit input that sends TpMsg alongside FatturaId.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitMessaggioTxV10_Type
        Public FatturaId As Integer
        Public TpMsg As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitMessaggioTxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Received item with three name/stream pairs: the main file, the Xml file and the metadata
    ''' file, each stream carried as base64.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class FatturaRxV10_Type
        Public FatturaId As Integer
        Public CodDestinatario As String
        Public IdentificativoSdI As String
        Public DFat As Integer
        Public NomeFile As String
        Public StreamFile As Byte()
        Public NomeFileXml As String
        Public StreamFileXml As Byte()
        Public NomeFileMetadati As String
        Public StreamFileMetadati As Byte()
        Public DRicezione As Integer
        Public TRicezione As Integer
        Public Risposta As String
        Public Esito As String
        Public DEsito As Integer
        Public TEsito As Integer
        ''' <summary>
        ''' Firmato and Zippato map to xs:short and are written as 0 when unset.
        ''' </summary>
        Public Firmato As Short
        Public Zippato As Short
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class FatturaRxOutV10_Type
        Public MsgErrore As String
        Public FattureRx As FatturaRxV10_Type()
    End Class

    ''' <summary>
    ''' Carries FatturaId together with TpAmbiente, the same field FatturaTxV10_Type sends.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitFatturaRxV10_Type
        Public FatturaId As Integer
        Public TpAmbiente As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitFatturaRxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Carries two ids, FatturaIdCli and FatturaIdSrv, beside the Risposta text.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class RispostaRxV10_Type
        Public FatturaIdCli As Integer
        Public FatturaIdSrv As Integer
        Public Risposta As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class RispostaRxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Outcome item with Esito and its DEsito/TEsito pair, the same fields FatturaRxV10_Type also
    ''' holds.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class EsitoRxV10_Type
        Public FatturaId As Integer
        Public Esito As String
        Public DEsito As Integer
        Public TEsito As Integer
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class EsitoRxOutV10_Type
        Public MsgErrore As String
        Public EsitiRx As EsitoRxV10_Type()
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitEsitoRxV10_Type
        Public FatturaId As Integer
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitEsitoRxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Same file and reception fields as the other received items, under the NotificheDecTerRx
    ''' array of the reply below.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class NotificaDecTerRxV10_Type
        Public FatturaId As Integer
        Public IdentificativoSdI As String
        Public NomeFile As String
        Public StreamFile As Byte()
        Public DRicezione As Integer
        Public TRicezione As Integer
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class NotificaDecTerRxOutV10_Type
        Public MsgErrore As String
        Public NotificheDecTerRx As NotificaDecTerRxV10_Type()
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitNotificaDecTerRxV10_Type
        Public FatturaId As Integer
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fatturapa.it")>
    Public Class CommitNotificaDecTerRxOutV10_Type
        Public MsgErrore As String
    End Class

    ''' <summary>
    ''' Event arguments for the PutFattureTxV10 async call. The Friend constructor limits creation
    ''' to this assembly, and results holds the call's return values, with the reply first.
    ''' </summary>
    Public Class PutFattureTxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As FatturaTxOutV10_Type
            Get
                ' RaiseExceptionIfNecessary throws when the call failed or was cancelled. A
                ' failure raises a TargetInvocationException wrapping Error, and a cancellation
                ' raises an InvalidOperationException, so a reply is only returned after success.
                Me.RaiseExceptionIfNecessary
                ' The first element is cast to the reply type, and a different type there throws
                ' InvalidCastException.
                Return CType(Me.results(0), FatturaTxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, returning the EsitoTxOutV10_Type reply with its EsitiTx array.
    ''' </summary>
    Public Class GetEsitiTxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As EsitoTxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), EsitoTxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Commit results only expose MsgErrore through Result.
    ''' </summary>
    Public Class CommitEsitiTxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CommitEsitoTxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), CommitEsitoTxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns the MessaggiTx array wrapped in MessaggioTxOutV10_Type.
    ''' </summary>
    Public Class GetMessaggiTxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As MessaggioTxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), MessaggioTxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result carries only the CommitMessaggioTxOutV10_Type error text.
    ''' </summary>
    Public Class CommitMessaggiTxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CommitMessaggioTxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), CommitMessaggioTxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result exposes the received items in FattureRx, each with its three base64 streams.
    ''' </summary>
    Public Class GetFattureRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As FatturaRxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), FatturaRxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result gives the CommitFatturaRxOutV10_Type reply.
    ''' </summary>
    Public Class CommitFattureRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As CommitFatturaRxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), CommitFatturaRxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result gives the RispostaRxOutV10_Type reply, which holds only MsgErrore.
    ''' </summary>
    Public Class PutRisposteRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RispostaRxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RispostaRxOutV10_Type)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result gives the EsitiRx array, and like every Result above it throws instead of returning
    ''' when the call failed.
    ''' </summary>
    Public Class GetEsitiRxV10CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As EsitoRxOutV10_Type
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), EsitoRxOutV10_Type)
            End Get
        End Property
    End Class

End Namespace
