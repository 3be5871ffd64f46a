' Runs two scheduled jobs for one company database: a sync with the customs telematic service, and
' an import of DAA XML files. DoganeSync reads its settings once, then for each enabled
' environment (test "P", production "R") asks sp_DoganeTes_GetStato before each step whether to
' send files, load files or mail a report. Errors that are not network failures are mailed and
' recorded through sp_ParamAcc_LockedWs. ImportDaaSync reads every XML file in a configured
' folder, writes one header and its rows in a single transaction, mails the outcome and deletes
' the file. Both jobs share the company object and the event log passed to the constructor.
Imports System
Imports System.Data
Imports System.ServiceProcess
Imports System.Xml
Imports GoPlusDogane

''' <summary>
''' Holds no state between calls apart from the three constructor values, so DoganeSync and
''' ImportDaaSync can be called independently and repeatedly.
''' </summary>
Public Class GoPlusServiceDogane

    Private m_Azienda As GoAzienda
    Private m_Debug As Boolean
    ''' <summary>
    ''' Late-bound: the shown code only needs an object with a WriteEntry(String) method.
    ''' </summary>
    Private m_MeEventLog As Object

    ''' <summary>
    ''' Only stores the references it is given; no database or file work happens until one of the
    ''' public methods is called.
    ''' </summary>
    Public Sub New(ByRef mAzienda As GoAzienda, ByVal mDebug As Boolean, ByRef mMeEventLog As Object)
        m_Azienda = mAzienda
        m_Debug = mDebug
        m_MeEventLog = mMeEventLog
    End Sub

    ''' <summary>
    ''' Errors from individual web-service calls are gathered into one message per environment. Any
    ''' other exception is caught at the end and ends the run for both environments.
    ''' </summary>
    Public Sub DoganeSync()
        Dim InviaFiles As Boolean = False
        Dim CaricaFiles As Boolean = False
        Dim InviaReport As Boolean = False
        ' Defaults to "N", which matches neither "P", "R" nor "PR". So if sp_ParamAcc_Key returns
        ' no row, neither environment is processed.
        Dim TpAmbienteWs As String = "N"
        Dim MailSmtpUserWs As String = ""
        Dim MailToWs As String = ""

        Try

            ' Settings are read through the company-level connection string, while the
            ' GoPlusDogane object below gets the plain ConnectionString.
            Using myConnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                myConnAz.Open()

                Using myComm As New SqlClient.SqlCommand("sp_ParamAcc_Key", myConnAz)
                    myComm.CommandType = CommandType.StoredProcedure

                    Dim myReadAZ2 As SqlClient.SqlDataReader = myComm.ExecuteReader

                    ' Only the first row returned is used; the values are trimmed so that padded
                    ' CHAR columns compare correctly with "P", "R" and "PR".
                    If myReadAZ2.Read Then
                        TpAmbienteWs = myReadAZ2.Item("TpAmbienteWs").ToString.Trim
                        MailSmtpUserWs = myReadAZ2.Item("MailSmtpUserWs").ToString.Trim
                        MailToWs = myReadAZ2.Item("MailToWs").ToString.Trim
                    End If
                    myReadAZ2.Close()

                End Using

            End Using

            ' One instance serves both environments; only its Ambiente property changes from one
            ' pass to the next.
            Dim myGoPlusDogane As New GoPlusDogane.GoPlusDogane(m_Azienda.Azienda, m_Azienda.ConnectionString)

            ' Two passes: cnt 0 is the test environment "P", cnt 1 is the production environment
            ' "R".
            For cnt As Short = 0 To 1

                Dim TpAmbiente As String = IIf(cnt = 0, "P", "R")

                ' A setting of "PR" enables both passes; "P" or "R" enables just the matching one.
                If TpAmbiente = TpAmbienteWs Or TpAmbienteWs = "PR" Then

                    ' Keeps the library environment in step with TpAmbiente: cnt 0 gives Prova,
                    ' cnt 1 gives Produzione.
                    myGoPlusDogane.Ambiente = IIf(cnt = 0, GoPlusDogane.GoPlusDogane.eAmbiente.Prova, GoPlusDogane.GoPlusDogane.eAmbiente.Produzione)

                    ' Errore is filled by each library call. ErrMsgS collects those messages, one
                    ' line each, so one mail and one lock can report all of them.
                    Dim Errore As String = ""
                    Dim ErrMsgS As String = ""

                    'getstato
                    SyncGetStato(TpAmbiente, InviaFiles, CaricaFiles, InviaReport)
                    ' The flags come from SyncGetStato just above. They are read again before each
                    ' step, so every step acts on the database state at that moment rather than on
                    ' values from before the previous step.
                    If InviaFiles Then
                        ' A True return is treated as a failure, and its Errore text is appended
                        ' with a "(InviaFilesWs)" prefix.
                        If myGoPlusDogane.InviaFilesWs(Errore) Then
                            ErrMsgS &= IIf(String.IsNullOrEmpty(ErrMsgS), "", vbNewLine) & "(InviaFilesWs) - " & Errore
                        End If
                    End If

                    'getstato
                    SyncGetStato(TpAmbiente, InviaFiles, CaricaFiles, InviaReport)
                    If CaricaFiles Then
                        If myGoPlusDogane.CaricaFilesWs(Errore) Then
                            ErrMsgS &= IIf(String.IsNullOrEmpty(ErrMsgS), "", vbNewLine) & "(CaricaFilesWs) - " & Errore
                        End If
                    End If

                    ' Runs on every enabled pass; unlike the other two steps it is not gated by a
                    ' SyncGetStato flag.
                    If myGoPlusDogane.CaricaFilesEmcs(Errore) Then
                        ErrMsgS &= IIf(String.IsNullOrEmpty(ErrMsgS), "", vbNewLine) & "(CaricaFilesEmcs) - " & Errore
                    End If

                    ' Mails and locks only when some error was collected and none of the listed
                    ' network or timeout messages, in Italian or English, appear in it. Example:
                    ' ErrMsgS holding an authentication error plus "The operation has timed out"
                    ' sends nothing and sets no lock.
                    If Not String.IsNullOrEmpty(ErrMsgS) _
                        And (ErrMsgS.IndexOf("Connessione sottostante chiusa") = -1 _
                            And ErrMsgS.IndexOf("Impossibile effettuare la connessione al server remoto") = -1 _
                            And ErrMsgS.IndexOf("Unable to connect to the remote server") = -1 _
                            And ErrMsgS.IndexOf("The operation has timed out") = -1 _
                            And ErrMsgS.IndexOf("The underlying connection was closed") = -1 _
                            And ErrMsgS.IndexOf("A connection that was expected to be kept alive was closed by the server") = -1) Then

                        ' The subject and text are built per pass, so the mail names the
                        ' environment that failed ("di PROVA" for cnt 0, "REALE" for cnt 1).
                        Dim Soggetto As String = "Errore servizio telematico doganale - " & m_Azienda.RagSoc & " - Ambiente " & IIf(cnt = 0, "di PROVA", "REALE")
                        Dim Testo As String = "Si è verificato un errore nel servizio telematico doganale e il sistema è stato temporaneamente bloccato.<br>"
                        Testo &= "<br>Ricontrollare le password nel programma Vendite/Accise/Modifica password servizio telematico doganale.<br><br><b>"
                        ' The collected message is plain text with vbNewLine separators; they are
                        ' turned into <br> because the body is HTML.
                        Testo &= ErrMsgS.Replace(vbNewLine, "<br>")
                        ' The mail goes out before the lock is written, so a failure writing the
                        ' lock still leaves the error mail sent.
                        MailSend(m_Azienda, MailSmtpUserWs, "", MailToWs, "", "dogane-errori@fornitore.example", Soggetto, Testo, "", "", 0)

                        'disattiva temporaneamente invio ai servizi di DOGANE
                        Using myConnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                            myConnAz.Open()

                            ' Receives the collected error text. The next SyncGetStato call reads
                            ' its flags from the database after this procedure has run.
                            Using myComm As New SqlClient.SqlCommand("sp_ParamAcc_LockedWs", myConnAz)
                                myComm.CommandType = CommandType.StoredProcedure
                                myComm.CommandTimeout = m_Azienda.CommandTimeout

                                With myComm
                                    ' Size 1024 caps how much of a long collected message is sent
                                    ' to the procedure.
                                    .Parameters.Add("ErroreWs", SqlDbType.VarChar, 1024)
                                    .Parameters("ErroreWs").Direction = ParameterDirection.Input
                                    .Parameters("ErroreWs").Value = ErrMsgS
                                    .ExecuteNonQuery()
                                End With

                            End Using

                        End Using

                    End If

                    'getstato
                    SyncGetStato(TpAmbiente, InviaFiles, CaricaFiles, InviaReport)
                    ' The report step is gated by a fresh SyncGetStato read taken after any lock
                    ' written above.
                    If InviaReport Then
                        Dim myReport As New GoMailReport.GoMailReport
                        ' The handler is attached before the query runs so each row can set its
                        ' CSS class; it is removed again at the end of this block.
                        AddHandler myReport.ReportHtmlRowQuery, AddressOf SyncReport_ReportHtmlRowQuery
                        myReport.ConnectionString = m_Azienda.ConnectionString
                        myReport.DataBaseName = m_Azienda.NomeDb
                        myReport.TableWidth = "1200px"
                        myReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("CodFlusso", "Codice flusso", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                        myReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesEsito", "Esito", "95%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                        ' Defines the class that SyncReport_ReportHtmlRowQuery assigns to rows
                        ' flagged as errors.
                        myReport.CssClassAdd(".reportrowerr {font-size: 12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")
                        myReport.TableTitleBackColor = "#6b8e23"
                        myReport.TableTitleForeColor = "#ffffff"
                        myReport.TableRowBackColor = "#f7f7f7"
                        myReport.TableRowForeColor = "#000000"
                        Dim Soggetto As String = "Servizio telematico doganale - " & m_Azienda.RagSoc & " - Ambiente " & IIf(cnt = 0, "di PROVA", "REALE")
                        myReport.Title = Soggetto
                        ' TpAmbiente can only be "P" or "R" here, set by the loop and not read
                        ' from input.
                        myReport.Query = "sp_DoganeTes_Report '" & TpAmbiente & "'"
                        myReport.ReportHtmlExecuteQuery()
                        ' No mail is sent when the report query returns no rows.
                        If myReport.QueryHtmlRowsCount <> 0 Then
                            MailSend(m_Azienda, MailSmtpUserWs, "", MailToWs, "", "", Soggetto, myReport.HtmlText, "", "", 0)
                        End If
                        RemoveHandler myReport.ReportHtmlRowQuery, AddressOf SyncReport_ReportHtmlRowQuery
                    End If

                End If

            Next

        Catch ex As Exception
            ' Writes to the log object directly, without the null check that WriteLogEntry
            ' performs.
            m_MeEventLog.WriteEntry("DoganeSync (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Row callback for GoMailReport. It marks a row red through the reportrowerr class when its
    ''' Errore column is true, and otherwise leaves CssClass as it was.
    ''' </summary>
    Private Sub SyncReport_ReportHtmlRowQuery(ByRef Reader As SqlClient.SqlDataReader, ByRef CssClass As String)
        If CBool(Reader.Item("Errore")) Then CssClass = "reportrowerr"
    End Sub

    ''' <summary>
    ''' Returns the three step flags for one environment through ByRef arguments. They are cleared
    ''' first and any exception is swallowed, so a failed read means every gated step is skipped
    ''' instead of repeating old values.
    ''' </summary>
    Private Sub SyncGetStato(ByVal TpAmbiente As String, ByRef InviaFiles As Boolean, ByRef CaricaFiles As Boolean, ByRef InviaReport As Boolean)
        InviaFiles = False
        CaricaFiles = False
        InviaReport = False

        Try
            Using myConnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                myConnAz.Open()

                Using myComm As New SqlClient.SqlCommand("sp_DoganeTes_GetStato", myConnAz)
                    With myComm
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = m_Azienda.CommandTimeout
                        ' CHAR(1) matches the single-letter environment codes "P" and "R".
                        .Parameters.Add("TpAmbiente", SqlDbType.Char, 1)
                        .Parameters("TpAmbiente").Direction = ParameterDirection.Input
                        .Parameters("TpAmbiente").Value = TpAmbiente
                        .Parameters.Add("InviaFiles", SqlDbType.Bit)
                        .Parameters("InviaFiles").Direction = ParameterDirection.Output
                        .Parameters.Add("CaricaFiles", SqlDbType.Bit)
                        .Parameters("CaricaFiles").Direction = ParameterDirection.Output
                        .Parameters.Add("InviaReport", SqlDbType.Bit)
                        .Parameters("InviaReport").Direction = ParameterDirection.Output

                        .ExecuteNonQuery()

                        ' The output bits are read only after ExecuteNonQuery, when SqlClient has
                        ' filled in the output values.
                        InviaFiles = CBool(.Parameters("InviaFiles").Value)
                        CaricaFiles = CBool(.Parameters("CaricaFiles").Value)
                        InviaReport = CBool(.Parameters("InviaReport").Value)
                    End With
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles one file at a time: load, insert header, insert rows when the header got an id,
    ''' commit, mail, delete. An exception outside the per-file load Try ends the whole loop, and
    ''' the file being handled at that point is kept for the next run.
    ''' </summary>
    Public Sub ImportDaaSync()
        Dim PathImpDaa As String = ""
        Dim MailSmtpImpDaa As String = ""
        Dim MailToImpDaa As String = ""
        Dim TitoloMessaggio As String
        Dim TestoMessaggio As String

        Try

            Using myConnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                myConnAz.Open()

                ' Same settings procedure as DoganeSync, but only the DAA import folder and mail
                ' fields are used.
                Using myComm As New SqlClient.SqlCommand("sp_ParamAcc_Key", myConnAz)
                    myComm.CommandType = CommandType.StoredProcedure

                    Dim myRead2 As SqlClient.SqlDataReader = myComm.ExecuteReader
                    If myRead2.Read Then
                        PathImpDaa = myRead2.Item("PathImpDaa").ToString.Trim
                        MailSmtpImpDaa = myRead2.Item("MailSmtpImpDaa").ToString.Trim
                        MailToImpDaa = myRead2.Item("MailToImpDaa").ToString.Trim
                    End If
                    myRead2.Close()
                End Using
            End Using

            ' Created once and reused for every file.
            Dim myDoc As New System.Xml.XmlDocument

            ' Only .xml files directly in the folder are read; subfolders are ignored.
            For Each myFileName As String In My.Computer.FileSystem.GetFiles(PathImpDaa, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                ' The same XmlDocument is reused, and Load replaces the previous file's content. A
                ' file that fails to load is logged and skipped; it is not deleted,
                ' so it is met again on the next run.
                Try
                    myDoc.Load(myFileName)
                Catch ex As Exception
                    WriteLogEntry("ImportDaaSync (" & m_Azienda.NomeDb & ") - " & myFileName & " - Errore " & ex.Message)
                    Continue For
                End Try

                Dim DocId As Integer = 0
                Dim Anno As Int16 = 0
                Dim JSeqDoc As String = ""
                Dim YDoc As Integer = 0

                ' Every imported header and row uses EUR as its currency.
                Dim JValuta As String = "EUR"
                ' Missing or empty elements come back as "" for text and 0 for dates and times, so
                ' a partial file still reaches sp_Daa_ImportTes.
                Dim PartitaIva As String = GetStringXmlDaaSync(myDoc, "//DAA/PIVADestinatario")
                Dim PartitaIvaVettore As String = GetStringXmlDaaSync(myDoc, "//DAA/PIVAVettore")
                Dim YFat As String = GetStringXmlDaaSync(myDoc, "//DAA/NumeroFattura")
                Dim DFat As Integer = GetGoDataXmlDaaSync(myDoc, "//DAA/DataFattura")
                Dim DSpedizione As Integer = GetGoDataXmlDaaSync(myDoc, "//DAA/DataPartenza")
                Dim OraSpedizione As Integer = GetGoTimeXmlDaaSync(myDoc, "//DAA/OraPartenza")
                Dim Targa As String = GetStringXmlDaaSync(myDoc, "//DAA/TargaTrasportatore")

                'INSERIMENTO TESTATA
                Using myConnAZ As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                    myConnAZ.Open()
                    ' One transaction covers the header and all its rows. If an exception leaves
                    ' it uncommitted, disposing the connection rolls both back together.
                    Dim myTrans As SqlClient.SqlTransaction = myConnAZ.BeginTransaction()

                    ' The command must be given myTrans, because SqlClient will not run a command
                    ' on a connection with an open transaction unless the command is enlisted in
                    ' it.
                    Using myComm As New SqlClient.SqlCommand("sp_Daa_ImportTes", myConnAZ, myTrans)
                        With myComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = m_Azienda.CommandTimeout

                            .Parameters.Add("JValuta", SqlDbType.VarChar, 3)
                            .Parameters("JValuta").Direction = ParameterDirection.Input
                            .Parameters("JValuta").Value = JValuta

                            .Parameters.Add("PartitaIva", SqlDbType.VarChar, 30)
                            .Parameters("PartitaIva").Direction = ParameterDirection.Input
                            .Parameters("PartitaIva").Value = PartitaIva

                            .Parameters.Add("PartitaIvaVettore", SqlDbType.VarChar, 30)
                            .Parameters("PartitaIvaVettore").Direction = ParameterDirection.Input
                            .Parameters("PartitaIvaVettore").Value = PartitaIvaVettore

                            .Parameters.Add("YFat", SqlDbType.VarChar, 35)
                            .Parameters("YFat").Direction = ParameterDirection.Input
                            .Parameters("YFat").Value = YFat

                            .Parameters.Add("DFat", SqlDbType.Int)
                            .Parameters("DFat").Direction = ParameterDirection.Input
                            .Parameters("DFat").Value = DFat

                            .Parameters.Add("DSpedizione", SqlDbType.Int)
                            .Parameters("DSpedizione").Direction = ParameterDirection.Input
                            .Parameters("DSpedizione").Value = DSpedizione

                            .Parameters.Add("OraSpedizione", SqlDbType.Int)
                            .Parameters("OraSpedizione").Direction = ParameterDirection.Input
                            .Parameters("OraSpedizione").Value = OraSpedizione

                            .Parameters.Add("Targa", SqlDbType.VarChar, 35)
                            .Parameters("Targa").Direction = ParameterDirection.Input
                            .Parameters("Targa").Value = Targa

                            ' DocId, Anno, JSeqDoc and YDoc are outputs that identify the created
                            ' document; they are reused in the mail text.
                            .Parameters.Add("DocId", SqlDbType.Int)
                            .Parameters("DocId").Direction = ParameterDirection.Output

                            .Parameters.Add("Anno", SqlDbType.SmallInt)
                            .Parameters("Anno").Direction = ParameterDirection.Output

                            .Parameters.Add("JSeqDoc", SqlDbType.VarChar, 3)
                            .Parameters("JSeqDoc").Direction = ParameterDirection.Output

                            .Parameters.Add("YDoc", SqlDbType.Int)
                            .Parameters("YDoc").Direction = ParameterDirection.Output


                            .ExecuteNonQuery()
                            ' Outputs are read after ExecuteNonQuery, when SqlClient has filled
                            ' them in.
                            DocId = CInt(.Parameters("DocId").Value)
                            Anno = CShort(.Parameters("Anno").Value)
                            JSeqDoc = CStr(.Parameters("JSeqDoc").Value)
                            YDoc = CInt(.Parameters("YDoc").Value)

                        End With
                    End Using


                ' A DocId of 0 is taken as a failed header: rows are skipped and the error mail
                ' text is prepared instead.
                If DocId <> 0 Then

                    'INSERIMENTO RIGHE
                    For Each myNodeRiga As XmlNode In myDoc.SelectNodes("//DAA/DettagliDAA/Riga")

                        Dim CodArticolo As String = GetStringXmlDaaSync(myNodeRiga, "CodiceArticolo")
                        Dim CodAccisa As String = GetStringXmlDaaSync(myNodeRiga, "CodiceProdotto")
                        Dim DesComm As String = GetStringXmlDaaSync(myNodeRiga, "DescrizioneCommerciale")
                        Dim Gradazione As Decimal = GetDecimalXmlDaaSync(myNodeRiga, "Gradazione")
                        Dim Colli As Integer = GetIntXmlDaaSync(myNodeRiga, "NumeroColli")
                        Dim QtCartone As Integer = GetIntXmlDaaSync(myNodeRiga, "PezziCollo")
                        Dim NumConfe As Integer = GetIntXmlDaaSync(myNodeRiga, "NumeroConfezioni")
                        Dim VolConfe As Decimal = GetDecimalXmlDaaSync(myNodeRiga, "VolumeConfezioni")
                        Dim QtLitri As Decimal = GetDecimalXmlDaaSync(myNodeRiga, "TotaleLitri")
                        Dim PesoLordo As Decimal = GetDecimalXmlDaaSync(myNodeRiga, "PesoLordo")
                        Dim PesoNetto As Decimal = GetDecimalXmlDaaSync(myNodeRiga, "PesoNetto")

                            ' Each row gets its own command on the same connection and
                            ' transaction, all tied to the header by DocId.
                            Using myComm As New SqlClient.SqlCommand("sp_Daa_ImportRig", myConnAZ, myTrans)

                                With myComm
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandTimeout = m_Azienda.CommandTimeout

                                    .Parameters.Add("DocId", SqlDbType.Int)
                                    .Parameters("DocId").Direction = ParameterDirection.Input
                                    .Parameters("DocId").Value = DocId

                                    .Parameters.Add("JValuta", SqlDbType.VarChar, 3)
                                    .Parameters("JValuta").Direction = ParameterDirection.Input
                                    .Parameters("JValuta").Value = JValuta

                                    .Parameters.Add("CodArticolo", SqlDbType.VarChar, 24)
                                    .Parameters("CodArticolo").Direction = ParameterDirection.Input
                                    .Parameters("CodArticolo").Value = CodArticolo

                                    .Parameters.Add("CodAccisa", SqlDbType.VarChar, 18)
                                    .Parameters("CodAccisa").Direction = ParameterDirection.Input
                                    .Parameters("CodAccisa").Value = CodAccisa

                                    .Parameters.Add("DesComm", SqlDbType.VarChar, 50)
                                    .Parameters("DesComm").Direction = ParameterDirection.Input
                                    .Parameters("DesComm").Value = DesComm

                                    .Parameters.Add("Gradazione", SqlDbType.Decimal)
                                    .Parameters("Gradazione").Direction = ParameterDirection.Input
                                    ' Precision 9 and scale 4 allow up to five integer digits and
                                    ' four decimals for the gradation value.
                                    .Parameters("Gradazione").Precision = 9
                                    .Parameters("Gradazione").Scale = 4
                                    .Parameters("Gradazione").Value = Gradazione

                                    .Parameters.Add("Colli", SqlDbType.Int)
                                    .Parameters("Colli").Direction = ParameterDirection.Input
                                    .Parameters("Colli").Value = Colli

                                    .Parameters.Add("QtCartone", SqlDbType.Int)
                                    .Parameters("QtCartone").Direction = ParameterDirection.Input
                                    .Parameters("QtCartone").Value = QtCartone

                                    .Parameters.Add("NumConfe", SqlDbType.Int)
                                    .Parameters("NumConfe").Direction = ParameterDirection.Input
                                    .Parameters("NumConfe").Value = NumConfe

                                    .Parameters.Add("VolConfe", SqlDbType.Decimal)
                                    .Parameters("VolConfe").Direction = ParameterDirection.Input
                                    ' Volumes, litres and weights share precision 18 and scale 5.
                                    .Parameters("VolConfe").Precision = 18
                                    .Parameters("VolConfe").Scale = 5
                                    .Parameters("VolConfe").Value = VolConfe

                                    .Parameters.Add("QtLitri", SqlDbType.Decimal)
                                    .Parameters("QtLitri").Direction = ParameterDirection.Input
                                    .Parameters("QtLitri").Precision = 18
                                    .Parameters("QtLitri").Scale = 5
                                    .Parameters("QtLitri").Value = QtLitri

                                    .Parameters.Add("PesoLordo", SqlDbType.Decimal)
                                    .Parameters("PesoLordo").Direction = ParameterDirection.Input
                                    .Parameters("PesoLordo").Precision = 18
                                    .Parameters("PesoLordo").Scale = 5
                                    .Parameters("PesoLordo").Value = PesoLordo

                                    .Parameters.Add("PesoNetto", SqlDbType.Decimal)
                                    .Parameters("PesoNetto").Direction = ParameterDirection.Input
                                    .Parameters("PesoNetto").Precision = 18
                                    .Parameters("PesoNetto").Scale = 5
                                    .Parameters("PesoNetto").Value = PesoNetto

                                    .ExecuteNonQuery()

                                End With
                            End Using
                    Next

                    'Invio mail
                    TitoloMessaggio = "Importazione DAA: " & Anno.ToString & "/" & JSeqDoc & "/" & YDoc.ToString & " - " & m_Azienda.RagSoc
                    ' DFat is the integer form built by GetGoDataXmlDaaSync, so the date shows
                    ' here as YYYYMMDD digits, or 0 if the XML date was not in DD/MM/YYYY form.
                    TestoMessaggio = "Il DAA " & Anno.ToString & "/" & JSeqDoc & "/" & YDoc.ToString & " è stato importato regolarmente<br><br>" & _
                                     "Nome file: " & myFileName & "<br>" & _
                                     "Partita IVA: " & PartitaIva & "<br>" & _
                                     "Numero fattura: " & YFat & "<br>" & _
                                     "Data fattura: " & DFat

                Else
                    ' The error branch still reaches the Commit below and still ends with the file
                    ' being deleted.
                    TitoloMessaggio = "ERRORE IMPORTAZIONE DAA - " & m_Azienda.RagSoc
                    TestoMessaggio = "ERRORE IMPORTAZIONE DAA.<br><br>" & _
                                     "Nome file: " & myFileName & "<br>" & _
                                     "Partita IVA: " & PartitaIva & "<br>" & _
                                     "Numero fattura: " & YFat & "<br>" & _
                                     "Data fattura: " & DFat

                End If

                    ' Reached in both branches, so whatever sp_Daa_ImportTes wrote is kept even
                    ' when it returned DocId 0.
                    myTrans.Commit()
                End Using

                ' Sent only after the transaction has committed, so the mail reflects data that
                ' was stored.
                MailSend(m_Azienda, MailSmtpImpDaa, "", MailToImpDaa, "", "", TitoloMessaggio, TestoMessaggio, "", "", 0)


                'cancello il file XML
                System.IO.File.Delete(myFileName)

            Next

        Catch ex As Exception
            m_MeEventLog.WriteEntry("ImportDaaSync (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' XmlItem is late-bound, so the same helper works on the XmlDocument with absolute "//DAA/..."
    ''' paths and on an XmlNode with relative child names. A missing node gives "", and found text
    ''' is trimmed.
    ''' </summary>
    Private Function GetStringXmlDaaSync(ByRef XmlItem As Object, ByVal XmlPath As String) As String
        If XmlItem.SelectSingleNode(XmlPath) Is Nothing Then
            GetStringXmlDaaSync = ""
        Else
            GetStringXmlDaaSync = XmlItem.SelectSingleNode(XmlPath).InnerText.Trim
        End If
    End Function

    ''' <summary>
    ''' Missing, empty or non-numeric text gives 0, so a missing quantity is sent to the database as
    ''' zero.
    ''' </summary>
    Private Function GetIntXmlDaaSync(ByRef XmlItem As Object, ByVal XmlPath As String) As Integer
        Dim myText As String = GetStringXmlDaaSync(XmlItem, XmlPath)
        If String.IsNullOrEmpty(myText) Or Not IsNumeric(myText) Then
            GetIntXmlDaaSync = 0
        Else
            GetIntXmlDaaSync = Convert.ToInt32(myText)
        End If
    End Function

    ''' <summary>
    ''' Turns DD/MM/YYYY text into an integer YYYYMMDD. For day 5, month 7 and year Y the result is
    ''' Y*10000 + 7*100 + 5, which is Y*10000 + 705. Any other length, separator position or
    ''' non-numeric part gives 0; the day and month values are not range-checked.
    ''' </summary>
    Private Function GetGoDataXmlDaaSync(ByRef XmlItem As Object, ByVal XmlPath As String) As Integer
        Dim myText As String = GetStringXmlDaaSync(XmlItem, XmlPath)
        If myText.Length <> 10 Then
            GetGoDataXmlDaaSync = 0
        ElseIf myText.Substring(2, 1) <> "/" Then
            GetGoDataXmlDaaSync = 0
        ElseIf myText.Substring(5, 1) <> "/" Then
            GetGoDataXmlDaaSync = 0
        ElseIf Not IsNumeric(myText.Substring(0, 2)) Then
            GetGoDataXmlDaaSync = 0
        ElseIf Not IsNumeric(myText.Substring(3, 2)) Then
            GetGoDataXmlDaaSync = 0
        ElseIf Not IsNumeric(myText.Substring(6, 4)) Then
            GetGoDataXmlDaaSync = 0
        Else
            GetGoDataXmlDaaSync = Convert.ToInt32(myText.Substring(6, 4)) * 10000 + Convert.ToInt32(myText.Substring(3, 2)) * 100 + Convert.ToInt32(myText.Substring(0, 2))
        End If
    End Function

    ''' <summary>
    ''' Turns HH:MM text into an integer HHMMSS with seconds set to 0. Example: "08:30" gives
    ''' 8*10000 + 30*100 = 83000. Any other shape gives 0.
    ''' </summary>
    Private Function GetGoTimeXmlDaaSync(ByRef XmlItem As Object, ByVal XmlPath As String) As Integer
        Dim myText As String = GetStringXmlDaaSync(XmlItem, XmlPath)
        If myText.Length <> 5 Then
            GetGoTimeXmlDaaSync = 0
        ElseIf myText.Substring(2, 1) <> ":" Then
            GetGoTimeXmlDaaSync = 0
        ElseIf Not IsNumeric(myText.Substring(0, 2)) Then
            GetGoTimeXmlDaaSync = 0
        ElseIf Not IsNumeric(myText.Substring(3, 2)) Then
            GetGoTimeXmlDaaSync = 0
        Else
            GetGoTimeXmlDaaSync = Convert.ToInt32(myText.Substring(0, 2)) * 10000 + Convert.ToInt32(myText.Substring(3, 2)) * 100
        End If
    End Function

    ''' <summary>
    ''' Parses with en-US culture, so a dot is the decimal separator whatever the server's culture;
    ''' "12.5" gives 12.5. Empty or non-numeric text gives 0.
    ''' </summary>
    Private Function GetDecimalXmlDaaSync(ByRef XmlItem As Object, ByVal XmlPath As String) As Decimal
        Dim myText As String = GetStringXmlDaaSync(XmlItem, XmlPath)
        If String.IsNullOrEmpty(myText) Or Not IsNumeric(myText) Then
            GetDecimalXmlDaaSync = 0
        Else
            GetDecimalXmlDaaSync = Convert.ToDecimal(myText, New System.Globalization.CultureInfo("en-US"))
        End If
    End Function

    ''' <summary>
    ''' Used for per-file load failures in ImportDaaSync; it does nothing when no log object was
    ''' supplied.
    ''' </summary>
    Private Sub WriteLogEntry(ByVal Message As String)
        If m_MeEventLog IsNot Nothing Then
            m_MeEventLog.WriteEntry(Message)
        End If
    End Sub


End Class
