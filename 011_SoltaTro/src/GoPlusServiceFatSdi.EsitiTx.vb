' Downloads from a web service the outcomes of invoices this company has transmitted, records each
' outcome in the database through a stored procedure, and then acknowledges all downloaded
' outcomes back to the service. It also holds a helper that copies a received invoice's files to a
' backup folder and, when configured, to a second backup folder and an export folder. Settings and
' paths come from a GoFatSdi instance, which also writes the process log. Failures are written to
' the log and the method exits; they are never rethrown.
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class GoPlusServiceFatSdi
    ''' <summary>
    ''' Copies the XML, the signed .p7m variant and the metadata file of a received invoice. The
    ''' program backup always gets all three files. The second backup gets all three only when
    ''' PathBackup is set. The export folder gets only the XML, and only when PathExportRx is set.
    ''' </summary>
    Private Sub BackupExportFatturaRx(ByRef FS As GoFatSdi, ByVal FatturaId As Integer)
        Dim RxDb As Dictionary(Of String, Object)

        Try
            RxDb = FS.ReadRx(FatturaId, 0)
            ' An empty dictionary means no received record exists for this id, so there is nothing
            ' to copy.
            If RxDb.Count = 0 Then Exit Sub

            ' Source and backup folders are chosen by the invoice date DFat. Each copy skips a
            ' missing source, so an invoice without a .p7m still gets its other files copied.
            Dim NomeFileOri As String = IO.Path.Combine(FS.GetPathTxRx(False, RxDb("DFat")), RxDb("NomeFileXml"))
            Dim NomeFileOriP7m As String = IO.Path.Combine(FS.GetPathTxRx(False, RxDb("DFat")), RxDb("NomeFileXml") & ".p7m")
            Dim NomeFileOriMeta As String = IO.Path.Combine(FS.GetPathTxRx(False, RxDb("DFat")), RxDb("NomeFileMetadati"))
            'Backup Programma
            Dim NomeFileDes As String = IO.Path.Combine(FS.GetPathTxRxBackupPrg(False, RxDb("DFat")), RxDb("NomeFileXml"))
            Dim NomeFileDesP7m As String = IO.Path.Combine(FS.GetPathTxRxBackupPrg(False, RxDb("DFat")), RxDb("NomeFileXml") & ".p7m")
            Dim NomeFileDesMeta As String = IO.Path.Combine(FS.GetPathTxRxBackupPrg(False, RxDb("DFat")), RxDb("NomeFileMetadati"))
            BackupExportFatturaCopiaFile(NomeFileOri, NomeFileDes)
            BackupExportFatturaCopiaFile(NomeFileOriP7m, NomeFileDesP7m)
            BackupExportFatturaCopiaFile(NomeFileOriMeta, NomeFileDesMeta)
            'Backup Coordinamento
            If Not String.IsNullOrEmpty(FS.ParamFat("PathBackup")) Then
                NomeFileDes = IO.Path.Combine(FS.GetPathTxRxBackup(False, RxDb("DFat")), RxDb("NomeFileXml"))
                NomeFileDesP7m = IO.Path.Combine(FS.GetPathTxRxBackup(False, RxDb("DFat")), RxDb("NomeFileXml") & ".p7m")
                NomeFileDesMeta = IO.Path.Combine(FS.GetPathTxRxBackup(False, RxDb("DFat")), RxDb("NomeFileMetadati"))
                BackupExportFatturaCopiaFile(NomeFileOri, NomeFileDes)
                BackupExportFatturaCopiaFile(NomeFileOriP7m, NomeFileDesP7m)
                BackupExportFatturaCopiaFile(NomeFileOriMeta, NomeFileDesMeta)
            End If

            'Export
            If Not String.IsNullOrEmpty(FS.ParamFat("PathExportRx")) Then
                ' The export folder is chosen by the receipt date DRicezione instead of DFat.
                NomeFileDes = IO.Path.Combine(FS.GetPathTxRxExport(False, RxDb("DRicezione")), RxDb("NomeFileXml"))
                BackupExportFatturaCopiaFile(NomeFileOri, NomeFileDes)
            End If

        Catch ex As Exception
            ' Any failure while reading the record or building paths is only logged, and the
            ' caller carries on.
            WriteError("FatSdi-BackupExportFatturaRx (" & m_Azienda.NomeDb & ")" & " - Errore " & ex.Message)
        End Try
    End Sub
    Private Sub BackupExportFatturaCopiaFile(ByVal NomeFileOri As String, ByVal NomeFileDes As String)
        Try
            ' A missing source is ignored silently, so optional files need no check by the caller.
            If IO.File.Exists(NomeFileOri) = False Then Exit Sub
            ' The existing target is deleted first because File.Copy without the overwrite flag
            ' would fail when the destination exists.
            If IO.File.Exists(NomeFileDes) = True Then IO.File.Delete(NomeFileDes)
            IO.File.Copy(NomeFileOri, NomeFileDes)
        Catch ex As Exception
            ' Each file has its own try block, so one failed copy does not stop the copies that
            ' follow.
            WriteError("FatSdi-BackupExportFatturaCopiaFile (" & m_Azienda.NomeDb & ")" & " - Errore " & ex.Message)
        End Try
    End Sub
    Public Sub GetEsitiTxV10()
        Dim MsgErrore As String = ""


        ' If MsgErrore is not empty after this call, the helper could not be set up and the method
        ' exits without logging.
        Dim FS As New GoFatSdi(m_Azienda, MsgErrore, False)

        If Not String.IsNullOrEmpty(MsgErrore) Then Exit Sub
        Try
            ' Work proceeds only for the "W" connector, with a transmitter code and a sync URL
            ' set, and only when some transmitted invoice is still waiting for outcomes.
            If FS.ParamFat("ConnettoreTx") <> "W" Then Exit Sub
            If String.IsNullOrEmpty(FS.ParamFat("CodTrasmittente")) Then Exit Sub
            If String.IsNullOrEmpty(FS.ParamFat("UrlSync")) Then Exit Sub
            If FS.ExistsTx(eFatSdiKeyTx.DaRicevereEsiti) = False Then Exit Sub
            If FS.ParamFat("TpLog") = "D" Then FS.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Controllo presenza esiti fatture trasmesse")

            ' The transmitter identity is the country code joined directly to the transmitter
            ' code, with no separator.
            Dim IdentificativoTrasmittente As String = FS.ParamFat("PaeseTrasmittente") & FS.ParamFat("CodTrasmittente")

            Dim wsFS As New FatSdi.FatSdiWeb
            ImpostaWs(wsFS, FS.ParamFat("UrlSync"))

            Dim EsitoTxGet As New FatSdi.EsitoTxOutV10_Type
            Try
                ' A thrown exception is stored in MsgErrore, so call failures and errors returned
                ' by the service both take the same logged exit.
                EsitoTxGet = wsFS.GetEsitiTxV10(IdentificativoTrasmittente, m_Azienda.PartitaIva)
            Catch ex As Exception
                EsitoTxGet.MsgErrore = ex.Message
            End Try
            If Not String.IsNullOrEmpty(EsitoTxGet.MsgErrore) Then
                FS.WriteLog("T", 0, eFatSdiCodErrore.Trasmissione, "Errore nella ricezione degli esiti delle fatture trasmesse" & " - Errore: " & EsitoTxGet.MsgErrore)
                Exit Sub
            End If
            ' A missing or empty list is treated as "nothing to process" and is not logged.
            If EsitoTxGet.EsitiTx Is Nothing Then Exit Sub
            If EsitoTxGet.EsitiTx.Length = 0 Then Exit Sub
            If FS.ParamFat("TpLog") = "D" Then FS.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Elaborazione esiti fatture trasmesse" & " - Elementi: " & EsitoTxGet.EsitiTx.Length.ToString)

            'riceviamo tutte le fatture trasmesse dalle quali è stato rilevato l'esito di avvenuta ricezione
            Dim StatoTx As Short = eFatSdiStatoTx.CodiceNonValido
            Dim TxDb As Dictionary(Of String, Object) = Nothing
            ' CommitEsitoTx collects the ids to acknowledge. x is the index of its last filled
            ' slot, so it stays -1 while the list is empty.
            Dim CommitEsitoTx() As FatSdi.CommitEsitoTxV10_Type = Nothing
            Dim x As Short = -1

            For i As Short = 0 To EsitoTxGet.EsitiTx.Length - 1
                'recupero i dati fattura dal db

                TxDb = FS.ReadTx(0, EsitoTxGet.EsitiTx(i).FatturaId, "")
                ' An outcome whose invoice is not in the database is only logged. It is still
                ' added to the acknowledgement list below, so the service stops sending it.
                If TxDb.Count = 0 Then
                    FS.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "L'esito della fattura trasmessa non è stato trovato" & " - ID: " & EsitoTxGet.EsitiTx(i).FatturaId.ToString)
                Else
                    'Se lo stato passa ad Errore ma la fattura risulta consegna ai sitemi del destinatario non modifichiamo 
                    'lo stato della fattura (nella versione precedente viene modificato e nemmeno viene più informato da agenzia delle entrate, lo scarto viene fatto invece anche se consegnata)
                    'apposito per ag. entrate
                    If TxDb("Stato") > eFatSdiStatoTx.TrasmessaAE Then
                        ' A state already beyond TrasmessaAE is written back unchanged. The
                        ' invoice then keeps its later state even when this outcome carries an
                        ' error.
                        StatoTx = TxDb("Stato")
                    Else
                        ' At or below TrasmessaAE, the state becomes ErroreInvio.
                        StatoTx = eFatSdiStatoTx.ErroreInvio

                    End If

                    ' Each outcome uses its own connection, so the rows already written stay
                    ' written if a later outcome fails.
                    Using cn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                        cn.Open()

                        Using cmd As New SqlCommand("sp_FattureTx_Esito", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = m_Azienda.CommandTimeout
                            With cmd
                                .Parameters.Add("FatturaId", SqlDbType.Int)
                                .Parameters("FatturaId").Direction = ParameterDirection.Input
                                .Parameters("FatturaId").Value = TxDb("FatturaId")

                                ' The SdI identifier is limited to 12 characters and the error
                                ' code to 4, matching the stored procedure's parameter sizes.
                                .Parameters.Add("IdentificativoSdI", SqlDbType.VarChar, 12)
                                .Parameters("IdentificativoSdI").Direction = ParameterDirection.Input
                                .Parameters("IdentificativoSdI").Value = EsitoTxGet.EsitiTx(i).IdentificativoSdI

                                .Parameters.Add("DRicezione", SqlDbType.Int)
                                .Parameters("DRicezione").Direction = ParameterDirection.Input
                                .Parameters("DRicezione").Value = EsitoTxGet.EsitiTx(i).DRicezione

                                .Parameters.Add("TRicezione", SqlDbType.Int)
                                .Parameters("TRicezione").Direction = ParameterDirection.Input
                                .Parameters("TRicezione").Value = EsitoTxGet.EsitiTx(i).TRicezione

                                .Parameters.Add("Errore", SqlDbType.VarChar, 4)
                                .Parameters("Errore").Direction = ParameterDirection.Input
                                .Parameters("Errore").Value = EsitoTxGet.EsitiTx(i).Errore

                                .Parameters.Add("Stato", SqlDbType.SmallInt)
                                .Parameters("Stato").Direction = ParameterDirection.Input
                                .Parameters("Stato").Value = StatoTx

                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using


                    'L'esito della fattura è stato ricevuto dal SdI
                    FS.WriteLog("T", TxDb("FatturaId"), eFatSdiCodErrore.Messaggio, "L'esito della fattura è stato ricevuto dal SdI")
                End If

                ' Only the invoice id is sent back in the acknowledgement.
                Dim t As New FatSdi.CommitEsitoTxV10_Type
                t.FatturaId = EsitoTxGet.EsitiTx(i).FatturaId
                x += 1
                ' The array grows by one slot per outcome. For example, three outcomes end with x
                ' = 2 and an array of length 3.
                ReDim Preserve CommitEsitoTx(x)
                CommitEsitoTx(x) = t
            Next

            'Commit al sistema Sdi
            If x = -1 Then Exit Sub
            ' The acknowledgement is sent once, for the whole batch, after every outcome has been
            ' processed.
            Dim EsitoTxCommit As New FatSdi.CommitEsitoTxOutV10_Type
            Try
                ' Both an exception and an error reported in the returned MsgErrore count as a
                ' failed commit.
                EsitoTxCommit = wsFS.CommitEsitiTxV10(IdentificativoTrasmittente, m_Azienda.PartitaIva, CommitEsitoTx)
            Catch ex As Exception
                EsitoTxCommit.MsgErrore = ex.Message
            End Try
            If Not String.IsNullOrEmpty(EsitoTxCommit.MsgErrore) Then
                ' A failed commit is logged as a commit error. The database updates made above are
                ' kept.
                FS.WriteLog("T", 0, eFatSdiCodErrore.Commit, "Errore nel commit degli esiti delle fatture trasmesse" & " - Errore: " & EsitoTxCommit.MsgErrore)
                Exit Sub
            End If
            'commit eseguito correttamente
            FS.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Commit degli esiti delle fatture trasmesse eseguito correttamente")
        Catch ex As Exception
            ' Unexpected failures, including database errors, are written to the general error log
            ' with the company database name.
            WriteError("FatSdi-GetEsitiTxV10 (" & m_Azienda.NomeDb & ")" & " - Errore " & ex.Message)
        End Try
    End Sub

End Class
