' Runs three background jobs for one company: it prints the queued documents, it asks the database
' whether a service is due, and it runs the scheduled warehouse export and import jobs and mails a
' report on each. Every database step calls a stored procedure on the company's connection string.
' StampaDocumentiBackGround first reads the spool settings and removes error rows. It then starts
' an external print program once for each queue row, deletes that row, and sends the mails it
' collected after the loop. CheckExecService and ModulaWmsCheckExec pass the current date and time
' to the database and return its yes/no answer. ModulaWmsJobs uses that answer to run each job
' code in a fixed order. Most steps catch their exceptions and write them to the event log.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports System.Diagnostics
Imports System.ServiceProcess
Imports GoPlusDogane.Documento


Partial Public Class GoPlusService
    Inherits ServiceBase


#Region "Stampa in BackGround"
    ''' <summary>
    ''' Processes the background print queue of one company. Automatic rows are sent to the print
    ''' program with the row's printer. Manual rows are printed to a PDF under
    ''' PathDocPdf\Anno\JSeqDoc and can be mailed. Any exception is logged and stops the queue,
    ''' leaving the remaining rows for the next call; mails already queued are still sent.
    ''' </summary>
    Private Sub StampaDocumentiBackGround(ByRef Azienda As GoAzienda)

        ' Holds one GoMailMessage for each manual row that has a recipient. It is filled during
        ' the loop and read only after the queue reader and its connection are closed.
        Dim MailMessages As New Collection
        ' These three settings come from the first row of sp_ParamSbp_Key. If that procedure
        ' returns no row, they stay empty.
        Dim UtenteSpool As String = ""
        Dim PrinterSpool As String = ""
        Dim PathDocPdf As String = ""
        Try

            '/*--------------------------------------------------------
            '/* Legge utente e stampante di spool e percorso documenti
            '/*--------------------------------------------------------
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' Only the first row returned is used. When there is none, all three settings stay
                ' empty and the method returns at the check below without logging anything.
                Using cmd As New SqlCommand("sp_ParamSbp_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout
                    Dim myReader As SqlDataReader = cmd.ExecuteReader()
                    If myReader.Read Then
                        UtenteSpool = myReader.Item("UtentePdf").ToString.Trim
                        PrinterSpool = myReader.Item("PrinterPdf").ToString.Trim
                        PathDocPdf = myReader.Item("PathDocPdf").ToString.Trim
                    End If
                    myReader.Close()
                End Using
            End Using

            '/* Se non c'è stampante connessa con pdf esce 
            If String.IsNullOrEmpty(UtenteSpool) And String.IsNullOrEmpty(PrinterSpool) And String.IsNullOrEmpty(PathDocPdf) Then Exit Sub
            ' This check is reached only when at least one setting is filled. Missing values are
            ' checked in the order user, printer, path, and only the first missing one is logged
            ' before the method returns.
            If String.IsNullOrEmpty(UtenteSpool) Then
                EventLog.WriteEntry("StampaDocumentiBackGround  (" + Azienda.NomeDb + ") - Utente non definito")
                Exit Sub
            End If
            If String.IsNullOrEmpty(PrinterSpool) Then
                EventLog.WriteEntry("StampaDocumentiBackGround  (" + Azienda.NomeDb + ") - Stampante non definita")
                Exit Sub
            End If
            If String.IsNullOrEmpty(PathDocPdf) Then
                EventLog.WriteEntry("StampaDocumentiBackGround  (" + Azienda.NomeDb + ") - Percorso documenti non definito")
                Exit Sub
            End If

            '/*--------------------------------------------------------
            '/* Tabella stampe automatiche in BkGround
            '/* -> Elimina eventuali record di errori
            '/*--------------------------------------------------------
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' This call takes no parameters and runs once per call, before any queue row is
                ' read.
                Using cmd As New SqlCommand("sp_DocSbp_DelErr", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            '/*--------------------------------------------------------
            '/* Controllo esistenza della cartella documenti
            '/*--------------------------------------------------------
            If Not Directory.Exists(PathDocPdf) Then Directory.CreateDirectory(PathDocPdf)

            '/*--------------------------------------------------------
            '/* Tabella stampe automatiche in BkGround
            '/*--------------------------------------------------------
            Try
            ' The reader below stays open on this connection for the whole loop. For this reason
            ' the delete for each row opens its own connection, cn1. SqlClient rejects a second
            ' command on a connection that has an open reader unless multiple active result sets
            ' are enabled.
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_DocSbp_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout
                    Dim myReader As SqlDataReader = cmd.ExecuteReader()
                    Do While myReader.Read
                        ' Only the manual branch uses the trimmed value. The automatic branch
                        ' reads FileFrs again without trimming it.
                        Dim SourceFile As String = myReader.Item("FileFrs").ToString.Trim
                        ' Chooses the branch. True sends the document to the printer named on the
                        ' row. False renders a PDF into the documents folder, using the spool
                        ' printer from the settings.
                        Dim StDocAuto As Boolean = myReader.Item("StDocAuto")
                        Dim ProcessArguments As String = ""
                        Dim myProcess As Process = Nothing
                        Dim DocFullPath As String

                        If StDocAuto Then

                            '/*--------------------------------------------------------
                            '/* Stampa Automatica: stampa lista passata come argomento
                            '/*--------------------------------------------------------
                            If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 1A - " + myReader.Item("TpDoc").ToString + "/" + myReader.Item("DocId").ToString + " - (" + PrinterSpool + ")")
                            ' The fields are positional and separated by commas: caller tag, mode
                            ' SDS, debug flag 1 or 0, company, spool user, the row's PrinterName,
                            ' FileFrs, TpDoc and DocId. They are not quoted, so no value may
                            ' contain a comma.
                            ProcessArguments = "GoPlusRemoteService,SDS," + IIf(m_Debug = True, "1", "0") + "," + Azienda.Azienda + "," + UtenteSpool + "," + myReader.Item("PrinterName").ToString + "," + myReader.Item("FileFrs").ToString + "," + myReader.Item("TpDoc").ToString + "," + myReader.Item("DocId").ToString
                            myProcess = New Process
                            ' With UseShellExecute False and CreateNoWindow True, the print
                            ' program runs without a console window.
                            With myProcess.StartInfo
                                .FileName = "GoPlusPrintApp.exe"
                                .WorkingDirectory = My.Application.Info.DirectoryPath
                                .Arguments = ProcessArguments
                                .CreateNoWindow = True
                                .UseShellExecute = False
                            End With

                            If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 2A - ProcessArguments - " + myProcess.StartInfo.Arguments)
                            myProcess.Start()
                            ' WaitForExit returns after at most 9000 ms. If the program is still
                            ' running, it is killed, and the row is still deleted further down, so
                            ' this call does not print it again.
                            myProcess.WaitForExit(9000)     'Aspetto 9 secondi
                            If Not myProcess.HasExited Then myProcess.Kill()     'Uccido il processo nel caso non sia terminato
                            myProcess.Close()
                            If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 3A - Close process")

                        Else

                            '/*--------------------------------------------------------
                            '/* Stampa manuale: stampa pdf su cartella
                            '/*--------------------------------------------------------
                            DocFullPath = Path.Combine(PathDocPdf, myReader.Item("Anno").ToString)
                            If Not Directory.Exists(DocFullPath) Then Directory.CreateDirectory(DocFullPath)
                            DocFullPath = Path.Combine(DocFullPath, myReader.Item("JSeqDoc").ToString.Trim)
                            If Not Directory.Exists(DocFullPath) Then Directory.CreateDirectory(DocFullPath)
                            ' The IIf gives the trimmed prefix, or an empty string when there is
                            ' none. For example, with PrefFile P_, JSeqDoc FT and YDoc 123, the
                            ' file name is P_ followed by the Anno value, then FT, then
                            ' 000000123.pdf. PadLeft(9) adds leading spaces up to 9 characters,
                            ' and Replace then turns every space into a zero. A YDoc longer than 9
                            ' characters is kept whole.
                            DocFullPath = Path.Combine(DocFullPath, IIf(myReader.Item("PrefFile").ToString.Trim <> "", myReader.Item("PrefFile").ToString.Trim, "") _
                                                                    + myReader.Item("Anno").ToString _
                                                                    + myReader.Item("JSeqDoc").ToString.Trim _
                                                                    + myReader.Item("YDoc").ToString.PadLeft(9).Replace(" ", "0") + ".pdf")

                            '/*--------------------------------------------------------
                            '/* File in uso
                            '/*--------------------------------------------------------
                            If FileInUse(DocFullPath) Then
                                ' When the PDF is busy, nothing is printed or mailed for this row.
                                ' The row is still deleted at Phase 4.
                                If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround - File in uso (" + Azienda.NomeDb + ") - " + myReader.Item("TpDoc").ToString + "/" + myReader.Item("DocId").ToString + " - (" + DocFullPath + "/" + PrinterSpool + ")")

                            Else
                                '/*--------------------------------------------------------
                                '/* File non in uso - Lancio processo esterno per la stampa
                                '/*--------------------------------------------------------
                                If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 1B - " + myReader.Item("TpDoc").ToString + "/" + myReader.Item("DocId").ToString + " - (" + DocFullPath + "/" + PrinterSpool + ")")

                                '/*--------------------------------------------------------
                                '/* Verifica se il file esiste e lo elimina
                                '/*--------------------------------------------------------
                                If File.Exists(DocFullPath) Then File.Delete(DocFullPath)

                                '/*--------------------------------------------------------
                                '/* Stampa Manuale: va stampato su cartella
                                '/*--------------------------------------------------------
                                ProcessArguments = "GoPlusService,SBP," + IIf(m_Debug = True, "1", "0") + "," + Azienda.Azienda + "," + UtenteSpool + "," + DocFullPath + "," + PrinterSpool + "," + SourceFile + "," + myReader.Item("TpDoc").ToString + "," + myReader.Item("DocId").ToString
                                myProcess = New Process
                                With myProcess.StartInfo
                                    .FileName = "GoPlusPrintApp.exe"
                                    .WorkingDirectory = My.Application.Info.DirectoryPath
                                    .Arguments = ProcessArguments
                                    .CreateNoWindow = True
                                    .UseShellExecute = False
                                End With

                                If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 2B - ProcessArguments - " + myProcess.StartInfo.Arguments)
                                myProcess.Start()
                                ' The 9000 ms limit applies here too. The code queues the mail
                                ' below whether or not the process finished, and it does not check
                                ' that the PDF exists.
                                myProcess.WaitForExit(9000)     'Aspetto 9 secondi
                                If Not myProcess.HasExited Then myProcess.Kill()     'Uccido il processo nel caso non sia terminato
                                myProcess.Close()
                                If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 3B - Close process")

                                '/* Se richiesto il documento in allegato neella mail
                                If Not String.IsNullOrEmpty(myReader.Item("MailTo").ToString.Trim) Or Not String.IsNullOrEmpty(myReader.Item("MailCc").ToString.Trim) Or Not String.IsNullOrEmpty(myReader.Item("MailCcn").ToString.Trim) Then
                                    ' CInt converts DocId, so the column must hold a value that
                                    ' can become an Integer. If the conversion fails, the inner
                                    ' Catch ends the loop.
                                    MailMessages.Add(New GoMailMessage(myReader.Item("MailFrom").ToString.Trim, myReader.Item("MailTo").ToString.Trim, myReader.Item("MailCc").ToString.Trim, myReader.Item("MailCcn").ToString.Trim, myReader.Item("MailObj").ToString.Trim, myReader.Item("MailMsg").ToString.Trim, DocFullPath, myReader.Item("TpDoc").ToString.Trim, CInt(myReader.Item("DocId"))))
                                End If
                            End If
                        End If

                        If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 4")

                        '/*--------------------------------------------------------
                        '/* Delete riga sqlSpool
                        '/*--------------------------------------------------------
                        Using cn1 As New SqlConnection(Azienda.ConnectionStringAzienda)
                            cn1.Open()
                            ' SpoolId is read from the open reader, so this delete has to run
                            ' before myReader.Read moves on to the next row.
                            Using cmd1 As New SqlCommand("sp_DocSbp_Del", cn1)
                                cmd1.CommandType = CommandType.StoredProcedure
                                cmd1.CommandTimeout = Azienda.CommandTimeout
                                With cmd1
                                    .Parameters.Add("SpoolId", SqlDbType.Int)
                                    .Parameters("SpoolId").Direction = ParameterDirection.Input
                                    .Parameters("SpoolId").Value = myReader.Item("SpoolId")
                                    .ExecuteNonQuery()
                                End With
                            End Using
                        End Using
                        If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 5")
                    Loop
                    myReader.Close()
                End Using
            End Using
            Catch ex As Exception
                EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Errore " + ex.Message)
            End Try
            If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Phase 6")

            '/*--------------------------------------------------------
            '/* Invio mail 
            '/*--------------------------------------------------------
            For Each objMail As Object In MailMessages
                Dim myGoMailMessage As GoMailMessage = objMail
                If m_Debug Then EventLog.WriteEntry("StampaDocumentiBackground (" + Azienda.NomeDb + ") - SendMessages (" + Azienda.NomeDb + ") - MailSend - To=" + myGoMailMessage.MailTo + " - FileName=" + myGoMailMessage.FileName)
                MailSend(Azienda, "", myGoMailMessage.MailFrom, myGoMailMessage.MailTo, myGoMailMessage.MailCc, myGoMailMessage.MailCcn, myGoMailMessage.MailObj, myGoMailMessage.MailMsg, myGoMailMessage.FileName, myGoMailMessage.TpDoc, myGoMailMessage.DocId)
            Next
            MailMessages.Clear()

        Catch ex As Exception
            ' This outer Catch covers the settings read, the error cleanup, the folder creation
            ' and the mail sending. An exception thrown by MailSend stops the mails that are still
            ' unsent.
            EventLog.WriteEntry("StampaDocumentiBackGround (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

    End Sub
#End Region

#Region "Service Spool Print"
    ''' <summary>
    ''' Asks sp_MailServicePlan_CheckExec whether ServiceId is due at the current date and time, and
    ''' returns the ExecService output parameter. If the connection or the call fails, the error is
    ''' logged and 0 is returned.
    ''' </summary>
    Private Function CheckExecService(ByRef Azienda As GoAzienda, ByVal ServiceId As Short) As Short
        Dim RetVal As Short = 0
        Try
            ' DateNow has the form yyyymmdd and TimeNow has the form hhmm. For example, 14:07
            ' gives 1407. Both are read from the same moment.
            Dim Adesso As DateTime = Now
            Dim DateNow As Integer = DateToGoData(Adesso)
            Dim TimeNow As Integer = (Adesso.Hour * 100) + Adesso.Minute

            ' A new connection is opened and closed on each call, so every check uses a fresh read
            ' of the schedule.
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_MailServicePlan_CheckExec", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout
                    With cmd
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServiceId
                        .Parameters.Add("DateNow", SqlDbType.Int)
                        .Parameters("DateNow").Direction = ParameterDirection.Input
                        .Parameters("DateNow").Value = DateNow
                        .Parameters.Add("TimeNow", SqlDbType.Int)
                        .Parameters("TimeNow").Direction = ParameterDirection.Input
                        .Parameters("TimeNow").Value = TimeNow
                        .Parameters.Add("ExecService", SqlDbType.SmallInt)
                        .Parameters("ExecService").Direction = ParameterDirection.Output
                        .ExecuteNonQuery()
                        ' The SmallInt output is assigned to a Short. Its meaning is whatever
                        ' value the stored procedure writes.
                        RetVal = .Parameters("ExecService").Value
                    End With
                End Using
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("CheckExecService  (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try

        Return RetVal

    End Function

#End Region

#Region "Modula Wms"
    ''' <summary>
    ''' Each job code is checked and then run in turn, in this order, on the calling thread. Each
    ''' check makes its own database call with its own current time. CHKGIA goes to ModulaWmsChkGia,
    ''' and every other code goes to ModulaWmsExportImport.
    ''' </summary>
    Private Sub ModulaWmsJobs(ByRef Azienda As GoAzienda)
        If ModulaWmsCheckExec(Azienda, "EXPART") Then ModulaWmsExportImport(Azienda, "EXPART")
        If ModulaWmsCheckExec(Azienda, "EXPUBI") Then ModulaWmsExportImport(Azienda, "EXPUBI")
        If ModulaWmsCheckExec(Azienda, "IMPUBI") Then ModulaWmsExportImport(Azienda, "IMPUBI")
        If ModulaWmsCheckExec(Azienda, "IMPMOV") Then ModulaWmsExportImport(Azienda, "IMPMOV")
        If ModulaWmsCheckExec(Azienda, "SOSCOD") Then ModulaWmsExportImport(Azienda, "SOSCOD")
        If ModulaWmsCheckExec(Azienda, "CHKGIA") Then ModulaWmsChkGia(Azienda)
    End Sub
    ''' <summary>
    ''' Reads the report mail settings for TpJob and runs the one stored procedure that matches the
    ''' code. It records start and end times and then mails a report. If the code matches no Case,
    ''' nothing runs, and a report that says the job succeeded is still sent when mail is set up.
    ''' </summary>
    Private Sub ModulaWmsExportImport(ByRef Azienda As GoAzienda, ByVal TpJob As String)
        Dim MailFrom As String = ""
        Dim MailTo As String = ""
        Dim MailObj As String = ""
        Dim MailMsg As String = ""
        Dim ProcStart As Integer = 0
        Dim ProcEnd As Integer = 0
        Dim ProcError As String = ""
        If m_Debug Then EventLog.WriteEntry("ModulaWmsExportImport (" + Azienda.NomeDb + ") - Start")
        ' DateNow is taken once at the start and later fills the [DATA] placeholder.
        Dim DateNow As Integer = DateToGoData(Now)
        Try
            '/*-----------------------------------------------------------
            '/* Legge la mail di Report
            '/*-----------------------------------------------------------
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_ModulaWmsJobs_KeyExt", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The settings read uses a fixed 30 second timeout. The job procedures below
                    ' use the company's CommandTimeout instead.
                    cmd.CommandTimeout = 30
                    With cmd
                        .Parameters.Add("TpJob", SqlDbType.VarChar, 6)
                        .Parameters("TpJob").Direction = ParameterDirection.Input
                        .Parameters("TpJob").Value = TpJob
                        Dim myReader As SqlDataReader = .ExecuteReader()
                        If myReader.Read Then
                            MailFrom = myReader.Item("MailFrom").ToString.Trim
                            MailTo = myReader.Item("MailTo").ToString.Trim
                            MailObj = myReader.Item("MailObj").ToString.Trim
                            MailMsg = myReader.Item("MailMsg").ToString.Trim
                        End If
                        myReader.Close()
                    End With
                End Using
            End Using
            ' ProcStart is taken after the settings read, so the start and end times bracket only
            ' the job procedure.
            ProcStart = DateToGoTimeLong(Now)
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' Each Case runs exactly one procedure on the shared connection. If a code is
                ' added to ModulaWmsJobs, a Case for it must be added here too.
                Select Case TpJob
                    Case "EXPART"
                        Using cmd As New SqlCommand("sp_ModulaWms_ExpArt", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = Azienda.CommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                    Case "EXPUBI"
                        Using cmd As New SqlCommand("sp_ModulaWms_ExpUbi", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = Azienda.CommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                    Case "IMPUBI"
                        Using cmd As New SqlCommand("sp_ModulaWms_ImpUbi", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = Azienda.CommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                    Case "IMPMOV"
                        Using cmd As New SqlCommand("sp_ModulaWms_ImpMov", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = Azienda.CommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                    Case "SOSCOD"
                        Using cmd As New SqlCommand("sp_ModulaWms_SosCod", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = Azienda.CommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                End Select
            End Using

            ' ProcEnd is set only when the job succeeds. After an exception it stays 0, and
            ' [PROCEND] is formatted from that 0.
            ProcEnd = DateToGoTimeLong(Now)
            If m_Debug Then EventLog.WriteEntry("ModulaWmsExportImport (" + Azienda.NomeDb + ") - OK")

        Catch ex As Exception
            ' The exception message is kept so that the report can say ERRORE followed by the
            ' cause.
            ProcError = ex.Message
            EventLog.WriteEntry("ModulaWmsExportImport (" + Azienda.NomeDb + ") - Errore " + ProcError)
        End Try

        ' Both the sender and the recipient must be set. If the settings read failed, they stay
        ' empty and no report is sent. This block is outside the Try, so an exception thrown here
        ' goes to the caller.
        If MailFrom <> "" And MailTo <> "" Then
            Dim myGoReport As New GoMailReport.GoMailReport
            If ProcError = "" Then
                ProcError = "PROCEDURA TERMINATA REGOLARMENTE"
            Else
                ProcError = "ERRORE: " & ProcError
            End If
            ' The placeholders are replaced only in the message template. The subject is used
            ' unchanged.
            MailMsg = MailMsg.Replace("[DATA]", myGoReport.GoDataToText(DateNow))
            MailMsg = MailMsg.Replace("[PROCSTART]", myGoReport.GoTimeLongToText(ProcStart))
            MailMsg = MailMsg.Replace("[PROCEND]", myGoReport.GoTimeLongToText(ProcEnd))
            MailMsg = MailMsg.Replace("[PROCERR]", ProcError)
            myGoReport.Title = MailObj
            myGoReport.Message = MailMsg
            ' ReportHtmlStart and ReportHtmlEnd are called in this order before HtmlText is read
            ' as the mail body.
            With myGoReport
                .ReportHtmlStart()
                .ReportHtmlEnd()
            End With
            ' The report goes without Cc, Bcc or attachment, with an empty document type and
            ' document id 0.
            MailSend(Azienda, "", MailFrom, MailTo, "", "", MailObj, myGoReport.HtmlText, "", "", 0)
        End If
    End Sub
    ''' <summary>
    ''' Reads the CHKGIA mail settings, then builds an HTML table from sp_ModulaWms_QueryEsi. It
    ''' mails the table only when the query returns at least one row.
    ''' </summary>
    Private Sub ModulaWmsChkGia(ByRef Azienda As GoAzienda)
        Dim MailFrom As String = ""
        Dim MailTo As String = ""
        Dim MailObj As String = ""
        Dim MailMsg As String = ""
        Try
            If m_Debug Then EventLog.WriteEntry("ModulaWmsChkGia (" + Azienda.NomeDb + ") - Start")
            Dim DateNow As Integer = DateToGoData(Now)
            '/*-----------------------------------------------------------
            '/* Legge la mail di Report
            '/*-----------------------------------------------------------
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_ModulaWmsJobs_KeyExt", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 30
                    With cmd
                        .Parameters.Add("TpJob", SqlDbType.VarChar, 6)
                        .Parameters("TpJob").Direction = ParameterDirection.Input
                        .Parameters("TpJob").Value = "CHKGIA"
                        Dim myReader As SqlDataReader = .ExecuteReader()
                        If myReader.Read Then
                            MailFrom = myReader.Item("MailFrom").ToString.Trim
                            MailTo = myReader.Item("MailTo").ToString.Trim
                            MailObj = myReader.Item("MailObj").ToString.Trim
                            MailMsg = myReader.Item("MailMsg").ToString.Trim
                        End If
                        myReader.Close()
                    End With
                End Using
            End Using
            ' Only MailTo is required here. MailFrom is read but not passed on, because MailSend
            ' below receives an empty sender.
            If MailTo = "" Then Exit Sub

            Dim myGoReport As New GoMailReport.GoMailReport
            ' Unlike ModulaWmsExportImport, this method replaces [DATA] in the subject as well as
            ' in the message.
            MailObj = MailObj.Replace("[DATA]", myGoReport.GoDataToText(DateNow))
            MailMsg = MailMsg.Replace("[DATA]", myGoReport.GoDataToText(DateNow))
            ' The report runs its query through the service-level m_ConnectionString, with
            ' DataBaseName set to the company database. It does not use the company's own
            ' connection string.
            myGoReport.ConnectionString = m_ConnectionString
            myGoReport.DataBaseName = Azienda.NomeDb
            myGoReport.Title = MailObj
            myGoReport.Message = MailMsg
            myGoReport.TableWidth = "1200px"
            ' The six column widths add up to 100 percent (20, 40, 5, 5, 15 and 15). The first
            ' argument of each column is the name of the field it reads from the query result.
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Cod.articolo", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, ""))
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "40%", GoMailReport.GoMailReportColumn.eVarType.VarString, ""))
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Marca", "Marca", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, ""))
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, ""))
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEsi", "Esistenza gestionale", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True))
            myGoReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtWms", "Esistenza Modula", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True))
            ' The query text is fixed: three empty strings and 1 are passed to the stored
            ' procedure.
            myGoReport.Query = "sp_ModulaWms_QueryEsi '', '', '', 1"
            myGoReport.ReportHtmlExecuteQuery()
            ' If the query returns no rows, nothing is mailed.
            If myGoReport.QueryHtmlRowsCount <> 0 Then MailSend(Azienda, "", "", MailTo, "", "", MailObj, myGoReport.HtmlText, "", "", 0)
            If m_Debug Then EventLog.WriteEntry("ModulaWmsChkGia (" + Azienda.NomeDb + ") - OK")
        Catch ex As Exception
            EventLog.WriteEntry("ModulaWmsChkGia (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Works like CheckExecService, but for a TpJob code. It sends TimeNow in the DateToGoTimeLong
    ''' form and reads a Bit output. After an error it returns False, so the job is skipped on this
    ''' call.
    ''' </summary>
    Private Function ModulaWmsCheckExec(ByRef Azienda As GoAzienda, ByVal TpJob As String) As Boolean
        Dim RetVal As Boolean = False
        Try
            ' Now is read once, so the date and the time come from the same moment. Two separate
            ' reads near midnight could pair the new date with the old day's time.
            Dim Adesso As DateTime = Now
            Dim DateNow As Integer = DateToGoData(Adesso)
            Dim TimeNow As Integer = DateToGoTimeLong(Adesso)

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_ModulaWms_CheckExec", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout
                    With cmd
                        .Parameters.Add("TpJob", SqlDbType.VarChar, 6)
                        .Parameters("TpJob").Direction = ParameterDirection.Input
                        .Parameters("TpJob").Value = TpJob
                        .Parameters.Add("DateNow", SqlDbType.Int)
                        .Parameters("DateNow").Direction = ParameterDirection.Input
                        .Parameters("DateNow").Value = DateNow
                        .Parameters.Add("TimeNow", SqlDbType.Int)
                        .Parameters("TimeNow").Direction = ParameterDirection.Input
                        .Parameters("TimeNow").Value = TimeNow
                        .Parameters.Add("ExecJob", SqlDbType.Bit)
                        .Parameters("ExecJob").Direction = ParameterDirection.Output
                        .ExecuteNonQuery()
                        ' The Bit output is converted to the Boolean that ModulaWmsJobs uses to
                        ' decide whether to run the job.
                        RetVal = .Parameters("ExecJob").Value
                    End With
                End Using
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("ModulaWmsCheckExec (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
        Return RetVal
    End Function
#End Region

End Class
