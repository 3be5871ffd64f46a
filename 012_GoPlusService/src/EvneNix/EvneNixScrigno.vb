' Imports fixed-width accounting export files, found in one folder per hotel code, into the
' company database through staging rows keyed by a host id, then mails HTML reports of the
' outcome. ImportFilesContabili reads the import path and mail settings, lists the hotel codes,
' and passes each .txt file that FileInUse does not report as busy to ImportFileContabile, oldest
' first. ImportFileContabile archives a copy and clears this host's staging rows. It stores every
' "RI" record, runs a checking pass, and runs an importing pass only when the check reported
' nothing, mailing a report per pass. GetScrignoData and GetScrignoNumero turn record text into
' integer dates and Decimal amounts. The source file and the staging rows are removed at the end
' of each file.
Imports GoPlusService
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports GoMailReport
Imports System.Globalization

Namespace Global.EvneNix
''' <summary>
''' Holds per-company settings given at construction plus three settings loaded by
''' ImportFilesContabili. ImportFileContabile relies on those loaded values for the import path and
''' mail, so it is only reached after they are read.
''' </summary>
Public Class EvneNixScrigno

    ''' <summary>
    ''' Supplies the connection strings, command timeout, database name and company name used by
    ''' every query, log entry and report title.
    ''' </summary>
    Private m_Azienda As GoAzienda
    Private m_DirProgrammi As String
    Private m_Debug As Boolean
    ''' <summary>
    ''' Late-bound logger: any object with a WriteEntry(String) method works. Nothing disables
    ''' logging, and both Catch blocks check for it before writing.
    ''' </summary>
    Private m_MeEventLog As Object
    ''' <summary>
    ''' Root folder that holds one subfolder per hotel code. It is reloaded from sp_ParamScr_Key on
    ''' each ImportFilesContabili call.
    ''' </summary>
    Private m_PathImport As String
    ''' <summary>
    ''' Sender and recipient passed to MailSend for every report. They start empty and are
    ''' overwritten from the parameter row.
    ''' </summary>
    Private m_SmtpUser As String
    Private m_MailTo As String

    ''' <summary>
    ''' Only stores its arguments and does no database or file work. The import path and mail
    ''' settings stay unset until ImportFilesContabili runs.
    ''' </summary>
    Public Sub New(ByRef mAzienda As GoAzienda, ByVal mDirProgrammi As String, ByVal mDebug As Boolean, ByRef mMeEventLog As Object)
        m_Azienda = mAzienda
        m_DirProgrammi = mDirProgrammi
        m_Debug = mDebug
        m_MeEventLog = mMeEventLog
        m_SmtpUser = ""
        m_MailTo = ""
    End Sub

    ''' <summary>
    ''' Entry point. It loads settings and collects all hotel codes while one connection is open,
    ''' then closes it before touching the file system, so no connection stays open while files are
    ''' imported (each import opens its own).
    ''' </summary>
    Public Sub ImportFilesContabili()
        Try
            ' Hotel codes are gathered into a list first so the reader and connection can be
            ' closed before any file is processed.
            Dim l_Hotels As New List(Of String)
            Dim l_DirectoryInfo As DirectoryInfo

            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                l_SqlConnectionAz.Open()

                Using l_SqlCommand As New SqlCommand("sp_ParamScr_Key", l_SqlConnectionAz)
                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure

                    Dim l_SqlDataReader As SqlDataReader

                    l_SqlDataReader = l_SqlCommand.ExecuteReader
                    ' Only the first row is used. With no row, the three settings keep what they
                    ' held before, which for the mail fields is the empty string set in the
                    ' constructor.
                    If l_SqlDataReader.Read Then
                        m_PathImport = l_SqlDataReader("PathImport").ToString.Trim
                        m_SmtpUser = l_SqlDataReader("SmtpUser").ToString.Trim
                        m_MailTo = l_SqlDataReader("MailTo").ToString.Trim
                    End If
                    l_SqlDataReader.Close()

                End Using

                ' Codes come back sorted, so hotel folders are visited in JTab order.
                Using l_SqlCommand As New SqlCommand("SELECT JTab FROM ScrignoHotel ORDER BY JTab", l_SqlConnectionAz)
                    l_SqlCommand.CommandType = CommandType.Text
                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout
                    l_SqlCommand.ExecuteNonQuery()

                    Dim l_SqlDataReader = l_SqlCommand.ExecuteReader
                    While l_SqlDataReader.Read
                        ' Codes are used untrimmed as folder names under the import path.
                        l_Hotels.Add(l_SqlDataReader("JTab").ToString)
                    End While
                    l_SqlDataReader.Close()

                End Using
            End Using
            For Each l_Hotel As String In l_Hotels
                ' A hotel with no matching subfolder under the import path is skipped without a
                ' message.
                If Directory.Exists(Path.Combine(m_PathImport, l_Hotel)) Then

                    l_DirectoryInfo = New DirectoryInfo(Path.Combine(m_PathImport, l_Hotel))

                    ' Only .txt files directly in the hotel folder are taken. The year subfolders
                    ' that ImportFileContabile fills with archived copies are not searched, so
                    ' archived copies are never picked up again.
                    Dim files As FileInfo() = l_DirectoryInfo.GetFiles("*.txt", SearchOption.TopDirectoryOnly)

                    ' Sort by LastWriteTime
                    Array.Sort(files, Function(fi1, fi2) fi1.LastWriteTime.CompareTo(fi2.LastWriteTime))

                    ' After the sort, older files are handled first. A file reported as in use is
                    ' not touched or deleted, so it is picked up again on a later call.
                    For Each l_FileInfo As FileInfo In files
                        Dim l_FileImport As String = l_FileInfo.FullName
                        If Not FileInUse(l_FileImport) Then
                            ' ImportFileContabile catches and logs its own exceptions, so one
                            ' failing file does not stop the remaining files or hotels.
                            Call ImportFileContabile(l_FileImport)
                        End If
                    Next

                End If
            Next


        Catch ex As Exception
            ' Reached only for failures outside ImportFileContabile, such as the settings or hotel
            ' queries or listing a folder. The remaining hotels are then not processed on this
            ' call.
            If m_MeEventLog IsNot Nothing Then m_MeEventLog.WriteEntry("Scrigno-ImportazioneFilesContabili (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles one file in order: archive a copy, clear staging, store each RI record, run a
    ''' checking pass and possibly an importing pass, mail the reports, then delete the file and the
    ''' staging rows. Steps that depend on staging must keep this order, because every procedure
    ''' works on the rows stored under the same host id.
    ''' </summary>
    Private Sub ImportFileContabile(ByVal FileImport As String)
        Try
            Dim l_Riga As String = ""
            Dim l_ErrLog As String = ""
            Dim l_ErrMailToSendExist As Boolean = False

            ' Fields of the current RI record. Each one is reassigned for every record, so no
            ' value carries over from the previous line.
            Dim l_JHotel As String = ""
            Dim l_DReg As Integer
            Dim l_CodOpe As String = ""
            Dim l_Ydoc As String = ""
            Dim l_DDoc As Integer = 0
            Dim l_CodDoc As String = ""
            Dim l_TotMov As Decimal = 0

            ' Five slots each (indices 0 to 4), filled from five consecutive fixed-width columns
            ' and sent as the parameters numbered 1 to 5.
            Dim l_CodIva(4) As String
            Dim l_TotIva(4) As Decimal
            Dim l_CodPag(4) As String
            Dim l_TotPag(4) As Decimal

            Dim l_Note As String = ""
            Dim l_ClienteCognome As String = ""
            Dim l_ClienteNome As String = ""
            Dim l_ClienteRagSoc As String = ""
            Dim l_ClienteIndirizzo As String = ""
            Dim l_ClienteCAP As String = ""
            Dim l_ClienteCitta As String = ""
            Dim l_ClienteNazione As String = ""
            Dim l_ClientePartitaIva As String = ""
            Dim l_ClienteCodiceFiscale As String = ""

            Dim l_NumCaparra As String = ""

            ' The host id keys every staging row written and read in this method, and every
            ' staging procedure below receives it.
            Dim l_HostId As String = GetHostId(m_Azienda)
            Dim l_DirectoryName As String = Path.GetDirectoryName(FileImport)
            ' The archive folder is named after the current year at import time, not after any
            ' year found in the file.
            Dim l_DirectoryName_Year As String = Path.Combine(l_DirectoryName, Now.Year.ToString)
            Dim l_FileImportElab As String = Path.Combine(l_DirectoryName_Year, Path.GetFileName(FileImport))

            If Not Directory.Exists(l_DirectoryName_Year) Then Directory.CreateDirectory(l_DirectoryName_Year)
            ' Removing an earlier copy with the same name first makes the archive always hold the
            ' latest processed version of that file name.
            If File.Exists(l_FileImportElab) Then File.Delete(l_FileImportElab)
            ' The copy is made before any parsing, so the archive keeps the file even when the
            ' import later fails or is rejected. The original is deleted only at the end.
            FileCopy(FileImport, l_FileImportElab)

            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                l_SqlConnectionAz.Open()

                ' Clears staging rows left for this host by an earlier call that stopped with an
                ' exception before reaching its own final delete.
                Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Del", l_SqlConnectionAz)
                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                    With l_SqlCommand.Parameters.Add("HostId", SqlDbType.Char, 12)
                        .Direction = System.Data.ParameterDirection.Input
                        .Value = l_HostId
                    End With

                    l_SqlCommand.ExecuteNonQuery()
                End Using
            End Using

            ' Critical errors found while reading are collected here and reported first in the
            ' checking pass. They do not stop the reading of further lines.
            Dim l_ErrLogList As New List(Of String)
            Dim l_RigaNum As Integer = 0
            Dim l_StreamReader As StreamReader
            ' The offsets below count decoded characters, so the 1008-character test depends on
            ' the file decoding under Encoding.Default to that many characters per line.
            l_StreamReader = My.Computer.FileSystem.OpenTextFileReader(FileImport, System.Text.Encoding.Default)
            Try
            Do
                l_RigaNum += 1
                ' l_RigaNum counts physical lines from 1 and is used only in the critical error
                ' message.
                l_Riga = l_StreamReader.ReadLine
                If l_Riga Is Nothing Then
                    Exit Do

                    ' recupero le informazioni sul file
                    ' -------------------------------------------------------------------------------------
                ElseIf l_Riga.Length <> 1008 Then
                    ' Any line that is not exactly 1008 characters, including a blank one, is not
                    ' parsed. Only a message with its line number is kept, and reading continues.
                    l_ErrLogList.Add("ERRORE CRITICO - LUNGHEZZA RECORD ERRATA - RIGA FILE: " & l_RigaNum.ToString)

                ElseIf l_Riga.Substring(0, 2) = "RI" Then
                    ' Only records starting with RI are stored. Lines of the right length with any
                    ' other prefix are skipped without a message.
                    l_ErrLog = ""
                    ' Zero-based fixed offsets: for example, the hotel code occupies characters 16
                    ' to 25 and the two dates are 10-character texts at 41 and 56. Characters
                    ' between the fields read here are ignored.
                    l_JHotel = l_Riga.Substring(16, 10).Trim
                    ' A date that is not shaped like dd/mm/yyyy becomes 0 instead of failing (see
                    ' GetScrignoData).
                    l_DReg = GetScrignoData(l_Riga.Substring(41, 10))
                    l_CodOpe = l_Riga.Substring(51, 5).Trim
                    l_DDoc = GetScrignoData(l_Riga.Substring(56, 10))
                    l_CodDoc = l_Riga.Substring(66, 5).Trim
                    l_Ydoc = l_Riga.Substring(71, 14).Trim
                    ' Amount fields are 14 characters wide. If GetScrignoNumero cannot parse one,
                    ' it throws, which ends this file in the outer Catch, leaving both the file
                    ' and its staged rows in place.
                    l_TotMov = GetScrignoNumero(l_Riga.Substring(85, 14))

                    l_TotIva(0) = GetScrignoNumero(l_Riga.Substring(99, 14))
                    l_TotIva(1) = GetScrignoNumero(l_Riga.Substring(113, 14))
                    l_TotIva(2) = GetScrignoNumero(l_Riga.Substring(127, 14))
                    l_TotIva(3) = GetScrignoNumero(l_Riga.Substring(141, 14))
                    l_TotIva(4) = GetScrignoNumero(l_Riga.Substring(155, 14))

                    l_CodIva(0) = l_Riga.Substring(169, 5).Trim
                    l_CodIva(1) = l_Riga.Substring(174, 5).Trim
                    l_CodIva(2) = l_Riga.Substring(179, 5).Trim
                    l_CodIva(3) = l_Riga.Substring(184, 5).Trim
                    l_CodIva(4) = l_Riga.Substring(189, 5).Trim

                    l_TotPag(0) = GetScrignoNumero(l_Riga.Substring(194, 14))
                    l_TotPag(1) = GetScrignoNumero(l_Riga.Substring(208, 14))
                    l_TotPag(2) = GetScrignoNumero(l_Riga.Substring(222, 14))
                    l_TotPag(3) = GetScrignoNumero(l_Riga.Substring(236, 14))
                    l_TotPag(4) = GetScrignoNumero(l_Riga.Substring(250, 14))

                    l_CodPag(0) = l_Riga.Substring(264, 5).Trim
                    l_CodPag(1) = l_Riga.Substring(269, 5).Trim
                    l_CodPag(2) = l_Riga.Substring(274, 5).Trim
                    l_CodPag(3) = l_Riga.Substring(279, 5).Trim
                    l_CodPag(4) = l_Riga.Substring(284, 5).Trim

                    ' Note, customer names, company, address and tax codes are cut at fixed widths
                    ' and trimmed. The columns between them, such as 495 to 504, are not read.
                    l_Note = l_Riga.Substring(345, 100).Trim
                    l_ClienteCognome = l_Riga.Substring(445, 50).Trim
                    l_ClienteNome = l_Riga.Substring(505, 50).Trim

                    l_ClienteRagSoc = l_Riga.Substring(609, 50).Trim
                    l_ClienteIndirizzo = l_Riga.Substring(669, 30).Trim
                    l_ClienteCitta = l_Riga.Substring(699, 25).Trim
                    l_ClienteCAP = l_Riga.Substring(724, 10).Trim
                    l_ClienteNazione = l_Riga.Substring(734, 5).Trim
                    l_ClientePartitaIva = l_Riga.Substring(744, 16).Trim
                    l_ClienteCodiceFiscale = l_Riga.Substring(764, 16).Trim

                    ' The deposit number is the last field read; everything after character 835 is
                    ' ignored.
                    l_NumCaparra = l_Riga.Substring(828, 8).Trim

                    ' Opens a new connection and makes a single sp_ScrignoMov_Ins call per record.
                    ' Each varchar parameter below is at least as wide as the slice it receives
                    ' (YDoc: 14 read, 30 allowed), so no extracted value is cut by a parameter
                    ' size.
                    Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                        l_SqlConnectionAz.Open()

                        Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Ins", l_SqlConnectionAz)
                            l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                            l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                            With l_SqlCommand.Parameters.Add("HostId", SqlDbType.Char, 12)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_HostId
                            End With

                            With l_SqlCommand.Parameters.Add("JHotel", SqlDbType.VarChar, 10)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_JHotel
                            End With
                            With l_SqlCommand.Parameters.Add("DReg", SqlDbType.Int)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_DReg
                            End With
                            With l_SqlCommand.Parameters.Add("YDoc", SqlDbType.VarChar, 30)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_Ydoc
                            End With
                            With l_SqlCommand.Parameters.Add("DDoc", SqlDbType.Int)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_DDoc
                            End With
                            With l_SqlCommand.Parameters.Add("CodOpe", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodOpe
                            End With
                            With l_SqlCommand.Parameters.Add("CodDoc", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodDoc
                            End With
                            ' Every amount, including the VAT and payment totals below, is sent
                            ' with precision 18 and scale 5.
                            With l_SqlCommand.Parameters.Add("TotMov", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotMov
                            End With

                            ' Slot n-1 of each array goes to the parameter numbered n, e.g.
                            ' l_CodIva(0) to CodIva1.
                            With l_SqlCommand.Parameters.Add("CodIva1", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodIva(0)
                            End With
                            With l_SqlCommand.Parameters.Add("CodIva2", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodIva(1)
                            End With
                            With l_SqlCommand.Parameters.Add("CodIva3", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodIva(2)
                            End With
                            With l_SqlCommand.Parameters.Add("CodIva4", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodIva(3)
                            End With
                            With l_SqlCommand.Parameters.Add("CodIva5", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodIva(4)
                            End With

                            With l_SqlCommand.Parameters.Add("TotIva1", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotIva(0)
                            End With
                            With l_SqlCommand.Parameters.Add("TotIva2", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotIva(1)
                            End With
                            With l_SqlCommand.Parameters.Add("TotIva3", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotIva(2)
                            End With
                            With l_SqlCommand.Parameters.Add("TotIva4", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotIva(3)
                            End With
                            With l_SqlCommand.Parameters.Add("TotIva5", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotIva(4)
                            End With

                            With l_SqlCommand.Parameters.Add("CodPag1", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(0)
                            End With
                            With l_SqlCommand.Parameters.Add("CodPag2", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(1)
                            End With
                            With l_SqlCommand.Parameters.Add("CodPag3", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(2)
                            End With
                            With l_SqlCommand.Parameters.Add("CodPag4", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(3)
                            End With
                            With l_SqlCommand.Parameters.Add("CodPag5", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(4)
                            End With

                            With l_SqlCommand.Parameters.Add("TotPag1", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotPag(0)
                            End With
                            With l_SqlCommand.Parameters.Add("TotPag2", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotPag(1)
                            End With
                            With l_SqlCommand.Parameters.Add("TotPag3", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotPag(2)
                            End With
                            With l_SqlCommand.Parameters.Add("TotPag4", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotPag(3)
                            End With
                            With l_SqlCommand.Parameters.Add("TotPag5", SqlDbType.Decimal)
                                .Direction = System.Data.ParameterDirection.Input
                                .Precision = 18
                                .Scale = 5
                                .Value = l_TotPag(4)
                            End With

                            With l_SqlCommand.Parameters.Add("Note", SqlDbType.VarChar, 100)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_Note
                            End With

                            With l_SqlCommand.Parameters.Add("JClienteEqu", SqlDbType.VarChar, 15)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_CodPag(4)
                            End With

                            With l_SqlCommand.Parameters.Add("Nome", SqlDbType.VarChar, 50)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteNome
                            End With
                            With l_SqlCommand.Parameters.Add("Cognome", SqlDbType.VarChar, 50)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteCognome
                            End With
                            With l_SqlCommand.Parameters.Add("RagSoc", SqlDbType.VarChar, 50)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteRagSoc
                            End With
                            With l_SqlCommand.Parameters.Add("Indirizzo", SqlDbType.VarChar, 50)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteIndirizzo
                            End With
                            With l_SqlCommand.Parameters.Add("Cap", SqlDbType.VarChar, 10)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteCAP
                            End With
                            With l_SqlCommand.Parameters.Add("Citta", SqlDbType.VarChar, 50)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteCitta
                            End With
                            With l_SqlCommand.Parameters.Add("Nazione", SqlDbType.VarChar, 5)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteNazione
                            End With
                            With l_SqlCommand.Parameters.Add("PartitaIva", SqlDbType.VarChar, 16)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClientePartitaIva
                            End With
                            With l_SqlCommand.Parameters.Add("CodFiscale", SqlDbType.VarChar, 16)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_ClienteCodiceFiscale
                            End With

                            With l_SqlCommand.Parameters.Add("NumCaparra", SqlDbType.VarChar, 8)
                                .Direction = System.Data.ParameterDirection.Input
                                .Value = l_NumCaparra
                            End With

                            l_SqlCommand.ExecuteNonQuery()

                        End Using
                    End Using

                End If
            Loop
            Finally
                ' Closes the reader even when parsing throws, so the file is not left open when it
                ' is later deleted or retried.
                l_StreamReader.Close()
            End Try

            ' Two passes over the staged rows. Pass 0 calls sp_ScrignoMov_InsMov with Importa = 0
            ' and pass 1 calls it with Importa = 1. l_Importazione is set whenever pass 0 has
            ' anything to list, and the Exit For at the bottom then skips pass 1, so a file with
            ' any critical or row message is never imported.
            For I As Int16 = 0 To 1
                Dim l_Importazione As Boolean = False
                ' A fresh report object per pass, so each pass builds and mails its own table.
                Dim l_GoMailReport As New GoMailReport.GoMailReport
                Dim l_Title As String = ""

                Select Case I
                    ' ---------------------------------------------
                    ' Gestione errori critici
                    ' ---------------------------------------------
                    Case 0
                        ' ---------------------------------------------
                        ' Impostazione report errori
                        ' ---------------------------------------------
                        l_Title = "Report errori importazione movimenti contabili da Scrigno - " & m_Azienda.RagSoc & " - File: " & FileImport
                        ' Pass 0 report: error table with a red header, listing critical errors
                        ' first and then rows for which the procedure returned a message.
                        l_GoMailReport.ConnectionString = m_Azienda.ConnectionString
                        l_GoMailReport.DataBaseName = m_Azienda.NomeDb

                        l_GoMailReport.TableWidth = "1200px"
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("RigaMov", "Riga file", "5%", GoMailReportColumn.eVarType.VarNumeric))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("JHotel", "Codice Hotel", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("DReg", "Data registrazione", "5%", GoMailReportColumn.eVarType.VarDate, , , , , True))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodOpe", "Tipo operazione", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodDoc", "Tipo documento", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodPag", "Tipo pagamento", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("TpOpe", "Operazione", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("YDoc", "Numero documento", "10%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("DesLog", "Errore", "60%", GoMailReportColumn.eVarType.VarString))

                        l_GoMailReport.TableTitleBackColor = "#dc143c"
                        l_GoMailReport.TableTitleForeColor = "#ffffff"
                        l_GoMailReport.TableRowBackColor = "#f7f7f7"
                        l_GoMailReport.TableRowForeColor = "#000000"

                        l_GoMailReport.Title = l_Title
                        l_GoMailReport.ReportHtmlStart()

                        ' Critical errors have no staged row, so the other columns get
                        ' placeholders and the line number travels inside the message text. Any
                        ' entry here blocks the importing pass.
                        For Each l_Err As String In l_ErrLogList
                            l_Importazione = True
                            l_GoMailReport.ReportHtmlRowValue("RigaMov", 0)
                            l_GoMailReport.ReportHtmlRowValue("JHotel", "")
                            l_GoMailReport.ReportHtmlRowValue("DReg", 0)
                            l_GoMailReport.ReportHtmlRowValue("CodOpe", "")
                            l_GoMailReport.ReportHtmlRowValue("CodDoc", "")
                            l_GoMailReport.ReportHtmlRowValue("CodPag", "")
                            l_GoMailReport.ReportHtmlRowValue("TpOpe", "")
                            l_GoMailReport.ReportHtmlRowValue("YDoc", "")
                            l_GoMailReport.ReportHtmlRowValue("DesLog", l_Err)
                            l_GoMailReport.ReportHtmlRow("")
                        Next

                        ' ---------------------------------------------
                        ' Gestione errori e importazione
                        ' ---------------------------------------------
                    Case 1
                        ' ---------------------------------------------
                        ' Impostazione report esiti
                        ' ---------------------------------------------
                        l_Title = "Report esiti importazione movimenti contabili da Scrigno - " & m_Azienda.RagSoc & " - " &
                                                                     "File :  " & FileImport
                        ' Pass 1 report: result table with a blue header, which adds the customer
                        ' and amount columns that the error table lacks.
                        l_GoMailReport.ConnectionString = m_Azienda.ConnectionString
                        l_GoMailReport.DataBaseName = m_Azienda.NomeDb

                        l_GoMailReport.TableWidth = "1200px"
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("RigaMov", "Riga file", "5%", GoMailReportColumn.eVarType.VarNumeric))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("JHotel", "Codice Hotel", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("DReg", "Data registrazione", "5%", GoMailReportColumn.eVarType.VarDate, , , , , True))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodOpe", "Tipo operazione", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodDoc", "Tipo documento", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("CodPag", "Tipo pagamento", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("TpOpe", "Operazione", "4%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("YDoc", "Numero documento", "10%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("RagSoc", "Cliente", "20%", GoMailReportColumn.eVarType.VarString))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("TotMov", "Importo movimento", "10%", GoMailReportColumn.eVarType.VarNumeric, 2, True))
                        l_GoMailReport.TableColumnAdd(New GoMailReportColumn("DesLog", "Note", "30%", GoMailReportColumn.eVarType.VarString))

                        l_GoMailReport.TableTitleBackColor = "#6495ed"
                        l_GoMailReport.TableTitleForeColor = "#ffffff"
                        l_GoMailReport.TableRowBackColor = "#f7f7f7"
                        l_GoMailReport.TableRowForeColor = "#000000"

                        l_GoMailReport.Title = l_Title
                        l_GoMailReport.ReportHtmlStart()
                        ' ---------------------------------------------

                End Select

                ' l_Hotel takes the hotel of the first staged row only. l_DMaxReg keeps the
                ' largest DReg. Because DReg is a yyyymmdd integer, a later date is always the
                ' larger number, whatever its month and day.
                Dim l_Hotel As String = ""
                Dim l_DMaxReg As Integer = 0

                Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    l_SqlConnectionAz.Open()

                    ' Returns the staged rows for this host. For each row, a separate connection
                    ' runs sp_ScrignoMov_InsMov while this reader stays open.
                    Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Key", l_SqlConnectionAz)
                        l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                        l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                        With l_SqlCommand.Parameters.Add("HostId", SqlDbType.Char, 12)
                            .Direction = System.Data.ParameterDirection.Input
                            .Value = l_HostId
                        End With
                        l_SqlCommand.ExecuteNonQuery()

                        Dim l_SqlDataReader = l_SqlCommand.ExecuteReader
                        While l_SqlDataReader.Read

                            l_ErrLog = ""

                            If String.IsNullOrEmpty(l_Hotel) Then l_Hotel = l_SqlDataReader("JHotel")
                            If l_SqlDataReader("DReg") > l_DMaxReg Then l_DMaxReg = l_SqlDataReader("DReg")

                            ' A second connection is needed because the open reader keeps
                            ' l_SqlConnectionAz busy; SqlClient allows one open reader per
                            ' connection unless multiple active result sets are enabled in the
                            ' connection string.
                            Using l_SqlConnectionAz2 As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                                l_SqlConnectionAz2.Open()
                                Using l_SqlCommand2 As New SqlCommand("sp_ScrignoMov_InsMov", l_SqlConnectionAz2)
                                    l_SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
                                    l_SqlCommand2.CommandTimeout = m_Azienda.CommandTimeout

                                    With l_SqlCommand2.Parameters.Add("HostId", SqlDbType.Char, 12)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_HostId
                                    End With

                                    With l_SqlCommand2.Parameters.Add("RigaMov", SqlDbType.Int)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_SqlDataReader("RigaMov")
                                    End With

                                    With l_SqlCommand2.Parameters.Add("Importa", SqlDbType.Bit)
                                        .Direction = System.Data.ParameterDirection.Input
                                        ' True only in pass 1, so the same procedure checks in
                                        ' pass 0 and imports in pass 1.
                                        .Value = (I = 1)
                                    End With

                                    ' Message returned by the procedure, up to 3000 characters.
                                    With l_SqlCommand2.Parameters.Add("DesLog", SqlDbType.VarChar, 3000)
                                        .Direction = System.Data.ParameterDirection.Output
                                    End With

                                    l_SqlCommand2.ExecuteNonQuery()
                                    ' A DBNull output becomes an empty string, which pass 0 treats
                                    ' as no error for this row.
                                    l_ErrLog = l_SqlCommand2.Parameters("DesLog").Value.ToString
                                End Using
                            End Using

                            Select Case I
                                Case 0
                                    ' ---------------------------------------------
                                    ' Aggiunta riga nel report degli errori
                                    ' ---------------------------------------------
                                    If Not String.IsNullOrEmpty(l_ErrLog) Then
                                        ' Only rows with a message are listed, and any such row
                                        ' blocks the importing pass.
                                        l_Importazione = True
                                        l_GoMailReport.ReportHtmlRowValue("RigaMov", l_SqlDataReader("RigaMov") + 2)
                                        l_GoMailReport.ReportHtmlRowValue("JHotel", l_SqlDataReader("JHotel"))
                                        l_GoMailReport.ReportHtmlRowValue("DReg", l_SqlDataReader("DReg"))
                                        l_GoMailReport.ReportHtmlRowValue("CodOpe", l_SqlDataReader("CodOpe"))
                                        l_GoMailReport.ReportHtmlRowValue("CodDoc", l_SqlDataReader("CodDoc"))
                                        l_GoMailReport.ReportHtmlRowValue("CodPag", l_SqlDataReader("CodPag"))
                                        l_GoMailReport.ReportHtmlRowValue("TpOpe", l_SqlDataReader("TpOpe"))
                                        l_GoMailReport.ReportHtmlRowValue("YDoc", l_SqlDataReader("YDoc"))
                                        ' CRLF in the message becomes <br> so that multi-line
                                        ' messages keep their breaks in the HTML mail.
                                        l_GoMailReport.ReportHtmlRowValue("DesLog", l_ErrLog.Replace(vbCrLf, "<br>"))
                                        l_GoMailReport.ReportHtmlRow("")
                                    End If

                                ' Pass 1 lists every staged row, with the procedure's message as a
                                ' note whether or not it is empty.
                                Case 1
                                    ' ---------------------------------------------
                                    ' Aggiunta riga nel report della conferma
                                    ' ---------------------------------------------
                                    l_GoMailReport.ReportHtmlRowValue("RigaMov", l_SqlDataReader("RigaMov") + 2)
                                    l_GoMailReport.ReportHtmlRowValue("JHotel", l_SqlDataReader("JHotel"))
                                    l_GoMailReport.ReportHtmlRowValue("DReg", l_SqlDataReader("DReg"))
                                    l_GoMailReport.ReportHtmlRowValue("CodOpe", l_SqlDataReader("CodOpe"))
                                    l_GoMailReport.ReportHtmlRowValue("CodDoc", l_SqlDataReader("CodDoc"))
                                    l_GoMailReport.ReportHtmlRowValue("CodPag", l_SqlDataReader("CodPag"))
                                    l_GoMailReport.ReportHtmlRowValue("TpOpe", l_SqlDataReader("TpOpe"))
                                    l_GoMailReport.ReportHtmlRowValue("YDoc", l_SqlDataReader("YDoc"))
                                    l_GoMailReport.ReportHtmlRowValue("RagSoc", l_SqlDataReader("RagSoc"))
                                    l_GoMailReport.ReportHtmlRowValue("TotMov", l_SqlDataReader("TotMov"))
                                    l_GoMailReport.ReportHtmlRowValue("DesLog", l_ErrLog.Replace(vbCrLf, "<br>"))
                                    l_GoMailReport.ReportHtmlRow("")

                            End Select
                        End While
                        l_SqlDataReader.Close()
                    End Using
                End Using

                Select Case I
                    ' ---------------------------------------------
                    ' Gestione errori critici
                    ' ---------------------------------------------
                    Case 0
                        ' sp_ScrignoMov_Ordina runs for the first row's hotel whenever any rows
                        ' were staged, even when errors were found in this pass.
                        If Not String.IsNullOrEmpty(l_Hotel) Then
                            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                                l_SqlConnectionAz.Open()

                                Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Ordina", l_SqlConnectionAz)
                                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                                    With l_SqlCommand.Parameters.Add("JHotel", SqlDbType.VarChar, 10)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_Hotel
                                    End With

                                    l_SqlCommand.ExecuteNonQuery()
                                End Using
                            End Using
                        End If

                        ' sp_ScrignoMov_Elabora runs only when the check listed nothing, just
                        ' before pass 1 begins.
                        If Not l_Importazione Then
                            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                                l_SqlConnectionAz.Open()
                                Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Elabora", l_SqlConnectionAz)
                                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                                    With l_SqlCommand.Parameters.Add("HostId", SqlDbType.Char, 12)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_HostId
                                    End With

                                    l_SqlCommand.ExecuteNonQuery()
                                End Using
                            End Using
                        End If

                        ' ---------------------------------------------
                        ' Gestione errori e importazione
                        ' ---------------------------------------------
                    Case 1
                        ' Confirmation needs a hotel and a non-zero latest date. If every staged
                        ' row had an unreadable date, l_DMaxReg stays 0 and confirmation is
                        ' skipped.
                        If Not String.IsNullOrEmpty(l_Hotel) And l_DMaxReg <> 0 Then
                            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                                l_SqlConnectionAz.Open()

                                Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Conferma", l_SqlConnectionAz)
                                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                                    With l_SqlCommand.Parameters.Add("JHotel", SqlDbType.VarChar, 10)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_Hotel
                                    End With
                                    With l_SqlCommand.Parameters.Add("DMaxReg", SqlDbType.Int)
                                        .Direction = System.Data.ParameterDirection.Input
                                        .Value = l_DMaxReg
                                    End With

                                    l_SqlCommand.ExecuteNonQuery()
                                End Using
                            End Using
                        End If

                End Select

                ' The row count is used as a Boolean, so any non-zero count sends the mail. A
                ' clean pass 0 sends nothing, while pass 1 mails whenever at least one row was
                ' staged.
                If l_GoMailReport.QueryHtmlRowsCount Then
                    ' Sender and recipient come from sp_ParamScr_Key. The remaining arguments are
                    ' passed empty or zero.
                    MailSend(m_Azienda, m_SmtpUser, "", m_MailTo, "", "", l_Title, l_GoMailReport.HtmlText, "", "", 0)
                End If
                ' After an error report, leaving here prevents pass 1. Otherwise the loop
                ' continues into pass 1.
                If l_Importazione Then Exit For
            Next

            ' Reached after either outcome, so a rejected file also leaves the hotel folder. Its
            ' copy stays in the year folder, and the file must be placed again to be retried.
            File.Delete(FileImport)

            Using l_SqlConnectionAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                l_SqlConnectionAz.Open()

                ' Clears this host's staging rows so the next file starts from an empty set.
                Using l_SqlCommand As New SqlCommand("sp_ScrignoMov_Del", l_SqlConnectionAz)
                    l_SqlCommand.CommandType = System.Data.CommandType.StoredProcedure
                    l_SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

                    With l_SqlCommand.Parameters.Add("HostId", SqlDbType.Char, 12)
                        .Direction = System.Data.ParameterDirection.Input
                        .Value = l_HostId
                    End With

                    l_SqlCommand.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            ' A failure before the File.Delete above leaves the file in the hotel folder, so the
            ' next ImportFilesContabili run retries it. Any rows it had staged are removed by that
            ' run's opening delete.
            If m_MeEventLog IsNot Nothing Then m_MeEventLog.WriteEntry("Scrigno-ImportFileContabile (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Converts a dd/mm/yyyy text into a yyyymmdd integer that sorts in calendar order. It returns
    ''' 0 for any text without that length and slash positions.
    ''' </summary>
    Private Function GetScrignoData(ByVal Value As String) As Integer
        ' A blank 10-character field has no slashes and so gives 0. Digits are not checked here,
        ' so a non-numeric part with the right shape throws in Convert.ToInt32.
        If Value.Length <> 10 Then Return 0
        If Value.Substring(2, 1) <> "/" Then Return 0
        If Value.Substring(5, 1) <> "/" Then Return 0

        ' Characters 6 to 9 become the leading four digits, 3 to 4 the middle two and 0 to 1 the
        ' last two. For example, month 03 and day 07 contribute 3*100 + 7 = 307 to year*10000.
        Return (Convert.ToInt32(Value.Substring(6, 4)) * 10000) + (Convert.ToInt32(Value.Substring(3, 2)) * 100) + Convert.ToInt32(Value.Substring(0, 2))
    End Function

    ''' <summary>
    ''' Replaces a decimal comma with a point and parses, e.g. "   1234,50" gives 1234.50.
    ''' Surrounding spaces are accepted. An all-blank field, or text with both a point and a comma
    ''' such as 1.234,50 (which becomes 1.234.50), throws a FormatException.
    ''' </summary>
    Private Function GetScrignoNumero(ByVal Value As String) As Decimal
        ' A fixed culture makes the result independent of the machine's regional settings, so "."
        ' is always the decimal separator here.
        Dim l_DecimalFormatProvider As New System.Globalization.CultureInfo("en-US")

        Return Decimal.Parse(Value.Replace(",", "."), l_DecimalFormatProvider)
    End Function

End Class
End Namespace
