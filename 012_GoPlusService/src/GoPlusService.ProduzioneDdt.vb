Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.ServiceProcess
Imports System.Threading

Imports Microsoft.Win32

Imports GoMailReport

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ' SINCRONIZZAZIONE DEL PROGRAMMA DI PRODUZIONE MANAGER
    ' ****************************************************
    Private Sub ProductionManagerSync(ByRef Azienda As GoAzienda)

        ' LETTURA PARAMETRI PRODUCTION MANAGER
        ' ************************************
        If (m_Debug) Then
            ' Start and OK entries are written only in debug mode; errors are always logged by the
            ' Catch at the end.
            EventLog.WriteEntry("ProductionManagerSync (" & Azienda.NomeDb & ") - Start")
        End If

        ' Exit Try works as an early return: it skips the rest of the work and the debug OK entry,
        ' and it logs nothing.
        Try
            ' These defaults stay in place when sp_ParamSca_Key returns no row, and the empty
            ' database name then ends the method below.
            Dim DataBaseName As String = ""
            Dim TSyncIni As Integer = 0
            Dim TSyncFin As Integer = 0
            Dim TSyncInt As Integer = 0

            Using Conn As New SqlConnection(Azienda.ConnectionStringAzienda)
                Conn.Open()
                Using Cmd As New SqlCommand("sp_ParamSca_Key", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    ' Only the first row of the parameter result is read.
                    Dim Read As SqlDataReader = Cmd.ExecuteReader()
                    If (Read.Read()) Then
                        DataBaseName = Read("DataBasePm").ToString().Trim()
                        TSyncIni = Read("TSyncPmIni")
                        ' The time bounds are converted implicitly to Integer, so a NULL column
                        ' fails the conversion and ends in the Catch.
                        TSyncFin = Read("TSyncPmFin")
                        TSyncInt = Read("TSyncPmInt")
                    End If
                    Read.Close()
                End Using
            End Using

            ' CONTROLLO DATABASE GESTIONALE IMPOSTATO
            ' ***************************************
            If String.IsNullOrEmpty(DataBaseName) Then Exit Try

            ' CONTROLLO ORARIO / INTERVALLO DI ESECUZIONE PREVISTO
            ' ****************************************************
            Dim TimeNow As DateTime = DateTime.Now
            ' The time is packed as HHMMSS in decimal: 14:05:30 gives 14*10000 + 5*100 + 30 =
            ' 140530, so a parameter of 80000 means 08:00:00.
            Dim SyncTime As Integer = (TimeNow.Hour * 10000) + (TimeNow.Minute * 100) + TimeNow.Second
            ' A zero bound disables the sync. The window includes both ends and cannot span
            ' midnight: when the start is later than the end, no time of day passes both checks.
            If ((TSyncIni = 0) Or (TSyncFin = 0)) Then Exit Try
            If (SyncTime < TSyncIni) Then Exit Try
            If (SyncTime > TSyncFin) Then Exit Try

            ' CONTROLLO INTERVALLO DI ESECUZIONE IN SECONDI
            ' *********************************************
            Dim TimeLast As DateTime = Azienda.PManagerTime.Add(New TimeSpan(0, 0, TSyncInt))
            ' The sync runs only when more than TSyncInt seconds have passed since the last run.
            ' With a last run at 10:00:00 and an interval of 300, a call at exactly 10:05:00 is
            ' skipped and one at 10:05:01 runs.
            If (DateTime.Compare(TimeNow, TimeLast) <= 0) Then Exit Try

            ' AGGIORNAMENTO TIMER ULTIMO IMPORT / EXPORT
            ' ******************************************
            Azienda.PManagerTime = TimeNow

            ' IMPORTAZIONE DATI DA PRODUCTION MANAGER
            ' ***************************************
            Using Conn As New SqlConnection(Azienda.ConnectionString & "Database=" & DataBaseName & ";")
                ' The target database name from the parameters is appended to
                ' Azienda.ConnectionString, so import and export run against the production
                ' database and not the company database.
                Conn.Open()
                ' The import runs before the export on the same open connection, so the export
                ' sees whatever the import has just written.
                Using Cmd As New SqlCommand("sp_Import", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    ' No CommandTimeout is set here, so these calls use the SqlCommand default of
                    ' 30 seconds, unlike the Tranciati and STEF calls.
                    Cmd.ExecuteNonQuery()
                End Using

                ' ESPORTAZIONE DATI ASSORTITI VERSO PRODUCTION MANAGER
                ' ****************************************************
                Using Cmd As New SqlCommand("sp_Export", Conn)
                    ' When sp_Import throws, the export is skipped. The timestamp has already been
                    ' updated, so the next attempt waits for a full interval.
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.ExecuteNonQuery()
                End Using
            End Using

            ' COMPLETATO IMPORT / EXPORT
            ' **************************
            If (m_Debug) Then
                ' The OK entry is reached only when both procedures finished without an exception.
                EventLog.WriteEntry("ProductionManagerSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            ' Only the exception message is logged; the stack trace is lost.
            EventLog.WriteEntry("ProductionManagerSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ' SINCRONIZZAZIONE DEL PROGRAMMA DI TRANCIATI
    ' *******************************************
    Private Sub ProduzioneTranciatiSync(ByRef Azienda As GoAzienda)
        ' Debug-only start entry, matching the one in ProductionManagerSync.
        If (m_Debug) Then
            EventLog.WriteEntry("ProduzioneTranciatiSync (" & Azienda.NomeDb & ") - Start")
        End If

        ' The whole file import is guarded by this Try, so a failure on one file stops the files
        ' after it in the same run.
        Try
            ' JSeqCommessa and TpAllCommessa are passed unchanged to every attachment this run
            ' registers.
            Dim JSeqCommessa As String = ""
            Dim TpAllCommessa As String = ""
            Dim PathCommessa As String = ""
            ' Each PathCommesseN is the destination folder for the files found in the matching
            ' PathImportN.
            Dim PathCommesse1 As String = ""
            Dim PathCommesse2 As String = ""
            Dim PathCommesse3 As String = ""
            ' PathDoc and PathCommessa hold the source and destination pair for the current pass
            ' of the three-step loop.
            Dim PathDoc As String = ""
            Dim PathImport1 As String = ""
            Dim PathImport2 As String = ""
            Dim PathImport3 As String = ""
            ' The TImport bounds and interval follow the same HHMMSS and seconds rules as the
            ' Production Manager sync.
            Dim TImportIni As Integer = 0
            Dim TImportFin As Integer = 0
            Dim TImportInt As Integer = 0

            ' LETTURA PARAMETRI PROGRAMMA TRANCIATI
            ' *************************************
            Using Conn As New SqlConnection(Azienda.ConnectionStringAzienda)
                Conn.Open()
                ' sp_ParamTra_Key supplies the job parameters; only its first row is used.
                Using Cmd As New SqlCommand("sp_ParamTra_Key", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Dim Read As SqlDataReader = Cmd.ExecuteReader()
                    If (Read.Read()) Then
                        JSeqCommessa = Read("JSeqCommessa").ToString().Trim()
                        TpAllCommessa = Read("TpAllCommessa").ToString().Trim()
                        PathCommesse1 = Read("PathCommesse1").ToString().Trim()
                        PathCommesse2 = Read("PathCommesse2").ToString().Trim()
                        PathCommesse3 = Read("PathCommesse3").ToString().Trim()
                        PathImport1 = Read("PathImport1").ToString().Trim()
                        PathImport2 = Read("PathImport2").ToString().Trim()
                        PathImport3 = Read("PathImport3").ToString().Trim()
                        ' A NULL time column fails this implicit conversion and ends in the Catch.
                        TImportIni = Read("TImportIni")
                        TImportFin = Read("TImportFin")
                        TImportInt = Read("TImportInt")
                    End If
                    Read.Close()
                End Using
            End Using

            ' CONTROLLO PARAMETRI IMPOSTATO
            ' *****************************
            If (String.IsNullOrEmpty(TpAllCommessa) Or String.IsNullOrEmpty(JSeqCommessa) Or String.IsNullOrEmpty(PathCommesse1) Or String.IsNullOrEmpty(PathImport1)) Then Exit Try
            ' The first folder pair is required and its import folder must exist. Folders 2 and 3
            ' are optional and are checked only for being non-empty.
            If (Not Directory.Exists(PathImport1)) Then Exit Try

            ' CONTROLLO ORARIO / INTERVALLO DI ESECUZIONE PREVISTO
            ' ****************************************************
            Dim TimeNow As DateTime = DateTime.Now
            ' Same HHMMSS encoding as above: 23:59:59 gives 235959.
            Dim SyncTime As Integer = (TimeNow.Hour * 10000) + (TimeNow.Minute * 100) + TimeNow.Second
            If ((TImportIni = 0) Or (TImportFin = 0)) Then Exit Try
            If (SyncTime < TImportIni) Then Exit Try
            If (SyncTime > TImportFin) Then Exit Try

            ' CONTROLLO INTERVALLO DI ESECUZIONE IN SECONDI
            ' *********************************************
            Dim TimeLast As DateTime = Azienda.TranciatiTime.Add(New TimeSpan(0, 0, TImportInt))
            ' The last-import timestamp is kept per company on Azienda.TranciatiTime, separate
            ' from the other two syncs.
            If (DateTime.Compare(TimeNow, TimeLast) <= 0) Then Exit Try

            ' AGGIORNAMENTO TIMER ULTIMO IMPORT
            ' *********************************
            Azienda.TranciatiTime = TimeNow

            ' IMPORTAZIONE FILES DA DIRECTORY DI IMPORT
            ' *****************************************
            For Step1 As Int16 = 1 To 3
                ' Step 1 takes folder pair 1, step 2 takes pair 2 and Case Else takes pair 3.
                Select Case Step1
                    Case 1
                        PathDoc = PathImport1
                        PathCommessa = PathCommesse1

                    Case 2
                        PathDoc = PathImport2
                        PathCommessa = PathCommesse2

                    ' Pairs 2 and 3 are never checked with Directory.Exists, so a missing folder
                    ' there makes GetFiles throw and ends the run.
                    Case Else
                        PathDoc = PathImport3
                        PathCommessa = PathCommesse3
                End Select

                ' CONTROLLO PARAMETRI IMPOSTATO
                ' *****************************
                If (Not String.IsNullOrEmpty(PathDoc) And Not String.IsNullOrEmpty(PathCommessa)) Then

                    ' CICLO DI LETTURA FILES DA TRANCIATI
                    ' ***********************************
                    For Each FileDoc As String In My.Computer.FileSystem.GetFiles(PathDoc, FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                        Dim Year As Int16
                        Dim YearComm As Integer
                        Dim FileDst As String

                        ' CONTROLLO NOME FILE VALIDO
                        ' ***************************
                        Dim FileShort As String = Path.GetFileName(FileDoc)
                        ' Both positions mark the first occurrence. For 2024_1234.csv, Pos1 is 4
                        ' and Pos2 is 9.
                        Dim Pos1 As Int16 = FileShort.IndexOf("_")
                        Dim Pos2 As Int16 = FileShort.IndexOf(".")
                        ' A file with no underscore, no dot, or its first underscore after its
                        ' first dot is deleted and not imported. Examples are report.csv and
                        ' a.b_c.csv.
                        If ((Pos1 = -1) Or (Pos2 = -1) Or (Pos1 >= Pos2)) Then
                            File.Delete(FileDoc)

                            Continue For
                        End If
                        ' NameOk tells the outer loop to go to the next file after either digit
                        ' check has already deleted this one.
                        Dim NameOk As Boolean = True
                        ' Each character must be a single digit 0 to 9. An empty part before the
                        ' underscore passes this check but fails the conversion below and is
                        ' deleted.
                        For Step2 As Int16 = 0 To Pos1 - 1
                            ' Each character is compared as a one-character string, so only 0
                            ' through 9 pass; a letter or sign deletes the file.
                            If ((FileShort.Substring(Step2, 1) < "0") Or (FileShort.Substring(Step2, 1) > "9")) Then
                                File.Delete(FileDoc)
                                NameOk = False

                                Exit For
                            End If
                        Next

                        ' This check covers the part between the underscore and the first dot. In
                        ' 2024_.csv the part is empty, the loop does not run, and the parse below
                        ' rejects the file.
                        For Step2 As Int16 = Pos1 + 1 To Pos2 - 1
                            If ((FileShort.Substring(Step2, 1) < "0") Or (FileShort.Substring(Step2, 1) > "9")) Then
                                File.Delete(FileDoc)
                                NameOk = False

                                Exit For
                            End If
                        Next
                        If (Not NameOk) Then Continue For

                        ' Int16 holds up to 32767 and Int32 up to 2147483647; longer digit runs
                        ' or empty parts fail to convert and the file is deleted.
                        If (Not Int16.TryParse(FileShort.Substring(0, Pos1), Year) Or Not Integer.TryParse(FileShort.Substring(Pos1 + 1, Pos2 - Pos1 - 1), YearComm)) Then
                            ' A name that fails to parse is deleted like any other invalid name,
                            ' so nothing stays in the import folder.
                            File.Delete(FileDoc)

                            Continue For
                        End If

                        ' CARICAMENTO DOCUMENTO IN COMMESSA DI PRODUZIONE
                        ' ***********************************************
                        FileDst = Path.Combine(PathCommessa, FileShort)
                        ' An existing file with the same name in the job folder is replaced.
                        If (File.Exists(FileDst)) Then File.Delete(FileDst)
                        ' Copy and then delete act as a move. If the copy throws, the source file
                        ' stays and the Catch ends the run.
                        File.Copy(FileDoc, FileDst)
                        ' The source file is deleted before the database insert, so a failing
                        ' insert leaves the file in the job folder with no attachment record.
                        File.Delete(FileDoc)

                        ' A new connection is opened for each file.
                        Using Conn As New SqlConnection(Azienda.ConnectionStringAzienda)
                            Conn.Open()
                            Using Cmd As New SqlCommand("sp_DocAll_InsCommessa", Conn)
                                Cmd.CommandType = CommandType.StoredProcedure
                                ' Unlike the Production Manager calls, this command uses the
                                ' per-company timeout.
                                Cmd.CommandTimeout = Azienda.CommandTimeout
                                With Cmd.Parameters
                                    .Add("AnnoCommessa", SqlDbType.SmallInt)
                                    .Item("AnnoCommessa").Direction = ParameterDirection.Input
                                    ' Year is an Int16 and is sent as smallint, so it goes through
                                    ' without conversion.
                                    .Item("AnnoCommessa").Value = Year

                                    .Add("JSeqCommessa", SqlDbType.VarChar, 3)
                                    .Item("JSeqCommessa").Direction = ParameterDirection.Input
                                    .Item("JSeqCommessa").Value = JSeqCommessa

                                    .Add("YCommessa", SqlDbType.Int)
                                    .Item("YCommessa").Direction = ParameterDirection.Input
                                    .Item("YCommessa").Value = YearComm

                                    .Add("YSubCommessa", SqlDbType.SmallInt)
                                    .Item("YSubCommessa").Direction = ParameterDirection.Input
                                    ' YSubCommessa and YDetCommessa are fixed at 0 for every
                                    ' imported file.
                                    .Item("YSubCommessa").Value = 0

                                    .Add("YDetCommessa", SqlDbType.SmallInt)
                                    .Item("YDetCommessa").Direction = ParameterDirection.Input
                                    .Item("YDetCommessa").Value = 0

                                    .Add("TpAll", SqlDbType.VarChar, 6)
                                    .Item("TpAll").Direction = ParameterDirection.Input
                                    .Item("TpAll").Value = TpAllCommessa

                                    .Add("Note", SqlDbType.VarChar, 50)
                                    .Item("Note").Direction = ParameterDirection.Input
                                    ' Note receives the bare file name, e.g. 2024_1234.csv, and
                                    ' Url receives the full destination path.
                                    .Item("Note").Value = Path.GetFileName(FileDst)

                                    .Add("Url", SqlDbType.VarChar, 300)
                                    .Item("Url").Direction = ParameterDirection.Input
                                    .Item("Url").Value = FileDst
                                End With
                                Cmd.ExecuteNonQuery()
                            End Using
                        End Using
                    Next
                End If
            Next

            ' COMPLETATO IMPORT FILES DOCUMENTI TRANCIATI
            ' *******************************************
            If (m_Debug) Then
                ' The OK entry is reached only when all three folder pairs were handled without an
                ' exception.
                EventLog.WriteEntry("ProduzioneTranciatiSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            ' A failure during a file leaves the files already moved and registered in place; the
            ' files after it wait for the next interval.
            EventLog.WriteEntry("ProduzioneTranciatiSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ' SINCRONIZZAZIONE DDT STEF
    ' *************************
    Private Sub ImportDdtStefSync(ByRef Azienda As GoAzienda)

        ' This method has no debug start or OK entries; only errors and a failed FTP delete are
        ' logged.
        Try
            Dim FtpServer As String = ""
            Dim FtpUser As String = ""
            Dim FtpPassword As String = ""
            Dim FtpPathSnd As String = ""
            Dim NomeFile As String = ""
            Dim JSeqDoc As String = ""
            Dim SmtpUser As String = ""
            Dim MailTo As String = ""
            Dim Subject As String = ""
            Dim TDdtIni As Integer = 0
            Dim TDdtFin As Integer = 0
            Dim TDdtInt As Integer = 0
            ' SqlQuery is reused by both report sections below and is reset before each one.
            Dim SqlQuery As String = ""

            Using Conn As New SqlConnection(Azienda.ConnectionStringAzienda)
                Conn.Open()
                ' sp_ParamSte_Key supplies the FTP, mail and schedule settings; only its first row
                ' is read.
                Using Cmd As New SqlCommand("sp_ParamSte_Key", Conn)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Dim Read As SqlDataReader = Cmd.ExecuteReader()
                    If (Read.Read()) Then
                        FtpServer = Read("FtpServer").ToString().Trim()
                        FtpUser = Read("FtpUser").ToString().Trim()
                        FtpPassword = Read("FtpPassword").ToString().Trim()
                        FtpPathSnd = Read("FtpPathSnd").ToString().Trim()
                        NomeFile = Read("NomeFileDdt").ToString().Trim()
                        JSeqDoc = Read("JSeqDocDdt").ToString().Trim()
                        SmtpUser = Read("SmtpUser").ToString().Trim()
                        MailTo = Read("MailToDdt").ToString().Trim()
                        ' The DDT time bounds are converted implicitly, so a NULL ends in the
                        ' Catch.
                        TDdtIni = Read("TDdtIni")
                        TDdtFin = Read("TDdtFin")
                        TDdtInt = Read("TDdtInt")
                    End If
                    Read.Close()
                End Using
            End Using

            ' CONTROLLO PARAMETRI IMPOSTATO
            ' *****************************
            If String.IsNullOrEmpty(FtpServer) Then Exit Try
            If String.IsNullOrEmpty(FtpUser) Then Exit Try
            If String.IsNullOrEmpty(FtpPassword) Then Exit Try
            If String.IsNullOrEmpty(FtpPathSnd) Then Exit Try
            If String.IsNullOrEmpty(NomeFile) Then Exit Try
            If String.IsNullOrEmpty(JSeqDoc) Then Exit Try
            If String.IsNullOrEmpty(SmtpUser) Then Exit Try
            If String.IsNullOrEmpty(MailTo) Then Exit Try

            ' CONTROLLO ORARIO / INTERVALLO DI ESECUZIONE PREVISTO
            ' ****************************************************
            Dim TimeNow As DateTime = DateTime.Now
            ' Same HHMMSS encoding and inclusive window as the other two syncs.
            Dim SyncTime As Integer = (TimeNow.Hour * 10000) + (TimeNow.Minute * 100) + TimeNow.Second
            If ((TDdtIni = 0) Or (TDdtFin = 0)) Then Exit Try
            If (SyncTime < TDdtIni) Then Exit Try
            If (SyncTime > TDdtFin) Then Exit Try

            ' CONTROLLO INTERVALLO DI ESECUZIONE IN SECONDI
            ' *********************************************
            Dim TimeLast As DateTime = Azienda.StefTime.Add(New TimeSpan(0, 0, TDdtInt))
            ' The interval is counted from Azienda.StefTime, which is updated before any FTP work,
            ' so a failed run is not retried before TDdtInt seconds.
            If (DateTime.Compare(TimeNow, TimeLast) <= 0) Then Exit Try

            ' AGGIORNAMENTO TIMER ULTIMO IMPORT
            ' *********************************
            Azienda.StefTime = TimeNow

            ' CICLO DI LETTURA DDT DA FTP STEF
            ' ********************************
            Dim DdtConferma As New Dictionary(Of String, Int32)
            Dim DdtEvasi As New Dictionary(Of String, Int32)

            FtpServer = "ftp://" & FtpServer & "/" & FtpPathSnd
            ' The listing asks for names starting with NomeFile by using a trailing wildcard.
            Dim ReqListFile = DirectCast(WebRequest.Create(FtpServer & "/" & NomeFile & "*"), FtpWebRequest)
            ReqListFile.UseBinary = True
            ' The FTP timeout is 180000 milliseconds, which is three minutes.
            ReqListFile.Timeout = 180000
            ' ListDirectory returns one name per line, and each line is read until the stream
            ' ends.
            ReqListFile.Method = WebRequestMethods.Ftp.ListDirectory
            ReqListFile.Credentials = New NetworkCredential(FtpUser, FtpPassword)
            Using StrListFile As Stream = DirectCast(ReqListFile.GetResponse(), FtpWebResponse).GetResponseStream()
                Using ReadListFile As StreamReader = New StreamReader(StrListFile)
                    Dim FileNameFtp As String = ReadListFile.ReadLine()
                    While (FileNameFtp IsNot Nothing)

                        ' IMPORT FINE RIGA LETTURA DIRECTORY
                        ' **********************************
                        If (Not DownloadFtpFile(FtpServer, FtpUser, FtpPassword, FileNameFtp)) Then
                            ' The local copy is taken from the temp folder under the bare file
                            ' name, because the listed name may include a path.
                            Dim FileNameSrc As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(FileNameFtp))
                            ' Backups go to a BackupSTEF folder under DirProgrammi. File.Copy
                            ' throws when that folder does not exist, and the Catch then ends the
                            ' whole run.
                            Dim FileNameDst As String = Path.Combine(Azienda.DirProgrammi, "BackupSTEF", Path.GetFileName(FileNameFtp))

                            ' IMPORTAZIONE DDT STEF
                            ' **********************
                            ImportDdtStef(Azienda, FileNameSrc, DdtConferma, DdtEvasi)

                            ' SALVATAGGIO FILE ARRIVATO IN BACKUP
                            ' ***********************************
                            If (File.Exists(FileNameDst)) Then File.Delete(FileNameDst)
                            File.Copy(FileNameSrc, FileNameDst)
                            File.Delete(FileNameSrc)

                            ' CANCELLAZIONE FILE IMPORTATO
                            ' ****************************
                            If (DeleteFtpFile(FtpServer, FtpUser, FtpPassword, FileNameFtp)) Then EventLog.WriteEntry("ImportDdtStefSync" & " (" & Azienda.NomeDb & ") - Errore DeleteFtpFile")

                        End If

                        ' PASSAGGIO A FILE DIRECTORY SUCCESSIVO
                        ' *************************************
                        FileNameFtp = ReadListFile.ReadLine()
                    End While
                End Using
            End Using

            ' The confirmation and report step runs only when at least one document was collected
            ' in this run.
            If (DdtConferma.Count <> 0) Then

                ' AGGIORNAMENTO DOCUMENTI CONFERMATI DA STEF
                ' ******************************************
                Using Conn As New SqlConnection(Azienda.ConnectionStringAzienda)
                    ' One connection serves every confirmation call in the loop.
                    Conn.Open()
                    For Each Ddt In DdtConferma
                        Using Cmd As New SqlCommand("sp_Doc_Conferma", Conn)
                            Cmd.CommandType = CommandType.StoredProcedure
                            Cmd.CommandTimeout = Azienda.CommandTimeout
                            With Cmd.Parameters
                                .Add("HostId", SqlDbType.Char, 12)
                                .Item("HostId").Direction = ParameterDirection.Input
                                ' HostId is always sent as an empty string here.
                                .Item("HostId").Value = ""

                                .Add("DocId", SqlDbType.Int)
                                .Item("DocId").Direction = ParameterDirection.Input
                                ' Convert.ToInt32 throws on a key that is not numeric. That ends
                                ' the run in the Catch before any report is sent, after the
                                ' confirmations already made.
                                .Item("DocId").Value = Convert.ToInt32(Ddt.Key)
                            End With
                            Cmd.ExecuteNonQuery()
                        End Using
                    Next
                End Using

                ' COSTRUZIONE QUERY PER ESTRAZIONE DOCUMENTI CONFERMATI DA STEF
                ' *************************************************************
                SqlQuery = ""
                ' The query returns one row for each document line, with a readable number built
                ' as year/series/number, e.g. 2024/A/15.
                SqlQuery &= "SELECT    CONVERT(varchar(4), DocTes.Anno) + '/' + DocTes.JSeqDoc + '/' + CONVERT(varchar(9), DocTes.YDoc) AS YDoc, "
                SqlQuery &= "          DocTes.DDoc, "
                SqlQuery &= "          DocTes.YDdt, "
                SqlQuery &= "          DocTes.DDdt, "
                SqlQuery &= "          DocTes.TpConto, "
                SqlQuery &= "          DocTes.JConto, "
                SqlQuery &= "          CliFor.RagSoc, "
                SqlQuery &= "          Articoli.Ca, "
                SqlQuery &= "          DocRig.DesArt, "
                SqlQuery &= "          DocRig.Um, "
                SqlQuery &= "          DocRig.Pezzi "
                SqlQuery &= "FROM      DocTes "
                SqlQuery &= "INNER     JOIN CliFor "
                SqlQuery &= "ON        CliFor.TpConto = DocTes.TpConto "
                SqlQuery &= "AND       CliFor.JConto  = DocTes.JConto "
                SqlQuery &= "INNER     JOIN DocRig "
                SqlQuery &= "ON        DocRig.DocId = DocTes.DocId "
                SqlQuery &= "INNER     JOIN Articoli "
                SqlQuery &= "ON        Articoli.CaId = DocRig.CaId "
                ' The filter is built as WHERE ( id OR id ... ). Keys 101 and 205 give WHERE
                ' (DocTes.DocId = 101 OR DocTes.DocId = 205 ). The Contains test works because the
                ' base query has no WHERE text. Here TryParse turns a non-numeric key into 0,
                ' unlike the Convert call above.
                For Each Ddt In DdtConferma
                    Dim DocId As Integer = 0
                    Integer.TryParse(Ddt.Key, DocId)
                    SqlQuery &= IIf(SqlQuery.Contains("WHERE "), "OR ", "WHERE (") & "DocTes.DocId = " & DocId & " "
                Next
                ' The closing parenthesis is always balanced, because the dictionary is non-empty
                ' and so the loop always opens WHERE (.
                SqlQuery &= ") "
                SqlQuery &= "ORDER BY DocTes.Anno, DocTes.TpDoc, DocTes.JSeqDoc, DocTes.YDoc, DocRig.Riga"

                ' COSTRUZIONE MESSAGGIO CONFERMA DDT STEF
                ' ***************************************
                Subject = "Report importazione DDT generati da STEF"

                ' GENERAZIONE REPORT DELLA MAIL DI CONFERMA DDT STEF
                ' **************************************************
                Dim MyReport As New GoMailReport.GoMailReport
                ' The report runs its own query through Azienda.ConnectionString and NomeDb
                ' instead of the connection used above.
                MyReport.ConnectionString = Azienda.ConnectionString
                MyReport.DataBaseName = Azienda.NomeDb
                MyReport.Title = Subject
                MyReport.Message = Subject
                MyReport.TableTitleBackColor = "#228b22"
                MyReport.TableTitleForeColor = "#ffffff"
                MyReport.TableWidth = "1200px"
                ' The nine column widths, 10+5+10+5+20+10+20+5+15, add up to 100 percent. The
                ' first argument must match a column alias in SqlQuery.
                MyReport.TableColumnAdd(New GoMailReportColumn("YDoc", "N.documento", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("DDoc", "Data", "5%", GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("YDdt", "N.DDT", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("DDdt", "Data", "5%", GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("RagSoc", "Cliente", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Ca", "Codice", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Um", "UM", "5%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Pezzi", "Quantità", "15%", GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
                MyReport.Query = SqlQuery
                ' This executes SqlQuery and fills HtmlText and QueryHtmlRowsCount, which are both
                ' used below.
                MyReport.ReportHtmlExecuteQuery()

                ' INVIO MAIL CON REPORT DI CONFERMA DDT STEF
                ' ******************************************
                If (MyReport.QueryHtmlRowsCount <> 0) Then
                    ' The confirmation mail is sent only when the query returned at least one
                    ' line.
                    Call MailSend(Azienda, SmtpUser, "", MailTo, "", "", Subject, MyReport.HtmlText, "", "", 0)
                End If

            End If

            ' The shortfall report runs only when ImportDdtStef marked at least one document as
            ' evaded.
            If (DdtEvasi.Count <> 0) Then

                ' COSTRUZIONE QUERY PER ESTRAZIONE DOCUMENTI CONFERMATI DA STEF
                ' *************************************************************
                SqlQuery = ""
                SqlQuery &= "SELECT    CONVERT(varchar(4), DocTes.Anno) + '/' + DocTes.JSeqDoc + '/' + CONVERT(varchar(9), DocTes.YDoc) AS YDoc, "
                SqlQuery &= "          DocTes.DDoc, "
                SqlQuery &= "          DocTes.YDdt, "
                SqlQuery &= "          DocTes.DDdt, "
                SqlQuery &= "          DocTes.TpConto, "
                SqlQuery &= "          DocTes.JConto, "
                SqlQuery &= "          CliFor.RagSoc, "
                SqlQuery &= "          Articoli.Ca, "
                SqlQuery &= "          DocRig.DesArt, "
                SqlQuery &= "          DocRig.Um, "
                SqlQuery &= "          DocRig.Pezzi, "
                SqlQuery &= "          DocRig.PezziEvaso, "
                ' PezziResiduo is the quantity still to ship on each line, e.g. Pezzi 10 and
                ' PezziEvaso 7 give 3.
                SqlQuery &= "          DocRig.Pezzi - DocRig.PezziEvaso AS PezziResiduo "
                SqlQuery &= "FROM      DocTes "
                SqlQuery &= "INNER     JOIN CliFor "
                SqlQuery &= "ON        CliFor.TpConto = DocTes.TpConto "
                SqlQuery &= "AND       CliFor.JConto  = DocTes.JConto "
                SqlQuery &= "INNER     JOIN DocRig "
                SqlQuery &= "ON        DocRig.DocId = DocTes.DocId "
                SqlQuery &= "INNER     JOIN Articoli "
                SqlQuery &= "ON        Articoli.CaId = DocRig.CaId "
                For Each Ddt As KeyValuePair(Of String, Int32) In DdtEvasi
                    Dim DocId As Integer = 0
                    Integer.TryParse(Ddt.Key, DocId)
                    ' The OR list is built the same way as for the confirmation report, with
                    ' non-numeric keys becoming 0.
                    SqlQuery &= IIf(SqlQuery.Contains("WHERE "), "OR ", "WHERE (") & "DocTes.DocId = " & DocId & " "
                Next
                ' The parenthesis closes the OR list before the AND filters. Without it, the AND
                ' conditions would bind only to the last id.
                SqlQuery &= ") "
                ' Only lines that have an article and are not fully evaded are listed, so a fully
                ' shipped order adds no rows.
                SqlQuery &= "AND       DocRig.CaId  >  0 "
                SqlQuery &= "AND       DocRig.Pezzi <> DocRig.PezziEvaso "
                SqlQuery &= "ORDER BY DocTes.Anno, DocTes.TpDoc, DocTes.JSeqDoc, DocTes.YDoc, DocRig.Riga"

                ' COSTRUZIONE MESSAGGIO SU ORDINI DI SPEDIZIONE EVASI DA STEF NON COMPLETI
                ' ************************************************************************
                Subject = "Report ordini di spedizione STEF da evadere"

                ' GENERAZIONE REPORT ORDINI EVASI DA STEF NON COMPLETI
                ' ****************************************************
                Dim MyReport As New GoMailReport.GoMailReport
                MyReport.ConnectionString = Azienda.ConnectionString
                MyReport.DataBaseName = Azienda.NomeDb
                MyReport.Title = Subject
                MyReport.Message = Subject
                ' A red header marks this report as outstanding work, against the green one used
                ' for the confirmations.
                MyReport.TableTitleBackColor = "#ff0000"
                MyReport.TableTitleForeColor = "#ffffff"
                MyReport.TableWidth = "1200px"
                ' These widths, 5+5+20+10+25+5+10+10+10, also add up to 100 percent.
                MyReport.TableColumnAdd(New GoMailReportColumn("YDoc", "N.ordine", "5%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("DDoc", "Data", "5%", GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("RagSoc", "Cliente", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Ca", "Codice", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "25%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Um", "UM", "5%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("Pezzi", "Ordinato", "10%", GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("PezziEvaso", "Evaso", "10%", GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
                MyReport.TableColumnAdd(New GoMailReportColumn("PezziResiduo", "Residuo", "10%", GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
                MyReport.Query = SqlQuery
                ' The row count from this run decides which of the two mails is sent.
                MyReport.ReportHtmlExecuteQuery()

                ' INVIO MAIL CON REPORT DI ORDINI DI VENDITA EVASI NON COMPLETI
                ' *************************************************************
                If (MyReport.QueryHtmlRowsCount <> 0) Then
                    ' When some lines are still open, the mail carries the shortfall table.
                    Call MailSend(Azienda, SmtpUser, "", MailTo, "", "", Subject, MyReport.HtmlText, "", "", 0)
                Else
                    ' When no lines are open, a fixed message saying that every shipping order was
                    ' fully evaded is sent instead, so this section always sends a mail.
                    Call MailSend(Azienda, SmtpUser, "", MailTo, "", "", Subject, "<h3>I DDT IMPORTATI AUTOMATICAMENTE DA STEF HANNO EVASO TUTTI GLI ORDINI DI SPEDIZIONE</h3>", "", "", 0)
                End If

            End If

        Catch ex As Exception
            ' Errors from FTP, the file system, SQL or mail all end here, with only the message
            ' logged.
            EventLog.WriteEntry("ImportDdtStefSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

End Class
