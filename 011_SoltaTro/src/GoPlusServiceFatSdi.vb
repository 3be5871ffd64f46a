' Runs the electronic-invoice exchange for one company. Two entry points run fixed sequences of
' steps: one for outgoing invoices, one for incoming results and mail notifications. Each step
' builds its own GoFatSdi from the company and does nothing when that construction reports an
' error. Outgoing PDFs are handled in two phases that share state through the database:
' GeneraFatturePdfTx launches an external print program for each queued invoice and records the
' launch, and ConvalidaFatturePdfTx, on the same or a later run, checks whether the PDF appeared,
' retries or gives up, and may embed it in the invoice XML. Each step catches its own exceptions
' and reports them through WriteError with the database name.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.IO.Compression

Partial Public Class GoPlusServiceFatSdi

    ''' <summary>
    ''' Company context: supplies connection strings, database name, tax identifiers and program
    ''' directory, and is passed to every GoFatSdi built below.
    ''' </summary>
    Private m_Azienda As GoAzienda
    Private m_DirProgrammi As String
    Private m_Debug As Boolean
    Private m_MeEventLog As Object

    ''' <summary>
    ''' Only stores its arguments; no work starts until one of the Sync or Debug methods is called.
    ''' </summary>
    Public Sub New(ByRef mAzienda As GoAzienda, mDirProgrammi As String, mDebug As Boolean, ByRef mMeEventLog As Object)
        m_Azienda = mAzienda
        m_DirProgrammi = mDirProgrammi
        m_Debug = mDebug
        m_MeEventLog = mMeEventLog
    End Sub

    ''' <summary>
    ''' The order matters: directories are created first so the later steps can write files. PDF
    ''' generation runs before validation, so a PDF launched in this run can be validated in the
    ''' same pass if the print program has already finished. Signing, sending, fetching outcomes and
    ''' imports then follow in the listed sequence.
    ''' </summary>
    Public Sub FatSdiTxSync()
        CreaPercorsiFatture()
        GeneraFatturePdfTx()
        ConvalidaFatturePdfTx()
        FirmaFattureManuale()
        FirmaFattureAutomatica()
        PutFattureTxV10()
        GetEsitiTxV10()
        ImportFattureTx()
        ImportFattureRx()
    End Sub

    ''' <summary>
    ''' Fetches and replies come first, and every mail step runs after them in a fixed order. Each
    ''' call is independent, so a step that exits early or logs an error does not stop the ones
    ''' after it.
    ''' </summary>
    Public Sub FatSdiRxSync()
        GetEsitiTxV10()
        GetMessaggiTxV10()
        GetFattureRxV10(m_Azienda.PartitaIva)
        ' A second fetch is made only when the fiscal code differs from the VAT number (ignoring
        ' case), is 11 characters long and is numeric. For example, a 16-character alphanumeric
        ' fiscal code skips it, while an 11-digit code different from the VAT number triggers it.
        ' With VB's And, all three conditions are evaluated every time.
        If String.Compare(m_Azienda.PartitaIva, m_Azienda.CodFiscale, True) <> 0 And m_Azienda.CodFiscale.Length = 11 And IsNumeric(m_Azienda.CodFiscale) Then
            GetFattureRxV10(m_Azienda.CodFiscale)
        End If
        GetEsitiRxV10()
        PutRisposteRxV10()
        GetNotificheDecTerRxV10()
        '
        MailMessaggiTx()
        ' Attachment mails run right after their matching message mails, first for outgoing and
        ' then for incoming.
        MailMessaggiAllegatoTx()
        MailMessaggiRx()
        MailMessaggiAllegatoRx()
        MailMessaggiRxNdt()
        MailInoltroCliente()
        MailMancataConsegnaCliente()
    End Sub

    ''' <summary>
    ''' Builds an HTML table of the log errors returned by sp_FattureLog_Debug for the previous day
    ''' and mails it only when that query returns rows.
    ''' </summary>
    Public Sub FatSdiDebug()

        '---------------------------------------
        '--- Verifica della parametrizzazione ---
        Dim FatSdiError As String = ""
        ' A non-empty FatSdiError after construction means the company's parameters are not
        ' usable; the method returns without logging anything, and every other step here does the
        ' same.
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then
            Exit Sub
        End If

        Try

            ' The day before now is packed into a yyyymmdd integer. For example, month 3 and day 5
            ' add 300 + 5 = 305 to Year * 10000.
            Dim DataDalPrec As Date = Date.Now.AddDays(-1)
            Dim NumDFaltriErr As Integer = DataDalPrec.Year * 10000
            NumDFaltriErr += DataDalPrec.Month * 100
            NumDFaltriErr += DataDalPrec.Day
            '--- Verifica presenza errori ---
            Dim MailReport As New GoMailReport.GoMailReport
            Dim strTitle As String = "Report errori FatSdi - " + m_Azienda.RagSoc
            MailReport.ConnectionString = m_Azienda.ConnectionString
            MailReport.DataBaseName = m_Azienda.NomeDb
            MailReport.TableWidth = "1200px"
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DLog", "Data", "15%", GoMailReport.GoMailReportColumn.eVarType.VarDate))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TLog", "Ora", "15%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesLog", "Errore", "70%", GoMailReport.GoMailReportColumn.eVarType.VarString))
            MailReport.TableTitleBackColor = "#ff4500"
            MailReport.TableTitleForeColor = "#ffffff"
            MailReport.TableRowBackColor = "#f7f7f7"
            MailReport.TableRowForeColor = "#000000"
            MailReport.Title = strTitle
            ' The number is appended to the procedure name as plain text, so the query runs as
            ' "sp_FattureLog_Debug <yyyymmdd>".
            MailReport.Query = "sp_FattureLog_Debug " + NumDFaltriErr.ToString
            MailReport.ReportHtmlExecuteQuery()
            '***
            If MailReport.QueryHtmlRowsCount <> 0 Then
                ' Sent only when at least one error row exists. The SmtpUserMsg parameter is
                ' passed as the second argument to MailSend.
                GoPlusServiceModule.MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", "debug@mailreport.example", "", "", strTitle, MailReport.HtmlText, "", "", 0)
            End If

        Catch ex As Exception
            ' Any failure while building or sending the report is only logged; no mail is sent.
            WriteError("FatSdi-FatSdiDebug (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Ensures every folder named in the ParamFat settings exists, plus per-company TX and RX
    ''' backup folders. Empty settings are skipped by CreaPercorsoFatture.
    ''' </summary>
    Public Sub CreaPercorsiFatture()

        '---------------------------------------
        '--- Verifica della parametrizzazione ---
        Dim FatSdiError As String = ""
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then
            Exit Sub
        End If

        Try

            CreaPercorsoFatture(FatSdi.ParamFat("PathTx"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathRx"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathImportTx"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathImportTx1"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathImportRx"))

            CreaPercorsoFatture(FatSdi.ParamFat("PathExportTx"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathExportRx"))

            CreaPercorsoFatture(FatSdi.ParamFat("PathDaFirmare"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathFirmate"))
            CreaPercorsoFatture(FatSdi.ParamFat("PathTemp"))

            ' The external backup root is optional; the backup tree under the program directory on
            ' the following lines is always created.
            If Not String.IsNullOrEmpty(FatSdi.ParamFat("PathBackup")) Then
                CreaPercorsoFatture(Path.Combine(FatSdi.ParamFat("PathBackup"), m_Azienda.PartitaIva, "TX"))
                CreaPercorsoFatture(Path.Combine(FatSdi.ParamFat("PathBackup"), m_Azienda.PartitaIva, "RX"))
            End If

            ' Produces <DirProgrammi>\BackupFE\<PartitaIva>\TX, and RX on the next line, creating
            ' every missing level.
            CreaPercorsoFatture(Path.Combine(m_Azienda.DirProgrammi, "BackupFE", m_Azienda.PartitaIva, "TX"))
            CreaPercorsoFatture(Path.Combine(m_Azienda.DirProgrammi, "BackupFE", m_Azienda.PartitaIva, "RX"))

        Catch ex As Exception
            WriteError("FatSdi-CreaPercorsiFatture (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates each missing level of a backslash-separated path, starting below its root. For
    ''' "D:\Fe\Tx" the root is "D:\". The loop builds "D:\" (equal to the root, skipped), then
    ''' "D:\Fe\" and "D:\Fe\Tx\", creating each one that does not exist.
    ''' </summary>
    Public Sub CreaPercorsoFatture(PathFile As String)

        If String.IsNullOrEmpty(PathFile) Then
            Exit Sub
        End If

        '--------------------------------------
        '--- Recupero della radice del file ---
        Dim RadFile As String = Directory.GetDirectoryRoot(PathFile)
        ' A root of at most one character ends the method without creating anything.
        If RadFile.Length <= 1 Then
            Exit Sub
        End If

        '--- Verifica della presenza del carattere backslash
        If RadFile.Substring(RadFile.Length - 1, 1) <> "\" Then
            RadFile = RadFile + "\"
        End If

        Dim Row As String = ""
        ' Segments are trimmed before use, so "D:\Fe \Tx" builds "D:\Fe\Tx\".
        Dim V() As String = PathFile.Split("\"c)
        For j As Int16 = 0 To V.Length - 1

            '***
            Dim strSub As String = V(j).Trim
            ' The backslash is appended before the empty-segment check. For a UNC path
            ' "\\srv\sh\dir", the empty leading segments still build "\" and "\\", which do not
            ' contain the root "\\srv\sh\" and are skipped. "\\srv\sh\" equals the root, so only
            ' "\\srv\sh\dir\" is created.
            Row = Row + strSub + "\"

            If String.IsNullOrEmpty(strSub) Then
                Continue For
            End If

            ' Skips partial prefixes that do not yet include the whole root, such as the drive or
            ' server part alone.
            If Not Row.Contains(RadFile) Then
                Continue For
            End If

            ' The root itself is never created; the comparison ignores case.
            If String.Compare(Row, RadFile, True) = 0 Then
                Continue For
            End If

            '--- Se il percorso del file non esiste lo creo
            If Not Directory.Exists(Row) Then
                ' CreateDirectory also creates any missing parents, but levels are still visited
                ' one by one in order.
                Directory.CreateDirectory(Row)
            End If

        Next

    End Sub

    ''' <summary>
    ''' For each invoice queued as DaGenerarePdf, launches GoPlusPrintApp.exe to print the invoice
    ''' to a PDF named after NomeFlusso. It then records the launch with WriteTx and a log line. It
    ''' does not check here whether the PDF was produced; ConvalidaFatturePdfTx does that.
    ''' </summary>
    Public Sub GeneraFatturePdfTx()

        '---------------------------------------
        '--- Verifica della parametrizzazione ---
        Dim FatSdiError As String = ""
        ' Milliseconds the print program may run for each invoice. Invoices are processed one
        ' after another, so each can hold the loop for up to 60 seconds.
        Dim Timeout As Integer = 60000
        Dim FatSdi As New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then
            Exit Sub
        End If

        Try

            '--- Verificare che tutti i parametri siano stati inizializzati
            If String.IsNullOrEmpty(FatSdi.ParamFat("UtentePdf")) Then
                ' Without a PDF user or printer the step is skipped silently; both settings are
                ' required.
                Exit Sub
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("PrinterPdf")) Then
                Exit Sub
            End If
            '--- Verifica della presenza di fatture da generare
            If Not FatSdi.ExistsTx(eFatSdiKeyTx.DaGenerarePdf) Then
                Exit Sub
            End If

            '--- Verifica della presenza del direttorio
            If Not Directory.Exists(FatSdi.ParamFat("PathTx")) Then
                '--- Creo il direttorio dei plik
                Directory.CreateDirectory(FatSdi.ParamFat("PathTx"))
            End If

            '--- Connessione al database
            Using sqlConn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                ' The reader stays open on this connection for the whole loop; the Using blocks
                ' close it if an exception ends the loop early.
                sqlConn.Open()

                '--- Lettura dei files TX 
                Using sqlCmd As New SqlCommand("sp_FattureTx_Key", sqlConn)
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    With sqlCmd
                        ' Top is sent as False and NumKey selects the queue; ConvalidaFatturePdfTx
                        ' calls the same procedure with PdfGenerato.
                        .Parameters.Add("Top", SqlDbType.Bit)
                        .Parameters("Top").Direction = ParameterDirection.Input
                        .Parameters("Top").Value = False
                        '***
                        .Parameters.Add("NumKey", SqlDbType.SmallInt)
                        .Parameters("NumKey").Direction = ParameterDirection.Input
                        .Parameters("NumKey").Value = eFatSdiKeyTx.DaGenerarePdf
                    End With

                    '--- Lettura dei files TX
                    Dim rs As SqlDataReader = sqlCmd.ExecuteReader
                    ' Each row yields the target PDF path from DFat and NomeFlusso, plus
                    ' FileFrsFatPA from the invoice's sequence.
                    While rs.Read

                        '--- Nome del file pdf
                        Dim NomeFilePdf As String = Path.Combine(FatSdi.GetPathTxRx(True, rs("DFat")), rs("NomeFlusso").ToString.Trim + ".pdf")

                        '--- Controlla se il file e' sotto sharing
                        Dim PdfFileName As String = rs("FileFrsFatPA").ToString.Trim
                        ' A PDF still in use is skipped without any state change, so the row stays
                        ' queued and is tried again on the next run.
                        If FileInUse(NomeFilePdf) Then
                            Continue While
                        End If

                        '--- Chiamo il programma esterno che gestira' la stampa
                        Dim strArg As String = ""
                        ' Comma-separated arguments, in a fixed order that the print program reads
                        ' by position: caller tag, "SBP", debug flag 1 or 0, company code, PDF
                        ' user, target PDF path, printer, FileFrsFatPA, "F", DocId.
                        strArg += "GoPlusService,"
                        strArg += "SBP,"
                        strArg &= IIf(m_Azienda.Debug, "1", "0") & ","
                        strArg += m_Azienda.Azienda + ","
                        strArg &= FatSdi.ParamFat("UtentePdf") & ","
                        strArg += NomeFilePdf + ","
                        strArg &= FatSdi.ParamFat("PrinterPdf") & ","
                        strArg += PdfFileName + ","
                        strArg += "F,"
                        strArg += rs("DocId").ToString

                        Dim myApp As New Process
                        With myApp.StartInfo
                            ' Resolved in the application's own directory, which is also the
                            ' working directory; UseShellExecute False runs it directly without a
                            ' console window.
                            .FileName = "GoPlusPrintApp.exe"
                            .WorkingDirectory = My.Application.Info.DirectoryPath
                            .Arguments = strArg
                            .CreateNoWindow = True
                            .UseShellExecute = False
                        End With
                        myApp.Start()

                        '***
                        myApp.WaitForExit(Timeout)
                        ' If the program has not finished within Timeout it is killed, and Close
                        ' then releases the process handle either way.
                        If Not myApp.HasExited Then
                            myApp.Kill()
                        End If
                        myApp.Close()

                        '***
                        FatSdi.WriteTx(rs("FatturaId"), -1, -1, "", "", 2, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                        FatSdi.WriteLog("T", rs("FatturaId"), eFatSdiCodErrore.Messaggio, "E' stato creato il processo di stampa del file " & rs("NomeFlusso") & ".pdf")

                    End While
                    rs.Close()
                End Using
            End Using

        Catch ex As Exception
            ' An exception stops the remaining rows for this run; rows not yet handled keep their
            ' state and are picked up again later.
            WriteError("FatSdi-GeneraFatturePdfTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Re-prints missing PDFs for outgoing invoices whose DFat lies in the given range, using the
    ''' same print-program call as GeneraFatturePdfTx. It writes no invoice state and no log entry.
    ''' </summary>
    Public Sub RigeneraFatturePdfTx(DFatIni As Integer, DFatFin As Integer)

        '---------------------------------------
        '--- Verifica della parametrizzazione ---
        Dim FatSdiError As String = ""
        Dim Timeout As Integer = 60000
        Dim FatSdi As New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then
            Exit Sub
        End If

        Try

            '--- Verificare che tutti i parametri siano stati inizializzati
            If String.IsNullOrEmpty(FatSdi.ParamFat("UtentePdf")) Then
                Exit Sub
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("PrinterPdf")) Then
                Exit Sub
            End If

            '--- Verifica della presenza del direttorio
            If Not Directory.Exists(FatSdi.ParamFat("PathTx")) Then
                '--- Creo il direttorio dei plik
                Directory.CreateDirectory(FatSdi.ParamFat("PathTx"))
            End If

            '--- Connessione al database
            Using sqlConn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                sqlConn.Open()

                '--- Lettura dei files TX 
                Dim strSql As String = ""
                strSql += "SELECT    FattureTx.DocId, "
                strSql += "          FattureTx.YFat, "
                strSql += "          FattureTx.DFat, "
                strSql += "          FattureTx.NomeFlusso, "
                strSql += "          Sequenze.FileFrsFatPA "
                strSql += "FROM      FattureTx "
                strSql += "INNER     JOIN DocTes "
                strSql += "ON        DocTes.DocId = FattureTx.DocId "
                strSql += "INNER     JOIN Sequenze "
                strSql += "ON        Sequenze.TpSeq = DocTes.TpDoc "
                strSql += "AND       Sequenze.JSeq  = DocTes.JSeqDoc "
                strSql += "INNER     JOIN CliFor "
                strSql += "ON        CliFor.TpConto = FattureTx.TpConto "
                strSql += "AND       CliFor.JConto  = FattureTx.JConto "
                ' BETWEEN is inclusive, and both bounds are inserted as integers. DFatIni 20,
                ' DFatFin 31 selects DFat values 20 through 31.
                strSql += "WHERE     FattureTx.DFat BETWEEN " + DFatIni.ToString + " AND " + DFatFin.ToString + " "
                ' Only customers set to receive the PDF: either the XML attachment type is not
                ' 'N', or a mail address is set with attachment type 'P'.
                strSql += "AND (     CliFor.TpAllegatoXmlPA <> 'N' "
                strSql += "OR (      CliFor.MailToPA <> '' AND CliFor.TpMailAttachPA = 'P')) "
                strSql += "ORDER BY FattureTx.YFat"

                '--- Lettura dei files TX 
                Using sqlCmd As New SqlCommand(strSql, sqlConn)
                    sqlCmd.CommandType = CommandType.Text

                    '--- Lettura dei files TX
                    Dim rs As SqlDataReader = sqlCmd.ExecuteReader
                    While rs.Read

                        '--- Verifica della presenza del file pdf
                        Dim NomeFilePdf As String = Path.Combine(FatSdi.GetPathTxRx(True, rs("DFat")), rs("NomeFlusso").ToString.Trim + ".pdf")
                        ' Unlike GeneraFatturePdfTx, an existing PDF is never printed again; only
                        ' missing files are regenerated.
                        If File.Exists(NomeFilePdf) Then
                            Continue While
                        End If

                        '--- Controlla se il file e' sotto sharing
                        Dim PdfFileName As String = rs("FileFrsFatPA").ToString.Trim
                        If FileInUse(NomeFilePdf) Then
                            Continue While
                        End If

                        '--- Chiamo il programma esterno che gestira' la stampa
                        Dim strArg As String = ""
                        strArg += "GoPlusService,"
                        strArg += "SBP,"
                        strArg &= IIf(m_Azienda.Debug, "1", "0") & ","
                        strArg += m_Azienda.Azienda + ","
                        strArg &= FatSdi.ParamFat("UtentePdf") & ","
                        strArg += NomeFilePdf + ","
                        strArg &= FatSdi.ParamFat("PrinterPdf") & ","
                        strArg += PdfFileName + ","
                        strArg += "F,"
                        strArg += rs("DocId").ToString

                        Dim myApp As New Process
                        With myApp.StartInfo
                            .FileName = "GoPlusPrintApp.exe"
                            .WorkingDirectory = My.Application.Info.DirectoryPath
                            .Arguments = strArg
                            .CreateNoWindow = True
                            .UseShellExecute = False
                        End With
                        myApp.Start()

                        '***
                        myApp.WaitForExit(Timeout)
                        If Not myApp.HasExited Then
                            myApp.Kill()
                        End If
                        ' The process result is not inspected; a print that fails leaves the file
                        ' missing, and it will be tried again by a later call over the same range.
                        myApp.Close()

                    End While
                    rs.Close()
                End Using
            End Using

        Catch ex As Exception
            WriteError("FatSdi-RigeneraFatturePdfTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks each invoice in the PdfGenerato state. A PDF still in use is left for a later run.
    ''' When the PDF is missing, the invoice is retried or its generation is cancelled. When the PDF
    ''' exists, it may first be embedded in the invoice XML awaiting signature, and then the invoice
    ''' is marked validated.
    ''' </summary>
    Public Sub ConvalidaFatturePdfTx()

        '---------------------------------------
        '--- Verifica della parametrizzazione ---
        Dim FatSdiError As String = ""
        Dim FatSdi As New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then
            Exit Sub
        End If

        Try

            '--- Verificare che tutti i parametri siano stati inizializzati
            If String.IsNullOrEmpty(FatSdi.ParamFat("UtentePdf")) Then
                Exit Sub
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("PrinterPdf")) Then
                Exit Sub
            End If
            '--- Verifica della presenza di pdf generati
            If Not FatSdi.ExistsTx(eFatSdiKeyTx.PdfGenerato) Then
                Exit Sub
            End If

            '--- Dichiarazione del numero max di tentativi di accedere alla fattura pdf
            Dim NMaxSch As Int16 = 3

            '--- Connessione al database
            Using sqlConn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                sqlConn.Open()

                '--- Lettura dei files TX 
                Using sqlCmd As New SqlCommand("sp_FattureTx_Key", sqlConn)
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    With sqlCmd
                        .Parameters.Add("Top", SqlDbType.Bit)
                        .Parameters("Top").Direction = ParameterDirection.Input
                        .Parameters("Top").Value = False
                        '***
                        .Parameters.Add("NumKey", SqlDbType.SmallInt)
                        .Parameters("NumKey").Direction = ParameterDirection.Input
                        .Parameters("NumKey").Value = eFatSdiKeyTx.PdfGenerato
                    End With

                    '--- Lettura dei files TX
                    Dim rs As SqlDataReader = sqlCmd.ExecuteReader
                    ' NMaxSch (3) limits the attempts that are tracked through the DEventoNext and
                    ' NEventoNext columns of each row.
                    While rs.Read

                        '--- Verifica della presenza del file pdf
                        Dim NomeFileXml As String = Path.Combine(FatSdi.ParamFat("PathDaFirmare"), rs("NomeFlusso").ToString.Trim + ".xml")
                        ' If the PDF is missing, the give-up branch runs only when DEventoNext is
                        ' non-zero and NEventoNext equals NMaxSch. It writes 0 in the 19th and
                        ' 20th WriteTx positions, resets the state with StatoTx and logs a Pdf
                        ' error. Otherwise it logs a retry and writes 1 in the sixth and 20th
                        ' positions; for example, NEventoNext 2 takes the retry branch. If the PDF
                        ' exists, the invoice always ends with 0 in the 20th position followed by
                        ' StatoTx.
                        Dim NomeFilePdf As String = Path.Combine(FatSdi.GetPathTxRx(True, rs("DFat")), rs("NomeFlusso").ToString.Trim + ".pdf")
                        '--- Verifica se il file e' sotto sharing
                        If FileInUse(NomeFilePdf) Then
                            Continue While
                        End If
                        '--- Verifica se il file e' stato gia' creato
                        If Not File.Exists(NomeFilePdf) Then
                            '--- Verifichiamo se si e' al terzo tentativo
                            If rs("DEventoNext") <> 0 And rs("NEventoNext") = NMaxSch Then
                                '--- Reset del puntatore al 3 tentativo
                                FatSdi.WriteTx(rs("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", 0, 0, -1, -1, -1)
                                '--- Dichiarazione dello stato della fattura a "generare pdf"
                                FatSdi.StatoTx(rs("FatturaId"))
                                '***
                                FatSdi.WriteLog("T", rs("FatturaId"), eFatSdiCodErrore.Pdf, "Il file " & rs("NomeFlusso") & ".pdf non e' stato creato - generazione annullata")
                            Else
                                '*** Messaggio
                                FatSdi.WriteLog("T", rs("FatturaId"), eFatSdiCodErrore.Messaggio, "Il file " & rs("NomeFlusso") & ".pdf non e' stato ancora creato - e' stato schedulato un altro tentativo")
                                '--- Rischedula 
                                FatSdi.WriteTx(rs("FatturaId"), -1, -1, "", "", 1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 1, -1, -1, -1)
                            End If
                        Else
                            '--- Verifica l'allegato se previsto
                            If rs("TpAllegatoXmlPA").ToString <> "N" And File.Exists(NomeFileXml) Then
                                '--- Verifica se si e' in presenza di limite di MB raggiunto
                                Dim FxmlInfo As New IO.FileInfo(NomeFileXml)
                                ' The limit applies to the raw file sizes, for example 300,000
                                ' bytes of XML plus 4,300,000 bytes of PDF is 4,600,000, which is
                                ' over 4,500,000. Then only a PdfMaxLen log is written, the XML
                                ' stays unchanged, and the invoice is still logged as created and
                                ' validated. Base64 encoding adds about a third, so a file that
                                ' passes can grow by more than that in the XML.
                                Dim FpdfInfo As New IO.FileInfo(NomeFilePdf)
                                If FxmlInfo.Length + FpdfInfo.Length > 4500000 Then
                                    FatSdi.WriteLog("T", rs("FatturaId"), eFatSdiCodErrore.PdfMaxLen, "Il file " & rs("NomeFlusso") & ".pdf non e' stato creato per raggiunta dimensione massima del file")
                                Else
                                    '---
                                    Dim xmlDoc As New XmlDocument
                                    '---
                                    Using FileStreamXml As New FileStream(NomeFileXml, FileMode.Open, FileAccess.Read)
                                        ' The stream is closed before the document is saved back
                                        ' to the same path.
                                        xmlDoc.Load(FileStreamXml)
                                    End Using
                                    '--- Ricerca del corpo della fattura
                                    For Each xmlNodeFatturaElettronicaBody As XmlNode In xmlDoc.SelectNodes("//FatturaElettronicaBody")
                                        ' A body matches when its Numero equals YFat and its Data
                                        ' equals DFat converted by GoDataToIso8601. Both are
                                        ' trimmed and compared ignoring case. A body that lacks
                                        ' either node makes SelectSingleNode return Nothing, and
                                        ' the exception ends the whole run.
                                        If String.Compare(xmlNodeFatturaElettronicaBody.SelectSingleNode("DatiGenerali/DatiGeneraliDocumento/Numero").InnerText.Trim, rs("YFat").ToString, True) = 0 AndAlso String.Compare(xmlNodeFatturaElettronicaBody.SelectSingleNode("DatiGenerali/DatiGeneraliDocumento/Data").InnerText.Trim, GoDataToIso8601(rs("DFat")), True) = 0 Then
                                            '---
                                            Dim strNomeFlusso As String = ""
                                            Dim strDescrizione As String = "Allegato fattura pdf N. " + rs("YFat").ToString
                                            '---
                                            Dim xmlNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Allegati", Nothing)
                                            Dim xmlNodeNomeAttachment As XmlNode = xmlDoc.CreateElement("NomeAttachment")
                                            Dim xmlNodeDescrizioneAttachment As XmlNode = xmlDoc.CreateElement("DescrizioneAttachment")
                                            Dim xmlNodeAttachment As XmlNode = xmlDoc.CreateElement("Attachment")

                                            '--- Definire l'elemento che necessita di aggiornamento
                                            xmlNodeAttachment.InnerText = Nothing

                                            '--- Gestione tipo TpAllegatoXmlPA
                                            Select Case rs("TpAllegatoXmlPA").ToString
                                                ' "Z" stores the PDF inside a zip archive under its
                                                ' own file name; any other value embeds the raw PDF
                                                ' bytes.
                                                Case "Z"
                                                    '--- Compressione del file pdf
                                                    strNomeFlusso = rs("NomeFlusso") & ".zip"
                                                    '--- Creazione del file zip
                                                    Using MemoryStreamFilePDF As New MemoryStream()
                                                        ' The archive must be disposed before ToArray so
                                                        ' that its directory is written into the stream;
                                                        ' reading earlier would give an incomplete zip.
                                                        Using ZipArchiveFilePDF As New ZipArchive(MemoryStreamFilePDF, ZipArchiveMode.Create)
                                                            ZipArchiveFilePDF.CreateEntryFromFile(NomeFilePdf, Path.GetFileName(NomeFilePdf))
                                                        End Using
                                                        ' The attachment text is the base64 encoding of the
                                                        ' whole zip.
                                                        xmlNodeAttachment.InnerText = Convert.ToBase64String(MemoryStreamFilePDF.ToArray())
                                                    End Using
                                                Case Else
                                                    '--- Il pdf noon deve essere zippato e s/mime 
                                                    strNomeFlusso = rs("NomeFlusso") & ".pdf"
                                                    ' The whole PDF is read into memory and
                                                    ' base64-encoded; attachment name and file name both
                                                    ' become NomeFlusso.pdf.
                                                    xmlNodeAttachment.InnerText = Convert.ToBase64String(File.ReadAllBytes(NomeFilePdf))
                                            End Select

                                            '-- Definizione della stringa nodo xml
                                            xmlNodeNomeAttachment.InnerText = strNomeFlusso
                                            xmlNodeDescrizioneAttachment.InnerText = strDescrizione
                                            '***
                                            With xmlNode
                                                .AppendChild(xmlNodeNomeAttachment)
                                                .AppendChild(xmlNodeDescrizioneAttachment)
                                                .AppendChild(xmlNodeAttachment)
                                            End With
                                            xmlNodeFatturaElettronicaBody.AppendChild(xmlNode)
                                            ' The same attachment is also recorded through
                                            ' InserimentoAllegatoFattura, with the file name
                                            ' passed as both the name and the last argument.
                                            InserimentoAllegatoFattura(True, rs("FatturaId"), strNomeFlusso, strDescrizione, strNomeFlusso)
                                            ' Only the first matching body receives the
                                            ' attachment. The document is saved back to
                                            ' NomeFileXml even when no body matched.
                                            Exit For
                                        End If
                                    Next
                                    '--- Salvataggio del file
                                    xmlDoc.Save(NomeFileXml)
                                End If
                                '--- Messaggio di creazione del pdf
                                FatSdi.WriteLog("T", rs("FatturaId"), eFatSdiCodErrore.Messaggio, "Il file " & rs("NomeFlusso") & ".pdf e' stato creato")
                            End If
                            '--- Convalida xml
                            FatSdi.WriteTx(rs("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 0, -1, -1, -1)
                            '--- Dichiarazione dello stato della fattura
                            FatSdi.StatoTx(rs("FatturaId"))
                        End If

                    End While
                    ' The reader is closed only after every row has been processed; rows skipped
                    ' as in use keep their state for the next run.
                    rs.Close()
                End Using
            End Using

        Catch ex As Exception
            ' As in the other steps, an error ends the loop for this run and is logged with the
            ' database name; an XML already saved keeps its attachment.
            WriteError("FatSdi-ConvalidaFatturePdfTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub

End Class
