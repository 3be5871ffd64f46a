' GoPlusDogane: the maker's customs (Dogane) exchange library, not to be had; written here with
' only the members the service calls (GoPlusServiceDogane.DoganeSync). It exchanges the company's
' customs files (DoganeTes) with the customs web services at ParamAcc.PathWs (plain SOAP, one
' request per file), with the credentials UserNameWs/PasswordWs, for the environment chosen.
Imports System.Data.SqlClient
Imports System.Xml

Namespace Global.GoPlusDogane

    ''' <summary>
    ''' Each public operation passes a lambda to Esegui. The lambda reads its rows with Leggi and
    ''' writes each outcome with Scrivi, and each of those calls opens its own connection, so no
    ''' transaction spans a run and rows already updated stay updated when a later call throws.
    ''' </summary>
    Public Class GoPlusDogane

        ''' <summary>Prova = the test environment ("P"), Produzione = the real one ("R").</summary>
        Public Enum eAmbiente
            Prova
            Produzione
        End Enum

        ''' <summary>
        ''' Used both as the xmlns of the operation element and as the prefix of the SOAPAction
        ''' header, so Invia is sent with the action "urn:goplusdogane/Invia".
        ''' </summary>
        Private Const NS As String = "urn:goplusdogane"

        Private m_Azienda As String
        Private m_ConnectionString As String

        ''' <summary>
        ''' Set this before calling an operation, because TpAmbiente is derived from it and filters
        ''' every query and insert.
        ''' </summary>
        Public Property Ambiente As eAmbiente = eAmbiente.Prova

        ''' <summary>Azienda: company code of Plus.Aziende; ConnectionString: the server, without Database=.</summary>
        Public Sub New(ByVal Azienda As String, ByVal ConnectionString As String)
            m_Azienda = Azienda
            m_ConnectionString = ConnectionString
        End Sub

        ''' <summary>Sends the files waiting for this environment (Stato 0 -> 1, the ticket in Protocollo). True = failed, the text in Errore.</summary>
        Public Function InviaFilesWs(ByRef Errore As String) As Boolean
            ' Files are sent one at a time in FileId order, and each row is updated before the
            ' next file is sent. If Chiama throws on the third file, the first two are already at
            ' Stato 1 and the rest stay at 0 for the next run.
            Return Esegui(Errore, Sub(Ws)
                                      For Each File As DataRow In Leggi("SELECT FileId, CodFlusso, FileXml FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 0 ORDER BY FileId").Rows
                                          ' FileXml is sent as base64 of its UTF-8 bytes, so its
                                          ' markup cannot break the SOAP envelope. CodFlusso is
                                          ' trimmed and escaped because it is inserted as text.
                                          Dim Risposta As XmlDocument = Ws.Chiama("Invia", "<CodFlusso>" & Security.SecurityElement.Escape(File("CodFlusso").ToString.Trim) & "</CodFlusso><File>" &
                                                                                  Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(File("FileXml").ToString)) & "</File>")
                                          ' The stored Protocollo is the Ticket that CaricaFilesWs
                                          ' later sends back to ask for the outcome.
                                          Scrivi("UPDATE DoganeTes SET Stato = 1, Protocollo = @Protocollo WHERE FileId = @FileId", "Protocollo", Valore(Risposta, "Ticket"), "FileId", File("FileId"))
                                      Next
                                  End Sub)
        End Function

        ''' <summary>Loads the outcomes the customs service holds for the files sent (Stato 1 -> 2, DesEsito, Errore when rejected). True = failed.</summary>
        Public Function CaricaFilesWs(ByRef Errore As String) As Boolean
            Return Esegui(Errore, Sub(Ws)
                                      For Each File As DataRow In Leggi("SELECT FileId, Protocollo FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 1 ORDER BY FileId").Rows
                                          Dim Risposta As XmlDocument = Ws.Chiama("Esito", "<Ticket>" & Security.SecurityElement.Escape(File("Protocollo").ToString.Trim) & "</Ticket>")
                                          Dim Stato As String = Valore(Risposta, "Stato")
                                          ' Any other Stato leaves the row at 1, so the same
                                          ' ticket is asked for again on the next run.
                                          If Stato = "OK" Or Stato = "KO" Then
                                              ' The Errore parameter receives the Boolean Stato =
                                              ' "KO": True for a rejected file, False for an
                                              ' accepted one.
                                              Scrivi("UPDATE DoganeTes SET Stato = 2, DesEsito = @DesEsito, Errore = @Errore WHERE FileId = @FileId", "DesEsito", Valore(Risposta, "Descrizione"), "Errore", Stato = "KO", "FileId", File("FileId"))
                                          End If
                                      Next
                                  End Sub)
        End Function

        ''' <summary>Loads the EMCS files the customs service holds for the company into DoganeEmcs. True = failed.</summary>
        Public Function CaricaFilesEmcs(ByRef Errore As String) As Boolean
            Return Esegui(Errore, Sub(Ws)
                                      ' Every element named File anywhere in the reply becomes one
                                      ' row, whatever its namespace. Rows are inserted as
                                      ' returned, without looking for existing ones, and
                                      ' @TpAmbiente is added by Scrivi.
                                      For Each File As XmlNode In Ws.Chiama("ScaricaEmcs", "").SelectNodes("//*[local-name()='File']")
                                          Scrivi("INSERT INTO DoganeEmcs (TpAmbiente, NomeFile, FileXml) VALUES (@TpAmbiente, @NomeFile, @FileXml)",
                                                 "NomeFile", File.Attributes("Nome").Value, "FileXml", Text.Encoding.UTF8.GetString(Convert.FromBase64String(File.InnerText)))
                                      Next
                                  End Sub)
        End Function

        Private ReadOnly Property TpAmbiente As String
            Get
                ' Only Prova maps to "P", and every other value maps to "R".
                Return If(Ambiente = eAmbiente.Prova, "P", "R")
            End Get
        End Property

        ''' <summary>The company database: Plus.Aziende.NomeDb of m_Azienda.</summary>
        Private ReadOnly Property ConnectionStringAzienda As String
            Get
                ' The server string is concatenated as it is, so it must end with ";". This
                ' property runs a query against Plus on every access, so each Leggi and Scrivi
                ' call reads NomeDb again first.
                Using Cn As New SqlConnection(m_ConnectionString & "Database=Plus;")
                    Cn.Open()
                    Using Cmd As New SqlCommand("sp_Aziende_Key", Cn)
                        Cmd.CommandType = CommandType.StoredProcedure
                        Cmd.Parameters.Add("Azienda", SqlDbType.VarChar, 3).Value = m_Azienda
                        Using Dr As SqlDataReader = Cmd.ExecuteReader()
                            Dr.Read()
                            ' Returning inside the Using blocks still disposes the reader, the
                            ' command and the connection.
                            Return m_ConnectionString & "Database=" & Dr("NomeDb").ToString.Trim & ";"
                        End Using
                    End Using
                End Using
            End Get
        End Property

        ''' <summary>
        ''' One exchange with the customs web services of the current Ambiente, with the company's
        ''' address and credentials (sp_ParamAcc_Key). Any error ends it: True, its text in Errore.
        ''' </summary>
        Private Function Esegui(ByRef Errore As String, ByVal Lavoro As Action(Of Servizio)) As Boolean
            Errore = ""
            Try
                ' If sp_ParamAcc_Key returns no row, Url, Utente and Password keep their initial
                ' empty strings.
                Dim Ws As New Servizio With {.Ambiente = TpAmbiente}
                Using Cn As New SqlConnection(ConnectionStringAzienda)
                    Cn.Open()
                    Using Cmd As New SqlCommand("sp_ParamAcc_Key", Cn)
                        Cmd.CommandType = CommandType.StoredProcedure
                        Using Dr As SqlDataReader = Cmd.ExecuteReader()
                            If Dr.Read Then
                                Ws.Url = Dr("PathWs").ToString.Trim
                                Ws.Utente = Dr("UserNameWs").ToString.Trim
                                Ws.Password = Dr("PasswordWs").ToString.Trim
                            End If
                        End Using
                    End Using
                End Using
                ' The work runs only after the parameter connection is closed. Any exception
                ' inside it, including a SOAP fault raised by Chiama, lands in the catch below and
                ' is returned as True with its text.
                Lavoro(Ws)
                Return False
            Catch ex As Exception
                Errore = ex.Message
                Return True
            End Try
        End Function

        Private Function Leggi(ByVal Sql As String) As DataTable
            Dim Table As New DataTable
            Using Cn As New SqlConnection(ConnectionStringAzienda)
                Cn.Open()
                Using Cmd As New SqlCommand(Sql, Cn)
                    ' Table.Load reads every row into memory, so the connection is closed before
                    ' the caller's loop starts calling the web service.
                    Cmd.Parameters.AddWithValue("TpAmbiente", TpAmbiente)
                    Table.Load(Cmd.ExecuteReader())
                End Using
            End Using
            Return Table
        End Function

        ''' <summary>Runs Sql with @TpAmbiente and the name/value pairs given.</summary>
        Private Sub Scrivi(ByVal Sql As String, ByVal ParamArray NomiValori() As Object)
            Using Cn As New SqlConnection(ConnectionStringAzienda)
                Cn.Open()
                Using Cmd As New SqlCommand(Sql, Cn)
                    Cmd.Parameters.AddWithValue("TpAmbiente", TpAmbiente)
                    ' Arguments come in name/value pairs, at even and odd positions. For example
                    ' ("Protocollo", t, "FileId", 7) adds @Protocollo = t and @FileId = 7. With an
                    ' odd count, NomiValori(i + 1) goes past the end and throws.
                    For i As Integer = 0 To NomiValori.Length - 1 Step 2
                        Cmd.Parameters.AddWithValue(NomiValori(i), NomiValori(i + 1))
                    Next
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Shared Function Valore(ByVal Risposta As XmlDocument, ByVal Nome As String) As String
            ' Matching on local-name() ignores namespace prefixes, and the first match in document
            ' order wins.
            Dim Nodo As XmlNode = Risposta.SelectSingleNode("//*[local-name()='" & Nome & "']")
            Return If(Nodo Is Nothing, "", Nodo.InnerText.Trim)
        End Function

        ''' <summary>The customs web services at Url: one SOAP request per call, a fault thrown as its text.</summary>
        Private Class Servizio
            Public Url As String = ""
            Public Utente As String = ""
            Public Password As String = ""
            Public Ambiente As String = ""

            Public Function Chiama(ByVal Operazione As String, ByVal Campi As String) As XmlDocument
                ' Campi is inserted without escaping, so callers must escape their own values, as
                ' InviaFilesWs does. Ambiente needs no escaping because TpAmbiente yields only "P"
                ' or "R".
                Dim Richiesta As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                    "<" & Operazione & " xmlns=""" & NS & """><Ambiente>" & Ambiente & "</Ambiente><Utente>" & Security.SecurityElement.Escape(Utente) & "</Utente>" &
                    "<Password>" & Security.SecurityElement.Escape(Password) & "</Password>" & Campi & "</" & Operazione & "></soap:Body></soap:Envelope>"
                ' Trailing slashes are trimmed so that a base ending in "/ws/" with Operazione
                ' "Esito" becomes ".../ws/Esito" and not ".../ws//Esito".
                Dim Web As Net.HttpWebRequest = CType(Net.WebRequest.Create(Url.TrimEnd("/"c) & "/" & Operazione), Net.HttpWebRequest)
                Web.Method = "POST"
                Web.ContentType = "text/xml; charset=utf-8"
                Web.Headers("SOAPAction") = NS & "/" & Operazione
                Dim Dati As Byte() = Text.Encoding.UTF8.GetBytes(Richiesta)
                Using Flusso As IO.Stream = Web.GetRequestStream()
                    Flusso.Write(Dati, 0, Dati.Length)
                End Using
                Dim Risposta As Net.WebResponse
                Try
                    Risposta = Web.GetResponse()
                Catch ex As Net.WebException When ex.Response IsNot Nothing
                    Risposta = ex.Response
                End Try
                Dim Testo As String
                Using Reader As New IO.StreamReader(Risposta.GetResponseStream(), Text.Encoding.UTF8)
                    Testo = Reader.ReadToEnd()
                End Using
                Risposta.Close()
                Dim Doc As New XmlDocument
                ' A body that is not XML makes LoadXml throw, and Esegui reports that message as
                ' the error.
                Doc.LoadXml(Testo)
                Dim Fault As XmlNode = Doc.SelectSingleNode("//*[local-name()='faultstring']")
                ' A faultstring element anywhere in the reply is treated as a fault, whatever the
                ' HTTP status.
                If Fault IsNot Nothing Then Throw New ApplicationException(Fault.InnerText)
                Return Doc
            End Function
        End Class
    End Class

End Namespace
