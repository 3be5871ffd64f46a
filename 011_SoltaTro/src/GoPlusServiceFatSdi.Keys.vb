Imports System.Data.SqlClient

' The enums and the GoFatSdi members the other pieces of the class call and that stood nowhere.
' The key values go to sp_FattureTx_Key / sp_FattureRx_Key as NumKey, the states to the Stato
' column: the procedures in stubs/sqlserver/procs read them with the same numbers.
Partial Public Class GoPlusServiceFatSdi

    ''' <summary>NumKey of sp_FattureTx_Key: which invoices to send a step works on.</summary>
    Public Enum eFatSdiKeyTx As Short
        DaGenerarePdf = 1
        PdfGenerato = 2
        DaFirmareManualmente = 3
        DaFirmareAutomaticamente = 4
        DaZippare = 5
        DaPreparare = 6
        DaTrasmettere = 7
        DaTrasmetterePEC = 8
        DaRicevereEsiti = 9
        DaRicevereMessaggi = 10
        MailMessaggi = 11
        MailMessaggiAllegato = 12
        MailInoltroCliente = 13
        MailMancataConsegnaCliente = 14
    End Enum

    ''' <summary>NumKey of sp_FattureRx_Key.</summary>
    Public Enum eFatSdiKeyRx As Short
        EsitoInserito = 1
        MailMessaggi = 2
        MailMessaggiNdt = 3
    End Enum

    ''' <summary>
    ''' State (column Stato) of an invoice to send, in the order it moves through: the PDF print
    ''' writes 2, a print to retry 1 (GeneraFatturePdfTx, ConvalidaFatturePdfTx).
    ''' </summary>
    Public Enum eFatSdiStatoTx As Short
        DaElaborare = 0
        DaGenerarePdf = 1
        PdfGenerato = 2
        DaFirmare = 3
        DaTrasmettere = 4
        Firmata = 5
        Trasmessa = 6
        InviatoPec = 7
        TrasmessaAE = 8
        ErroreInvio = 9
        Consegnata = 10
        MancataConsegna = 11
        Scartata = 12
        EsitoCommittente = 13
        DecorrenzaTermini = 14
        CodiceNonValido = 99
    End Enum

    ''' <summary>Kind of a log line (column CodErrore of FattureLog).</summary>
    Public Enum eFatSdiCodErrore As Short
        Messaggio = 0
        Generico = 1
        Pdf = 2
        PdfMaxLen = 3
        Certificato = 4
        Trasmissione = 5
        Commit = 6
        Mail = 7
    End Enum

    Public Enum eFatSdiCodMessaggio As Short
        ErroreCertificatoFirma = 1
    End Enum

    Partial Private Class GoFatSdi

        ''' <summary>True when sp_FattureTx_Key finds at least one invoice for the key.</summary>
        Public Function ExistsTx(ByVal NumKey As eFatSdiKeyTx) As Boolean
            Return ExistsKey("sp_FattureTx_Key", NumKey)
        End Function

        Public Function ExistsRx(ByVal NumKey As eFatSdiKeyRx) As Boolean
            Return ExistsKey("sp_FattureRx_Key", NumKey)
        End Function

        Private Function ExistsKey(ByVal StoredName As String, ByVal NumKey As Short) As Boolean
            Using Conn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand(StoredName, Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.Add("Top", SqlDbType.Bit).Value = True
                    Cmd.Parameters.Add("NumKey", SqlDbType.SmallInt).Value = NumKey
                    Using Reader As SqlDataReader = Cmd.ExecuteReader
                        Return Reader.Read
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>Writes one line of the e-invoicing log: TpLog "T" for sent, "R" for received invoices.</summary>
        Public Sub WriteLog(ByVal TpLog As String, ByVal FatturaId As Integer, ByVal CodErrore As eFatSdiCodErrore, ByVal DesLog As String)
            Using Conn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand("sp_FattureLog_Ins", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandTimeout = m_Azienda.CommandTimeout
                    Cmd.Parameters.Add("TpLog", SqlDbType.Char, 1).Value = TpLog
                    Cmd.Parameters.Add("FatturaId", SqlDbType.Int).Value = FatturaId
                    Cmd.Parameters.Add("CodErrore", SqlDbType.SmallInt).Value = CodErrore
                    Cmd.Parameters.Add("DLog", SqlDbType.Int).Value = DateToGoData(Date.Now)
                    Cmd.Parameters.Add("TLog", SqlDbType.Int).Value = CInt(Date.Now.ToString("HHmmss"))
                    Cmd.Parameters.Add("DesLog", SqlDbType.VarChar, 3000).Value = DesLog
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>Lets sp_FattureTx_Stato work out the state an invoice to send has reached.</summary>
        Public Sub StatoTx(ByVal FatturaId As Integer)
            ExecStato("sp_FattureTx_Stato", FatturaId)
        End Sub

        Public Sub StatoRx(ByVal FatturaId As Integer)
            ExecStato("sp_FattureRx_Stato", FatturaId)
        End Sub

        Private Sub ExecStato(ByVal StoredName As String, ByVal FatturaId As Integer)
            Using Conn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand(StoredName, Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandTimeout = m_Azienda.CommandTimeout
                    Cmd.Parameters.Add("FatturaId", SqlDbType.Int).Value = FatturaId
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>As WriteTx: -1 and "" leave a column as it is.</summary>
        Public Sub WriteRx(ByVal FatturaId As Integer, Optional ByVal FatturaIdSrv As Integer = -1, Optional ByVal Stato As Short = -1, Optional ByVal Esito As String = "", Optional ByVal DEsito As Integer = -1, Optional ByVal TEsito As Integer = -1, Optional ByVal MailMsg As Short = -1)
            Using Conn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand("sp_FattureRx_Write", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandTimeout = m_Azienda.CommandTimeout
                    Cmd.Parameters.Add("FatturaId", SqlDbType.Int).Value = FatturaId
                    Cmd.Parameters.Add("FatturaIdSrv", SqlDbType.Int).Value = FatturaIdSrv
                    Cmd.Parameters.Add("Stato", SqlDbType.SmallInt).Value = Stato
                    Cmd.Parameters.Add("Esito", SqlDbType.VarChar, 4).Value = Esito
                    Cmd.Parameters.Add("DEsito", SqlDbType.Int).Value = DEsito
                    Cmd.Parameters.Add("TEsito", SqlDbType.Int).Value = TEsito
                    Cmd.Parameters.Add("MailMsg", SqlDbType.SmallInt).Value = MailMsg
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>Marks the deadline notices of a received invoice (MailMsg 1: mailed).</summary>
        Public Sub WriteRxNdt(ByVal FatturaId As Integer, ByVal MailMsg As Short)
            Using Conn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand("sp_FattureRxNdt_Write", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandTimeout = m_Azienda.CommandTimeout
                    Cmd.Parameters.Add("FatturaId", SqlDbType.Int).Value = FatturaId
                    Cmd.Parameters.Add("MailMsg", SqlDbType.SmallInt).Value = MailMsg
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Class
