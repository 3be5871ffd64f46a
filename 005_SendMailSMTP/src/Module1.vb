Imports System.Data.SqlClient

''' <summary>
''' Reads one request file, copies its attachments to the system temp folder, then sends through
''' SMTP or builds an Outlook message, depending on the client code.
''' </summary>
Module Module1
    Private m_MailClient As String = ""
    Private m_MailId As String = ""
    Private m_MailAccount As String = ""

    Private m_MailTo As String = ""
    Private m_MailCC As String = ""
    Private m_MailBcc As String = ""

    Private m_MailSubject As String = ""
    Private m_MailBody As String = ""
    ' Corpo in formato <HTML>:
    Private m_MailBodyHtml As Boolean = False

    ''' <summary>
    ''' Semicolon-separated names; the n-th name receives the content of the request's n-th numbered
    ''' .att file.
    ''' </summary>
    Private m_MailAttachments As String = ""
    ' File da allegare: codici separati da ';'

    ' Invio immediato della e-mail (senza predisposizione all'invio):
    Private m_MailSendImmediately As Boolean = False

    Private m_FileName As String = ""
    Private m_PathName As String = ""
    Private m_TempName As String = ""
    ''' <summary>
    ''' Full temp paths filled in Main and used by both senders.
    ''' </summary>
    Private m_FileAttachments As List(Of String) = New List(Of String)


    Sub Main()
        Try

            ' .Nome del file (completo di percorso) contenente i binari dei dati della richiesta:
            ' richiamato da:
            '   ClsSendMailSMTP.vb
            ' che lo crea:
            '   per ogni campo contiene il marcatore che indica la lunghezza e l'effettivo valore
            m_FileName = Environment.GetCommandLineArgs(1).Trim.Replace("%", " ")
            ' A missing request file ends the run silently, with nothing deleted.
            If (Not IO.File.Exists(m_FileName)) Then Exit Sub

            ' .Percorso:
            m_PathName = IO.Path.GetDirectoryName(m_FileName)

            ' .Percorso di sistema dedicato ai file temporanei:
            m_TempName = IO.Path.GetTempPath()

            ' .Predispone la lettura del file;
            ' vederne il formato negli oggetti presenti in _COMMON/Reports/ClsReportPDFDataManager.vb

            Dim l_Pos As Integer = 0

            Using l_Stream As IO.FileStream = IO.File.Open(m_FileName, IO.FileMode.Open, IO.FileAccess.Read)

                ' Fields come in a fixed order 1 to 11: a 6-byte ASCII decimal length, then that
                ' many bytes, e.g. "000005HELLO" gives "HELLO".
                For l_Field As Short = 1 To 11

                    Dim l_Buffer(5) As Byte
                    l_Stream.Seek(l_Pos, IO.SeekOrigin.Begin)
                    ' The offset advances by the bytes actually read, so a short file still yields
                    ' consistent offsets.
                    l_Pos += l_Stream.Read(l_Buffer, 0, 6)
                    ' A non-numeric header throws here and ends the run through the catch in Main.
                    Dim l_ValueLength As Integer = Convert.ToInt32(Text.Encoding.ASCII.GetString(l_Buffer))
                    Dim l_ValueString As String = ""

                    ' A zero length leaves the field empty without reading any bytes.
                    If l_ValueLength <> 0 Then
                        Dim l_BufferValue(l_ValueLength - 1) As Byte
                        l_Stream.Seek(l_Pos, IO.SeekOrigin.Begin)
                        l_Pos += l_Stream.Read(l_BufferValue, 0, l_ValueLength)
                        ' ASCII decoding turns any byte above 127 into '?'.
                        l_ValueString = System.Text.Encoding.ASCII.GetString(l_BufferValue).Trim
                    End If

                    Select Case l_Field

                        Case 1
                            ' Id univoco del gruppo di file da elaborare
                            m_MailId = l_ValueString

                        Case 2
                            m_MailClient = l_ValueString

                        Case 3
                            m_MailAccount = l_ValueString

                        Case 4
                            m_MailTo = l_ValueString

                        Case 5
                            m_MailCC = l_ValueString

                        Case 6
                            m_MailBcc = l_ValueString

                        Case 7
                            m_MailSubject = l_ValueString

                        Case 8
                            m_MailBody = l_ValueString

                        Case 9
                            m_MailAttachments = l_ValueString

                        Case 10
                            ' Only the exact text "1" sets the flag; any other value, including an
                            ' empty one, means False.
                            m_MailBodyHtml = (String.Compare(l_ValueString, "1") = 0)

                        Case 11
                            m_MailSendImmediately = (String.Compare(l_ValueString, "1") = 0)

                    End Select

                Next

            End Using

            ' .Controlla l'e-mail di destinazione:
            If (String.IsNullOrEmpty(m_MailId)) Then Exit Sub
            ' Without an Id or a recipient the run stops before any attachment or the request file
            ' is touched.
            If (String.IsNullOrEmpty(m_MailTo)) Then Exit Sub

            ' .Controlla gli allegati:
            ' An empty field means no attachment at all.
            Dim l_Attach As String() = If(String.IsNullOrEmpty(m_MailAttachments), New String() {}, m_MailAttachments.Split(";"c))
            ' The index is 1-based: with Id "ABC", the second attachment is read from "ABC2.att"
            ' next to the request file.
            For l_Index As Short = 1 To l_Attach.Length

                ' .Percorso dei file temporanei:
                Dim l_FileSource As String = CombineInFolder(m_PathName, m_MailId + l_Index.ToString + ".att")

                ' .Nome dell'allegato da inviare: 
                Dim l_FileDestination As String = CombineInFolder(m_TempName, l_Attach(l_Index - 1))
                ' File.Copy does not overwrite, so a leftover file with the same name is removed
                ' first.
                If (System.IO.File.Exists(l_FileDestination)) Then
                    System.IO.File.Delete(l_FileDestination)
                End If

                ' .Copia e cancella l'allegato dalla cartella TEMP dedicata:
                System.IO.File.Copy(l_FileSource, l_FileDestination)
                ' The source is removed only after a successful copy; if the copy throws, it stays
                ' in place.
                If (System.IO.File.Exists(l_FileSource)) Then
                    System.IO.File.Delete(l_FileSource)
                End If

                m_FileAttachments.Add(l_FileDestination)

            Next

            ' .Elimina il file di scambio dei dati prima della chiamata:
            System.IO.File.Delete(m_FileName)

            ' .Discrimina tra i possibili client:
            Select Case m_MailClient

                ' The match is exact and case-sensitive; any other client code does nothing,
                ' although the request file is already deleted.
                Case "SMTP"
                    SendMailSMTP()

                Case "OUTLOOK-RDS"
                    SendMailOutlook()

            End Select

        Catch ex As Exception
            ' Any error in reading or copying ends here, with a message box.
            MsgBox("Errore: " + ex.Message)
        End Try


    End Sub

    Private Sub SendMailSMTP()
        Dim l_MailServer As String = ""
        Dim l_MailUser As String = ""
        Dim l_MailPassword As String = ""
        Dim l_MailPort As Short = 0
        Dim l_MailSsl As Boolean = False
        Dim l_MailImpSsl As Boolean = False
        Dim l_MailFrom As String = ""
        Dim l_MailCcn As String = ""

        ' .Verifico se è stato passato l'account SMTP:
        If (Not String.IsNullOrEmpty(m_MailAccount)) Then

            ' Errors in this branch are shown here and never reach Main; without an account
            ' nothing is sent.
            Try
                ' .Ricerca utente mittente 
                ' NOTA: in TRY/CATCH per potere intercettare errori di connection-string sulle chiavi di registro che può creare problemi, 
                '       per questo motivo la funzione viene costruita doverosamente Fail-Safe  

                ' .Legge la stringa di connessione:
                Dim l_ConnectRaw As String() = My.Computer.Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", _
                "Connessione", _
                Nothing).ToString().Split(";"c)

                Dim l_ConnectString As String = ""

                Dim l_ConnectIndex As Short
                For l_ConnectIndex = 0 To UBound(l_ConnectRaw)
                    ' Empty segments and any "Provider" segment are dropped, because SqlConnection
                    ' rejects that keyword.
                    If l_ConnectRaw(l_ConnectIndex).Trim <> "" And Not l_ConnectRaw(l_ConnectIndex).ToUpper.Contains("PROVIDER") Then
                        l_ConnectString += l_ConnectRaw(l_ConnectIndex).Trim & ";"
                    End If
                Next

                Using l_SQLConnection As New SqlConnection(l_ConnectString & "Database=Plus;")

                    l_SQLConnection.Open()

                    ' .Interroga il DB:
                    Using l_SQLCommand As New SqlCommand("sp_SmtpUsers_KeyExt", l_SQLConnection)

                        ' .Imposta il comando:
                        l_SQLCommand.CommandType = System.Data.CommandType.StoredProcedure

                        ' .Imposta i parametri in ingresso:
                        With l_SQLCommand

                            ' With a size of 3, at most 3 characters of the account code reach the
                            ' procedure.
                            .Parameters.Add("SmtpUser", SqlDbType.VarChar, 3)
                            .Parameters("SmtpUser").Direction = ParameterDirection.Input
                            .Parameters("SmtpUser").Value = m_MailAccount

                        End With

                        ' .Verifica la lista valori:
                        Dim l_SQLReader As SqlDataReader = l_SQLCommand.ExecuteReader()

                        ' Only the first row is used; with no row the server stays empty and the
                        ' method exits without sending.
                        If l_SQLReader.Read Then

                            l_MailServer = l_SQLReader.Item("MailServer").ToString.Trim
                            l_MailUser = l_SQLReader.Item("MailUser").ToString.Trim
                            l_MailPassword = l_SQLReader.Item("MailPassword").ToString.Trim
                            ' A NULL port or SSL flag makes these conversions throw, which is
                            ' caught below.
                            l_MailPort = CShort(l_SQLReader.Item("MailPort"))

                            l_MailSsl = CBool(l_SQLReader.Item("MailSsl"))
                            l_MailImpSsl = CBool(l_SQLReader.Item("MailImpSsl"))

                            l_MailFrom = l_SQLReader.Item("MailFrom").ToString.Trim
                            l_MailCcn = l_SQLReader.Item("MailCcn").ToString.Trim

                        End If

                        l_SQLReader.Close()

                    End Using

                End Using

                ' .Controlla il mittente:
                If (String.IsNullOrEmpty(l_MailServer)) Then Exit Sub
                If (String.IsNullOrEmpty(l_MailFrom)) Then Exit Sub

                ' .Controlla se ci sono destinatari in Copia in Ccn nelle impostazioni aziendali / Mail:
                If (Not String.IsNullOrEmpty(l_MailCcn)) Then
                    ' Adds the configured Bcc after a ';' only when the list is not empty, e.g.
                    ' "a@x" and "b@y" give "a@x;b@y".
                    m_MailBcc = m_MailBcc & (IIf(String.IsNullOrEmpty(m_MailBcc), "", ";") & l_MailCcn)
                End If


                ' .Crea gli allegati:
                Dim l_FileAttachments As String = ""
                For Each l_FileAttachment As String In m_FileAttachments
                    l_FileAttachments = l_FileAttachments & (IIf(String.IsNullOrEmpty(l_FileAttachments), "", ";") & l_FileAttachment)
                Next

                ' .Spedisce l'e-mail:
                GoSendMessageSMTP.SendMessageSMTP( _
                    l_MailServer, l_MailUser, l_MailPassword, l_MailPort, l_MailSsl, l_MailImpSsl, "", _
                    l_MailFrom, _
                    m_MailTo, m_MailCC, m_MailBcc, _
                    m_MailSubject, m_MailBody, True, _
                    l_FileAttachments, _
                    True)

            Catch ex As Exception
                MsgBox("Errore invio e-mail: " + ex.Message)
            End Try

        End If

    End Sub

    Private Sub SendMailOutlook()
        Dim OutApp As Object = Nothing
        Dim OutMsg As Object = Nothing

        ' .Selezione versione di Outlook:
        Dim l_OutlookVersion As Short

        Try

            ' .Attiva l'applicazione OUTLOOK:
            If CreateOutlookApplication(OutApp) Then
                MsgBox("Errore attivazione applicazione Outlook")
                Exit Sub
            End If

            ' .Crea l'e-mail che verrà visualizzata:
            If CreateOutlookMessage(OutApp, OutMsg) Then
                MsgBox("Errore creazione messaggio Outlook")
                Exit Sub
            End If

            ' .Definisce la versione installata sul PC:
            l_OutlookVersion = Convert.ToInt16(OutApp.Version.ToString().Split("."c)(0))

            ' Compares the major version, e.g. "16.0.0.1234" gives 16.
            If l_OutlookVersion >= 12 Then

                ' .Controlla se è stato richiesto un account:
                If (Not String.IsNullOrEmpty(m_MailAccount)) Then

                    ' .Scorre gli account disponibili:
                    For Each l_Account As Object In OutApp.Session.Accounts

                        ' .Verifica il nome dell'account richiesto:
                        If String.Compare(m_MailAccount, l_Account.DisplayName.ToString(), True) = 0 Then

                            ' . Imposta il mittente:
                            OutMsg.SendUsingAccount = l_Account
                            ' Takes the first account whose display name matches, ignoring case;
                            ' with no match Outlook's default account stays.
                            Exit For

                        End If

                    Next

                End If

            End If


            ' .Scorre gli indirizzi di destinazione dell'e-mail:
            For Each l_MailTo As String In m_MailTo.Split(";"c)

                ' .Imposta l'indirizzo e-mail del destinatario:
                OutMsg.Recipients.Add(l_MailTo).Type = 1

            Next

            ' .Destinatario in Copia:
            If (Not String.IsNullOrEmpty(m_MailCC.Trim())) Then
                OutMsg.CC = m_MailCC.Trim()
            End If

            ' .Destinatario in Ccn:
            If (Not String.IsNullOrEmpty(m_MailBcc.Trim())) Then
                OutMsg.BCC = m_MailBcc.Trim()
            End If

            ' .Oggetto dell'e-mail:
            If (Not String.IsNullOrEmpty(m_MailSubject.Trim())) Then
                OutMsg.Subject = m_MailSubject.Trim()
            End If

            ' .Corpo dell'e-mail:
            If (Not String.IsNullOrEmpty(m_MailBody.Trim())) Then
                If (m_MailBodyHtml) Then

                    ' .Sostituisce gli a capo con il break di riga html:
                    m_MailBody = m_MailBody.Replace(Chr(13) & Chr(10), "<br>")
                    ' CRLF is replaced before a lone CR, so each pair gives a single <br>, e.g.
                    ' "a\r\nb\rc" gives "a<br>b<br>c".
                    m_MailBody = m_MailBody.Replace(Chr(13), "<br>")

                    If l_OutlookVersion >= 12 Then

                        ' .Uno dei possibili modi di risolvere il problema della mancata visualizzazione, ma ad alcuni esce in HTML
                        Dim l_Inspector As Object = OutMsg.GetInspector

                        Dim l_HtmlBody As String = OutMsg.HtmlBody

                        ' Only "<body " with a trailing space is found; a bare "<body>" leaves the
                        ' whole HtmlBody replaced by the text.
                        Dim l_Pos As Integer = l_HtmlBody.IndexOf("<body ")
                        If l_Pos <> -1 Then
                            Dim l_Pos2 As Integer = l_HtmlBody.IndexOf(">", l_Pos + 1)
                            If l_Pos2 <> -1 Then
                                ' Inserts the text in a div right after the opening body tag,
                                ' keeping the rest of the existing HtmlBody.
                                m_MailBody = (l_HtmlBody.Substring(0, l_Pos2 + 1) _
                                    + "<div>" + m_MailBody + "</div>" _
                                    + l_HtmlBody.Substring(l_Pos2 + 1))
                            End If
                        End If

                    End If

                    OutMsg.HtmlBody = m_MailBody
                Else
                    OutMsg.Body = m_MailBody
                End If
            End If

            ' .Cicla sugli allegati da spedire:
            For Each l_Attachment As String In m_FileAttachments

                ' .Aggiunge l'allegato:
                OutMsg.Attachments.Add(l_Attachment)

            Next

            If l_OutlookVersion >= 12 Then

                ' .Attende la risoluzione e comunque non oltre 9 passaggi di 300 millisecondi cadauno:
                For l_Retry As Short = 1 To 9

                    ' Up to 9 tries of 300 ms, about 2.7 s, then the message goes on even if some
                    ' names are unresolved.
                    If OutMsg.Recipients.ResolveAll() Then Exit For
                    Threading.Thread.Sleep(300)

                Next
            End If

            ' .Spedisce o mostra il messaggio:
            If m_MailSendImmediately Then
                ' The helpers return True on failure: the message is displayed only if sending
                ' failed, and the error box appears only if both fail.
                If (SendOutlookMessage(OutMsg) AndAlso DisplayOutlookMessage(OutMsg)) Then
                    MsgBox("Errore invio messaggio Outlook")
                    Exit Sub
                End If
            Else
                If DisplayOutlookMessage(OutMsg) Then
                    MsgBox("Errore invio messaggio Outlook")
                    Exit Sub
                End If
            End If

            ' .Attende 900 millisecondi per consentire la distruzione in RUNTIME del contesto oggetto:
            Threading.Thread.Sleep(900)

            ' Elimina gli allegati temporanei
            For Each l_Attachment As String In m_FileAttachments
                ' Temp attachments are removed only on this path, after the message is sent or its
                ' window is closed.
                FileDelete(l_Attachment)
            Next

        Catch ex As Exception
            MsgBox("Errore invio e-mail: " + ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Returns True on failure, like the other Outlook helpers.
    ''' </summary>
    Private Function CreateOutlookApplication(ByRef OlkApp As Object) As Boolean
        Try
            OlkApp = CreateObject("Outlook.Application")
        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    Private Function CreateOutlookMessage(ByRef OlkApp As Object, ByRef OlkItem As Object) As Boolean
        Try
            ' Item type 0 is a mail item.
            OlkItem = OlkApp.CreateItem(0)

        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    Private Function SendOutlookMessage(ByRef OlkItem As Object) As Boolean
        Try
            OlkItem.Send()

        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    Private Function DisplayOutlookMessage(ByRef OlkItem As Object) As Boolean
        Try
            ' A modal display blocks until the message window is closed.
            OlkItem.Display(True)
        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the full path of Name inside BasePath, or the current folder when BasePath is empty,
    ''' and throws if it resolves elsewhere.
    ''' </summary>
    Private Function CombineInFolder(ByVal BasePath As String, ByVal Name As String) As String
        Dim l_Base As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(BasePath), ".", BasePath))
        ' The trailing separator keeps a sibling such as "C:\Temp2" from passing as inside
        ' "C:\Temp".
        If Not l_Base.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            l_Base += IO.Path.DirectorySeparatorChar
        End If
        Dim l_Full As String = IO.Path.GetFullPath(IO.Path.Combine(l_Base, Name))
        ' E.g. base "C:\Temp\" and name "..\x.pdf" resolve to "C:\x.pdf" and are rejected.
        If Not l_Full.StartsWith(l_Base, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Nome file non valido: " + Name)
        End If
        Return l_Full
    End Function

    ''' <summary>
    ''' Ignores any error, for example a file still locked.
    ''' </summary>
    Private Sub FileDelete(ByVal FileName As String)
        Try
            ' .Cancella il file se presente:
            If IO.File.Exists(FileName) Then
                IO.File.Delete(FileName)
            End If
        Catch ex As Exception
        End Try
    End Sub


End Module
