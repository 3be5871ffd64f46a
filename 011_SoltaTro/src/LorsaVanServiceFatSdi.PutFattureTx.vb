' Sends the outgoing electronic invoices queued in the company database to the SdI. It does this
' either in size-limited batches through a web service (PutFattureTxV10) or one at a time as PEC
' mail attachments (PutFattureTxPEC). Both paths read their settings through a GoFatSdi object,
' create the working folders and call PrepararaFattureDaTrasmettere, then find each queued file in
' the to-sign or the signed folder according to its Zippato and Firmato flags. After a successful
' send they update the transmission record with WriteTx, move the files into the archive folder
' with CopiaFatturaTrasmessa, and log the outcome with WriteLog. The backup helpers copy files
' from that archive folder to the backup and export folders, and every method catches its own
' errors and reports them through WriteError.
Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class GoPlusServiceFatSdi

    ''' <summary>
    ''' Sends queued invoices to the web service in passes. Each pass reads the whole queue again,
    ''' builds one batch capped by MaxRequestLen, sends it, and records the outcome per invoice.
    ''' Passes repeat until one finds no file on disk.
    ''' </summary>
    Public Sub PutFattureTxV10()
        Dim ErrMsg As String = ""
        ' GoFatSdi reports setup problems through ErrMsg. A non-empty message skips the whole
        ' method without logging anything.
        Dim FS As New GoFatSdi(m_Azienda, ErrMsg, False)
        If String.IsNullOrEmpty(ErrMsg) Then
            Try
                ' The web-service path runs only when ConnettoreTx is "W" and the other five
                ' parameters are set. Any missing value ends the method quietly through Return.
                If FS.ParamFat("ConnettoreTx") <> "W" Then Return
                If String.IsNullOrEmpty(FS.ParamFat("CodTrasmittente")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("UrlSync")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("PathTx")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("PathDaFirmare")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("PathFirmate")) Then Return
                '
                If Not Directory.Exists(FS.ParamFat("PathTx")) Then Directory.CreateDirectory(FS.ParamFat("PathTx"))
                If Not Directory.Exists(FS.ParamFat("PathDaFirmare")) Then Directory.CreateDirectory(FS.ParamFat("PathDaFirmare"))
                If Not Directory.Exists(FS.ParamFat("PathFirmate")) Then Directory.CreateDirectory(FS.ParamFat("PathFirmate"))
                '
                PrepararaFattureDaTrasmettere()
                ' Checking the queue key first avoids creating the web service client and opening
                ' connections when nothing is waiting.
                If Not FS.ExistsTx(GoPlusServiceFatSdi.eFatSdiKeyTx.DaTrasmettere) Then Return
                '
                Dim PaeseCodTrasmittente As String = FS.ParamFat("PaeseTrasmittente") & FS.ParamFat("CodTrasmittente")
                ' mFatt is reused across passes. Because Indice restarts at -1, the first ReDim
                ' Preserve of a pass cuts the array back to one element, so its length always
                ' equals the number of invoices added in the current pass.
                Dim mFatt As FatSdi.FatturaTxV10_Type() = Nothing
                Dim FatSdiWeb As New FatSdi.FatSdiWeb()
                Dim PathFileTx As String
                '
                ImpostaWs(FatSdiWeb, FS.ParamFat("UrlSync"))
                '
                Dim RequestLen As Integer = 0
                ' RetryWs is cleared at the start of each pass and set again only when a queued
                ' file exists on disk. A pass that adds nothing therefore ends the loop, through
                ' this flag or the Indice = -1 check after the reader closes.
                Dim RetryWs As Boolean = True
                Dim Indice As Short = -1
                While RetryWs
                    RetryWs = False
                    Indice = -1
                    Using ConnAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                        ConnAz.Open()
                        ' Top = False and NumKey = DaTrasmettere ask the procedure for the queued
                        ' rows under the web-service key. The reader is consumed fully unless the
                        ' size cap stops it.
                        Using CmdAz As New SqlCommand("sp_FattureTx_Key", ConnAz)
                            CmdAz.CommandType = CommandType.StoredProcedure
                            With CmdAz
                                .Parameters.Add("Top", SqlDbType.Bit)
                                .Parameters("Top").Direction = ParameterDirection.Input
                                .Parameters("Top").Value = False
                                .Parameters.Add("NumKey", SqlDbType.SmallInt)
                                .Parameters("NumKey").Direction = ParameterDirection.Input
                                .Parameters("NumKey").Value = eFatSdiKeyTx.DaTrasmettere
                            End With
                            Dim RsAz As SqlDataReader = CmdAz.ExecuteReader
                            PathFileTx = ""
                            While RsAz.Read
                                ' Zipped files and unsigned XML are read from PathDaFirmare. Only
                                ' non-zipped signed files come from PathFirmate.
                                If RsAz("Zippato") Then
                                    PathFileTx = Path.Combine(FS.ParamFat("PathDaFirmare"), RsAz("NomeFile").ToString.Trim)
                                Else
                                    If RsAz("Firmato") Then
                                        PathFileTx = Path.Combine(FS.ParamFat("PathFirmate"), RsAz("NomeFile").ToString.Trim)
                                    Else
                                        PathFileTx = Path.Combine(FS.ParamFat("PathDaFirmare"), RsAz("NomeFile").ToString.Trim)
                                    End If
                                End If
                                ' Rows whose file is missing are skipped silently. They are
                                ' neither sent nor counted toward RequestLen, and they stay in the
                                ' queue for the next run.
                                If File.Exists(PathFileTx) Then
                                    RetryWs = True
                                    Dim NewFT As New FatSdi.FatturaTxV10_Type
                                    NewFT.FatturaIdCli = RsAz("FatturaId")
                                    NewFT.TpAmbiente = RsAz("TpAmbiente")
                                    NewFT.YFat = RsAz("YFat").ToString.Trim
                                    NewFT.DFat = RsAz("DFat")
                                    NewFT.NomeFile = Path.GetFileName(PathFileTx)
                                    ' The whole file is loaded into memory and sent as bytes
                                    ' inside the request.
                                    NewFT.StreamFile = File.ReadAllBytes(PathFileTx)
                                    '
                                    Indice += 1
                                    ReDim Preserve mFatt(Indice)
                                    mFatt(Indice) = NewFT
                                    '
                                    RequestLen += RsAz("FileLen")
                                    ' The cap is checked after the file is already added, so a
                                    ' batch can go over MaxRequestLen by its last file. With a
                                    ' limit of 1000 and FileLen values of 400, 500 and 300, the
                                    ' totals are 400, 900 and 1200, and all three files go in one
                                    ' request. The limit uses the FileLen column, not the size of
                                    ' the bytes read, and Exit While leaves only the reader loop.
                                    If RequestLen > FS.ParamFat("MaxRequestLen") Then
                                        Exit While
                                    End If
                                End If
                            End While
                            RsAz.Close()
                        End Using
                    End Using
                    ' Resets the running size so the next pass starts its batch count from zero.
                    RequestLen = 0
                    If Indice = -1 Then
                        Exit While
                    End If
                    ' FS_out is created beforehand so the Catch can store the exception message on
                    ' it and the code below can handle both failure kinds the same way.
                    Dim FS_out As New FatSdi.FatturaTxOutV10_Type
                    Try
                        ' Sends the whole batch in one call, identified by country code plus
                        ' transmitter code and by the company VAT number.
                        FS_out = FatSdiWeb.PutFattureTxV10(PaeseCodTrasmittente, m_Azienda.PartitaIva, mFatt)
                    Catch ex As Exception
                        FS_out.MsgErrore = ex.Message
                    End Try
                    ' A failure, whether an error message from the service or an exception in the
                    ' call, marks every invoice in the batch. Each one gets a Trasmissione log
                    ' entry and a WriteTx that writes 1 where the success branch writes 0, with -1
                    ' and empty strings in the other positions.
                    If Not String.IsNullOrEmpty(FS_out.MsgErrore) Then
                        For Indice = 0 To mFatt.Length - 1
                            FS.WriteLog("T", mFatt(Indice).FatturaIdCli, GoPlusServiceFatSdi.eFatSdiCodErrore.Trasmissione, "Errore nella trasmissione del file " & mFatt(Indice).NomeFile & " al SdI - Errore: " & FS_out.MsgErrore)
                            FS.WriteTx(mFatt(Indice).FatturaIdCli, -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 1, -1, -1, -1)
                        Next
                    Else
                        ' Results are paired with the sent invoices by position, so FattureTx(i)
                        ' must describe mFatt(i). The service's FatturaId and file name are stored
                        ' with the state Trasmessa.
                        For Indice = 0 To FS_out.FattureTx.Length - 1
                            FS.WriteTx(mFatt(Indice).FatturaIdCli, FS_out.FattureTx(Indice).FatturaId, -1, "", "", eFatSdiStatoTx.Trasmessa, "", "", FS_out.FattureTx(Indice).NomeFile, -1, -1, -1, -1, "", -1, -1, "", "", -1, 0, -1, -1, -1)
                            ' 
                            CopiaFatturaTrasmessa(FS, mFatt(Indice).FatturaIdCli, eFatSdiStatoTx.Trasmessa)
                            '
                            FS.WriteLog("T", mFatt(Indice).FatturaIdCli, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, "Il file " & mFatt(Indice).NomeFile & " e' stato trasmesso al SdI")
                        Next
                    End If
                End While
            Catch ex As Exception
                ' Any exception, including a file or database error during a later pass, ends the
                ' whole send loop. It is only reported through WriteError.
                WriteError("FatSdi-PutFattureTxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends each queued PEC invoice as its own mail. Unlike the web-service path it does not check
    ''' ConnettoreTx, but it needs the PEC SMTP user and both the production and test recipient
    ''' addresses.
    ''' </summary>
    Public Sub PutFattureTxPEC()
        Dim ErrMsg As String = ""
        Dim FS As New GoFatSdi(m_Azienda, ErrMsg, False)
        If String.IsNullOrEmpty(ErrMsg) Then
            Try

                If String.IsNullOrEmpty(FS.ParamFat("SmtpUserPec")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("MailToProdPec")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("MailToTestPec")) Then Return

                If String.IsNullOrEmpty(FS.ParamFat("PathTx")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("PathDaFirmare")) Then Return
                If String.IsNullOrEmpty(FS.ParamFat("PathFirmate")) Then Return
                '
                If Not Directory.Exists(FS.ParamFat("PathTx")) Then Directory.CreateDirectory(FS.ParamFat("PathTx"))
                If Not Directory.Exists(FS.ParamFat("PathDaFirmare")) Then Directory.CreateDirectory(FS.ParamFat("PathDaFirmare"))
                If Not Directory.Exists(FS.ParamFat("PathFirmate")) Then Directory.CreateDirectory(FS.ParamFat("PathFirmate"))
                '
                PrepararaFattureDaTrasmettere()
                ' Uses the DaTrasmetterePEC queue key, kept separate from the web-service queue so
                ' each invoice goes through only one channel.
                If Not FS.ExistsTx(GoPlusServiceFatSdi.eFatSdiKeyTx.DaTrasmetterePEC) Then Return
                '
                Using ConnAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    ConnAz.Open()
                    Using CmdAz As New SqlCommand("sp_FattureTx_Key", ConnAz)
                        CmdAz.CommandType = CommandType.StoredProcedure
                        With CmdAz
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyTx.DaTrasmetterePEC
                        End With
                        ' The reader stays open while each row is mailed and recorded.
                        ' CopiaFatturaTrasmessa opens its own connection for the zipped case, so
                        ' it does not use this one.
                        Dim RsAz As SqlDataReader = CmdAz.ExecuteReader
                        Dim PathFileTx As String = ""
                        While RsAz.Read
                            ' File location follows the same rule as the web-service path: zipped
                            ' or unsigned files come from PathDaFirmare and signed files from
                            ' PathFirmate.
                            If RsAz("Zippato") Then
                                PathFileTx = Path.Combine(FS.ParamFat("PathDaFirmare"), RsAz("NomeFile").ToString.Trim)
                            Else
                                If RsAz("Firmato") Then
                                    PathFileTx = Path.Combine(FS.ParamFat("PathFirmate"), RsAz("NomeFile").ToString.Trim)
                                Else
                                    PathFileTx = Path.Combine(FS.ParamFat("PathDaFirmare"), RsAz("NomeFile").ToString.Trim)
                                End If
                            End If
                            Dim MailTo As String = ""
                            ' The subject joins the AnnoFat, JSeqFat and YFat values with slashes.
                            ' The same text is also used as the mail body.
                            Dim Subject As String = "Invio fattura " & RsAz("AnnoFat").ToString & "/" & RsAz("JSeqFat").ToString & "/" & RsAz("YFat").ToString
                            ' Only the value "P" selects the production address. Every other
                            ' TpAmbiente value sends to the test address.
                            If RsAz("TpAmbiente") = "P" Then
                                MailTo = FS.ParamFat("MailToProdPec")
                            Else
                                MailTo = FS.ParamFat("MailToTestPec")
                            End If
                            Dim ErrMail As Short = 0
                            ' The existence of the file at PathFileTx is not checked here, so a
                            ' missing attachment surfaces only as a MailSendExt error code.
                            ErrMail = GoPlusServiceModule.MailSendExt(m_Azienda, FS.ParamFat("SmtpUserPec"), "", MailTo, "", "", Subject, Subject, PathFileTx, "", GoPlusServiceModule.eLogLevel.Nessuno)
                            ' Only the Successo code counts as sent. Any other code is logged with
                            ' its number and written with 1 in the WriteTx position where success
                            ' writes 0.
                            If ErrMail = GoPlusServiceModule.eErrorMail.Successo Then
                                FS.WriteTx(RsAz("FatturaId"), -1, -1, "", "", eFatSdiStatoTx.InviatoPec, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 0, -1, -1, -1)
                                ' 
                                CopiaFatturaTrasmessa(FS, RsAz("FatturaId"), eFatSdiStatoTx.InviatoPec)
                                '
                                FS.WriteLog("T", RsAz("FatturaId"), GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, "Il file " & Path.GetFileName(PathFileTx) & " e' stato inviato tramite PEC " & MailTo & " al SdI")
                            Else
                                FS.WriteLog("T", RsAz("FatturaId"), GoPlusServiceFatSdi.eFatSdiCodErrore.Trasmissione, "Errore nell'invio del file " & Path.GetFileName(PathFileTx) & " tramite PEC " & MailTo & " al SdI - Errore " & ErrMail.ToString)
                                FS.WriteTx(RsAz("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 1, -1, -1, -1)
                            End If
                        End While
                        RsAz.Close()
                    End Using
                End Using
            Catch ex As Exception
                WriteError("FatSdi-PutFattureTxPEC (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the files of a transmitted invoice from the working folders into the archive folder
    ''' that GetPathTxRx builds from the invoice's DFat. For a zipped invoice it also moves the
    ''' files of every row linked to it and sets their state to Stato.
    ''' </summary>
    Private Sub CopiaFatturaTrasmessa(ByRef FS As GoFatSdi, ByVal FatturaId As Integer, ByVal Stato As Short)
        Try
            Dim DatiTxDb As Generic.Dictionary(Of String, Object) = FS.ReadTx(FatturaId, 0, "")
            ' An empty dictionary from ReadTx means there is no transmission record, so nothing is
            ' moved.
            If DatiTxDb.Count = 0 Then Return
            Dim PathTxRx As String = FS.GetPathTxRx(True, DatiTxDb("DFat"))
            Dim NomeFlusso As String = DatiTxDb("NomeFlusso").ToString.Trim
            Dim SourcePathFileTx_Xml As String = Path.Combine(FS.ParamFat("PathDaFirmare"), NomeFlusso & ".xml")
            ' The same flow name is tried in three forms: plain XML and zip in PathDaFirmare, and
            ' signed .xml.p7m in PathFirmate. Whichever forms exist are moved.
            Dim SourcePathFileTx_Xmlp7m As String = Path.Combine(FS.ParamFat("PathFirmate"), NomeFlusso & ".xml.p7m")
            Dim SourcePathFileTx_zip As String = Path.Combine(FS.ParamFat("PathDaFirmare"), NomeFlusso & ".zip")
            Dim DestPathFileTx_Xml As String = Path.Combine(PathTxRx, NomeFlusso & ".xml")
            Dim DestPathFileTx_Xmlp7m As String = Path.Combine(PathTxRx, NomeFlusso & ".xml.p7m")
            Dim DestPathFileTx_zip As String = Path.Combine(PathTxRx, NomeFlusso & ".zip")
            ' Old copies in the archive are deleted first because File.Copy without the overwrite
            ' flag throws if the destination already exists.
            If File.Exists(DestPathFileTx_Xml) Then File.Delete(DestPathFileTx_Xml)
            If File.Exists(DestPathFileTx_Xmlp7m) Then File.Delete(DestPathFileTx_Xmlp7m)
            If File.Exists(DestPathFileTx_zip) Then File.Delete(DestPathFileTx_zip)
            If File.Exists(SourcePathFileTx_Xml) Then File.Copy(SourcePathFileTx_Xml, DestPathFileTx_Xml)
            If File.Exists(SourcePathFileTx_Xmlp7m) Then File.Copy(SourcePathFileTx_Xmlp7m, DestPathFileTx_Xmlp7m)
            If File.Exists(SourcePathFileTx_zip) Then File.Copy(SourcePathFileTx_zip, DestPathFileTx_zip)
            ' Sources are deleted only after all three copies have been attempted. If a copy
            ' throws, the Catch is reached before any source is removed.
            If File.Exists(SourcePathFileTx_Xml) Then File.Delete(SourcePathFileTx_Xml)
            If File.Exists(SourcePathFileTx_Xmlp7m) Then File.Delete(SourcePathFileTx_Xmlp7m)
            If File.Exists(SourcePathFileTx_zip) Then File.Delete(SourcePathFileTx_zip)
            '
            If DatiTxDb("Zippato") Then
                Using ConnAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    ConnAz.Open()
                    Using CmdAz As New SqlCommand("sp_FattureTx_KeyZip", ConnAz)
                        CmdAz.CommandType = CommandType.StoredProcedure
                        With CmdAz
                            .Parameters.Add("FatturaIdZip", SqlDbType.Int)
                            .Parameters("FatturaIdZip").Direction = ParameterDirection.Input
                            .Parameters("FatturaIdZip").Value = FatturaId
                        End With
                        Dim RsAz As SqlDataReader = CmdAz.ExecuteReader
                        While RsAz.Read
                            NomeFlusso = RsAz("NomeFlusso").ToString.Trim
                            SourcePathFileTx_Xml = Path.Combine(FS.ParamFat("PathDaFirmare"), NomeFlusso & ".xml")
                            SourcePathFileTx_Xmlp7m = Path.Combine(FS.ParamFat("PathFirmate"), NomeFlusso & ".xml.p7m")
                            SourcePathFileTx_zip = Path.Combine(FS.ParamFat("PathDaFirmare"), NomeFlusso & ".zip")
                            DestPathFileTx_Xml = Path.Combine(PathTxRx, NomeFlusso & ".xml")
                            DestPathFileTx_Xmlp7m = Path.Combine(PathTxRx, NomeFlusso & ".xml.p7m")
                            DestPathFileTx_zip = Path.Combine(PathTxRx, NomeFlusso & ".zip")
                            If File.Exists(DestPathFileTx_Xml) Then File.Delete(DestPathFileTx_Xml)
                            If File.Exists(DestPathFileTx_Xmlp7m) Then File.Delete(DestPathFileTx_Xmlp7m)
                            If File.Exists(DestPathFileTx_zip) Then File.Delete(DestPathFileTx_zip)
                            If File.Exists(SourcePathFileTx_Xml) Then File.Copy(SourcePathFileTx_Xml, DestPathFileTx_Xml)
                            If File.Exists(SourcePathFileTx_Xmlp7m) Then File.Copy(SourcePathFileTx_Xmlp7m, DestPathFileTx_Xmlp7m)
                            If File.Exists(SourcePathFileTx_zip) Then File.Copy(SourcePathFileTx_zip, DestPathFileTx_zip)
                            If File.Exists(SourcePathFileTx_Xml) Then File.Delete(SourcePathFileTx_Xml)
                            If File.Exists(SourcePathFileTx_Xmlp7m) Then File.Delete(SourcePathFileTx_Xmlp7m)
                            If File.Exists(SourcePathFileTx_zip) Then File.Delete(SourcePathFileTx_zip)
                            '
                            FS.WriteTx(RsAz("FatturaId"), -1, -1, "", "", Stato, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 0, -1, -1, -1)
                        End While
                        RsAz.Close()
                    End Using
                End Using
            End If
        Catch ex As Exception
            WriteError("FatSdi-CopiaFatturaTrasmessa (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies an archived invoice's .xml and .xml.p7m from the archive folder into the program
    ''' backup folder. It also copies them into the PathBackup folder when that parameter is set,
    ''' and sends the plain XML to the export folder.
    ''' </summary>
    Private Sub BackupExportFatturaTx(ByRef FS As GoFatSdi, ByVal FatturaId As Integer, ByVal NotificaScarto As Boolean)
        Try
            Dim DatiTxDb As Generic.Dictionary(Of String, Object) = FS.ReadTx(FatturaId, 0, "")
            ' Without a transmission record there is no DFat or NomeFlusso to build paths from, so
            ' the method returns without copying.
            If DatiTxDb.Count = 0 Then Return
            '
            Dim SourcePathFileTx As String = Path.Combine(FS.GetPathTxRx(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml")
            Dim SourcePathFileTx_p7m As String = Path.Combine(FS.GetPathTxRx(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml" & ".p7m")
            Dim DestPathFileTx As String = Path.Combine(FS.GetPathTxRxBackupPrg(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml")
            Dim DestPathFileTx_p7m As String = Path.Combine(FS.GetPathTxRxBackupPrg(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml" & ".p7m")
            ' Both file forms are always passed to the copy helper, whether or not that invoice
            ' was signed.
            BackupExportFatturaCopiaFile(SourcePathFileTx, DestPathFileTx)
            BackupExportFatturaCopiaFile(SourcePathFileTx_p7m, DestPathFileTx_p7m)
            If Not String.IsNullOrEmpty(FS.ParamFat("PathBackup")) Then
                DestPathFileTx = Path.Combine(FS.GetPathTxRxBackup(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml")
                DestPathFileTx_p7m = Path.Combine(FS.GetPathTxRxBackup(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml" & ".p7m")
                BackupExportFatturaCopiaFile(SourcePathFileTx, DestPathFileTx)
                BackupExportFatturaCopiaFile(SourcePathFileTx_p7m, DestPathFileTx_p7m)
            End If
            ' Only the unsigned .xml is exported. The export is skipped when NotificaScarto is
            ' True or PathExportTx is empty, and since And does not short-circuit, both conditions
            ' are always evaluated.
            If Not String.IsNullOrEmpty(FS.ParamFat("PathExportTx")) And Not NotificaScarto Then
                DestPathFileTx = Path.Combine(FS.GetPathTxRxExport(True, DatiTxDb("DFat")), DatiTxDb("NomeFlusso") & ".xml")
                BackupExportFatturaCopiaFile(SourcePathFileTx, DestPathFileTx)
            End If
        Catch ex As Exception
            WriteError("FatSdi-BackupExportFatturaTx (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a single named message file for the invoice from the archive folder into the program
    ''' backup folder, and also into the PathBackup folder when it is set. The invoice's DFat
    ''' chooses the dated subfolders and NomeFileCli is used unchanged as the file name.
    ''' </summary>
    Private Sub BackupExportFatturaTxMsg(ByRef FS As GoFatSdi, ByVal FatturaId As Integer, ByVal NomeFileCli As String)
        Try
            Dim DatiTxDb As Generic.Dictionary(Of String, Object) = FS.ReadTx(FatturaId, 0, "")
            If DatiTxDb.Count = 0 Then Return
            '
            Dim SourcePathFileTx As String = Path.Combine(FS.GetPathTxRx(True, DatiTxDb("DFat")), NomeFileCli)
            Dim DestPathFileTx As String = Path.Combine(FS.GetPathTxRxBackupPrg(True, DatiTxDb("DFat")), NomeFileCli)
            BackupExportFatturaCopiaFile(SourcePathFileTx, DestPathFileTx)
            If Not String.IsNullOrEmpty(FS.ParamFat("PathBackup")) Then
                DestPathFileTx = Path.Combine(FS.GetPathTxRxBackup(True, DatiTxDb("DFat")), NomeFileCli)
                BackupExportFatturaCopiaFile(SourcePathFileTx, DestPathFileTx)
            End If
        Catch ex As Exception
            WriteError("FatSdi-BackupExportFatturaTxMsg (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

End Class
