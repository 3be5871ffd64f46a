' Reads key;value text files produced by a machine and records their contents through a stored
' procedure, and runs the timed automatic import of attachment types for one company.
' ImportMacOpeDrv06File parses one file into local fields, packs three groups of numeric parts
' into integers, adds a GoMacOpeDrv06 for the lot to the caller's list and sends everything to
' sp_DocTesLav_Upd06 in one call. ImportAllegatiSync reads the TipiAllegati rows set up for
' automatic import. For each row it checks the current time against a daily window and a minimum
' interval, then starts the import. The time of the last run of each type is kept in
' Azienda.ImpAllegatiTime, so the interval holds across calls on the same GoAzienda object.
Imports System
Imports System.IO
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Timers
Imports System.Web.HttpUtility
Imports System.Data.Odbc
Imports System.Data
Imports System.Diagnostics
Imports System.Globalization
Imports System.Data.SqlClient
Imports It.Dogane.Telematici.Interscambio
Imports It.Dogane.Telematici.Servizi
Imports System.Xml.Schema
Imports GoPlusDogane
Imports System.Xml.Serialization
Imports System.IO.Compression
Imports GoMailReport
Imports System.Data.OleDb
Imports System.Linq


Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

#Region "Private variables"

#End Region

#Region "Upload"


    ''' <summary>
    ''' Parses the file at NomeFile, adds one GoMacOpeDrv06 to DocDati and then makes one call to
    ''' sp_DocTesLav_Upd06 with JMacOpe. There is no Try here, so a read, conversion or SQL error
    ''' goes to the caller. In that case nothing is returned.
    ''' </summary>
    Private Function ImportMacOpeDrv06File(ByRef Azienda As GoAzienda, ByVal JMacOpe As String, ByVal NomeFile As String, ByRef DocDati As List(Of GoMacOpeDrv06)) As Boolean
        Dim bRet As Boolean = False
        Dim nRiga As Integer = 0
        ' Used only for the M2_ decimal conversions. The integer conversions below take no
        ' provider.
        Dim myFormatProvider As IFormatProvider = New CultureInfo("en-US")

        ' Every holder starts as an empty string. A key that the file never supplies reaches
        ' ZeroSeVuoto empty, and YLotto is sent empty if G_P101 is absent.
        Dim YLotto As String = ""
        Dim DLav01 As String = ""
        Dim TLav01 As String = ""
        Dim TLav01Sec As String = ""
        Dim DLav02 As String = ""
        Dim TLav02 As String = ""
        Dim TLav02Sec As String = ""

        Dim DFineLav As String = ""
        Dim TFineLav As String = ""
        Dim TFineLavSec As String = ""

        Dim DFineLav02 As String = ""
        Dim TFineLav02 As String = ""
        Dim TFineLav02Sec As String = ""

        Dim MP101 As String = ""
        Dim MP102 As String = ""
        Dim MP103 As String = ""
        Dim MP104 As String = ""
        Dim MP105 As String = ""
        Dim MP106 As String = ""
        Dim MP107 As String = ""
        Dim MP108 As String = ""
        Dim MP109 As String = ""
        Dim MP110 As String = ""
        Dim MP111 As String = ""
        Dim MP112 As String = ""
        Dim MP113 As String = ""
        Dim MP114 As String = ""
        Dim MP115 As String = ""
        Dim MP116 As String = ""
        Dim MP117 As String = ""


        ' Closed before any conversion or database work, so the file is no longer open while the
        ' procedure runs.
        Dim StreamReader1 As New StreamReader(NomeFile)
        While Not StreamReader1.EndOfStream()
            nRiga = nRiga + 1
            ' A value that itself contains a semicolon gives more than two fields, and a blank or
            ' key-only line gives one. Both are skipped without error.
            Dim StringvettToParse As String() = StreamReader1.ReadLine.Split(";")
            If StringvettToParse.Length = 2 Then
                ' Set by any two-field line, even one whose key is not recognised. A file with no
                ' such lines returns False, so the caller leaves it on the server.
                bRet = True
                ' Keys are trimmed and upper-cased, so " g_p101 " matches G_P101. When a key
                ' repeats, the later line overwrites the earlier value. Unknown keys are ignored.
                Select Case StringvettToParse(0).Trim.ToUpper
                    Case "G_P101"
                        YLotto = StringvettToParse(1).Trim
                    Case "G_P106"
                        DLav01 = StringvettToParse(1).Trim
                    Case "G_P107"
                        TLav01 = StringvettToParse(1).Trim
                    Case "G_P108"
                        TLav01Sec = StringvettToParse(1).Trim

                    Case "G_P109"
                        DLav02 = StringvettToParse(1).Trim
                    Case "G_P110"
                        TLav02 = StringvettToParse(1).Trim
                    Case "G_P111"
                        TLav02Sec = StringvettToParse(1).Trim

                    Case "G_P112"
                        DFineLav = StringvettToParse(1).Trim
                    Case "G_P113"
                        TFineLav = StringvettToParse(1).Trim
                    Case "G_P114"
                        TFineLavSec = StringvettToParse(1).Trim

                    Case "G_P115"
                        DFineLav02 = StringvettToParse(1).Trim
                    Case "G_P116"
                        TFineLav02 = StringvettToParse(1).Trim
                    Case "G_P117"
                        TFineLav02Sec = StringvettToParse(1).Trim

                    Case "M2_P101"
                        MP101 = StringvettToParse(1).Trim
                    Case "M2_P102"
                        MP102 = StringvettToParse(1).Trim
                    Case "M2_P103"
                        MP103 = StringvettToParse(1).Trim
                    Case "M2_P104"
                        MP104 = StringvettToParse(1).Trim
                    Case "M2_P105"
                        MP105 = StringvettToParse(1).Trim
                    Case "M2_P106"
                        MP106 = StringvettToParse(1).Trim
                    Case "M2_P107"
                        MP107 = StringvettToParse(1).Trim
                    Case "M2_P108"
                        MP108 = StringvettToParse(1).Trim
                    Case "M2_P109"
                        MP109 = StringvettToParse(1).Trim
                    Case "M2_P110"
                        MP110 = StringvettToParse(1).Trim
                    Case "M2_P111"
                        MP111 = StringvettToParse(1).Trim
                    Case "M2_P112"
                        MP112 = StringvettToParse(1).Trim
                    Case "M2_P113"
                        MP113 = StringvettToParse(1).Trim
                    Case "M2_P114"
                        MP114 = StringvettToParse(1).Trim
                    Case "M2_P115"
                        MP115 = StringvettToParse(1).Trim
                    Case "M2_P116"
                        MP116 = StringvettToParse(1).Trim
                    Case "M2_P117"
                        MP117 = StringvettToParse(1).Trim
                End Select
            End If
        End While
        StreamReader1.Close()


        ' Each value packs three parts as first*10000 + second*100 + third. For example, "12",
        ' "30" and "15" give 123015. A non-numeric part makes Convert.ToInt32 throw a
        ' FormatException.
        Dim nDInizio As Integer = 0
        Dim nTInizio As Integer = 0
        Dim nDFine As Integer = 0
        Dim nTFine As Integer = 0

        ' A key missing from the file or left blank counts as 0. A first value above 214748 makes
        ' the packed result exceed the Int32 range.
        nDInizio = Convert.ToInt32(ZeroSeVuoto(DLav01)) * 10000 + Convert.ToInt32(ZeroSeVuoto(TLav01)) * 100 + Convert.ToInt32(ZeroSeVuoto(TLav01Sec))
        ' This value is built from the G_P109 to G_P111 group and nTFine from the G_P115 to G_P117
        ' group. The values do not pair a day with a time from the same group.
        nTInizio = Convert.ToInt32(ZeroSeVuoto(DLav02)) * 10000 + Convert.ToInt32(ZeroSeVuoto(TLav02)) * 100 + Convert.ToInt32(ZeroSeVuoto(TLav02Sec))
        nDFine = Convert.ToInt32(ZeroSeVuoto(DFineLav)) * 10000 + Convert.ToInt32(ZeroSeVuoto(TFineLav)) * 100 + Convert.ToInt32(ZeroSeVuoto(TFineLavSec))
        nTFine = Convert.ToInt32(ZeroSeVuoto(DFineLav02)) * 10000 + Convert.ToInt32(ZeroSeVuoto(TFineLav02)) * 100 + Convert.ToInt32(ZeroSeVuoto(TFineLav02Sec))


        ' The entry is added before the procedure runs. If the call below throws, the caller's
        ' list still holds it. It is also added when no two-field line was read.
        DocDati.Add(New GoMacOpeDrv06(YLotto))
        ' A new connection is opened and disposed for each file.
        Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
            SqlConn.Open()
            Using sqlComm As New SqlCommand("sp_DocTesLav_Upd06", SqlConn)
                sqlComm.CommandType = CommandType.StoredProcedure
                ' The timeout comes from the company settings, so a slow procedure fails per
                ' company configuration and not at the SqlCommand default.
                sqlComm.CommandTimeout = Azienda.CommandTimeout
                With sqlComm
                    ' Parameter names must match the procedure's own parameter names, because the
                    ' procedure is called by name with CommandType.StoredProcedure.
                    .Parameters.Add("JMacOpe", SqlDbType.VarChar, 4)
                    .Parameters("JMacOpe").Direction = ParameterDirection.Input
                    .Parameters("JMacOpe").Value = JMacOpe
                    .Parameters.Add("YLotto", SqlDbType.VarChar, 30)
                    .Parameters("YLotto").Direction = ParameterDirection.Input
                    .Parameters("YLotto").Value = YLotto
                    .Parameters.Add("DInizio", SqlDbType.Int)
                    .Parameters("DInizio").Direction = ParameterDirection.Input
                    .Parameters("DInizio").Value = nDInizio
                    .Parameters.Add("TInizio", SqlDbType.Int)
                    .Parameters("TInizio").Direction = ParameterDirection.Input
                    .Parameters("TInizio").Value = nTInizio
                    .Parameters.Add("DFine", SqlDbType.Int)
                    .Parameters("DFine").Direction = ParameterDirection.Input
                    .Parameters("DFine").Value = nDFine
                    .Parameters.Add("TFine", SqlDbType.Int)
                    .Parameters("TFine").Direction = ParameterDirection.Input
                    .Parameters("TFine").Value = nTFine
                    .Parameters.Add("DesStato", SqlDbType.VarChar, 50)
                    .Parameters("DesStato").Direction = ParameterDirection.Input
                    ' The same fixed status text is sent on every call, whatever the file
                    ' contained.
                    .Parameters("DesStato").Value = "DATI RICEVUTI DALLLA MACCHINA"
                    ' All M2_ values are parsed with en-US culture, so the decimal separator is a
                    ' dot whatever the server culture is. A comma is read as a thousands
                    ' separator: "1,5" becomes 15. A missing or blank key counts as 0.
                    .Parameters.Add("MP101", SqlDbType.Decimal)
                    .Parameters("MP101").Direction = ParameterDirection.Input
                    .Parameters("MP101").Precision = 9
                    .Parameters("MP101").Scale = 4
                    .Parameters("MP101").Value = Convert.ToDecimal(ZeroSeVuoto(MP101), myFormatProvider)
                    .Parameters.Add("MP102", SqlDbType.Decimal)
                    .Parameters("MP102").Direction = ParameterDirection.Input
                    .Parameters("MP102").Precision = 9
                    .Parameters("MP102").Scale = 4
                    .Parameters("MP102").Value = Convert.ToDecimal(ZeroSeVuoto(MP102), myFormatProvider)
                    .Parameters.Add("MP103", SqlDbType.Decimal)
                    .Parameters("MP103").Direction = ParameterDirection.Input
                    .Parameters("MP103").Precision = 9
                    .Parameters("MP103").Scale = 4
                    .Parameters("MP103").Value = Convert.ToDecimal(ZeroSeVuoto(MP103), myFormatProvider)
                    .Parameters.Add("MP104", SqlDbType.Decimal)
                    .Parameters("MP104").Direction = ParameterDirection.Input
                    .Parameters("MP104").Precision = 9
                    .Parameters("MP104").Scale = 4
                    .Parameters("MP104").Value = Convert.ToDecimal(ZeroSeVuoto(MP104), myFormatProvider)
                    .Parameters.Add("MP105", SqlDbType.Decimal)
                    .Parameters("MP105").Direction = ParameterDirection.Input
                    .Parameters("MP105").Precision = 9
                    .Parameters("MP105").Scale = 4
                    .Parameters("MP105").Value = Convert.ToDecimal(ZeroSeVuoto(MP105), myFormatProvider)
                    .Parameters.Add("MP106", SqlDbType.Decimal)
                    .Parameters("MP106").Direction = ParameterDirection.Input
                    .Parameters("MP106").Precision = 9
                    .Parameters("MP106").Scale = 4
                    .Parameters("MP106").Value = Convert.ToDecimal(ZeroSeVuoto(MP106), myFormatProvider)
                    .Parameters.Add("MP107", SqlDbType.Decimal)
                    .Parameters("MP107").Direction = ParameterDirection.Input
                    .Parameters("MP107").Precision = 9
                    .Parameters("MP107").Scale = 4
                    .Parameters("MP107").Value = Convert.ToDecimal(ZeroSeVuoto(MP107), myFormatProvider)
                    .Parameters.Add("MP108", SqlDbType.Decimal)
                    .Parameters("MP108").Direction = ParameterDirection.Input
                    .Parameters("MP108").Precision = 9
                    .Parameters("MP108").Scale = 4
                    .Parameters("MP108").Value = Convert.ToDecimal(ZeroSeVuoto(MP108), myFormatProvider)
                    .Parameters.Add("MP109", SqlDbType.Decimal)
                    .Parameters("MP109").Direction = ParameterDirection.Input
                    .Parameters("MP109").Precision = 9
                    .Parameters("MP109").Scale = 4
                    .Parameters("MP109").Value = Convert.ToDecimal(ZeroSeVuoto(MP109), myFormatProvider)
                    .Parameters.Add("MP110", SqlDbType.Decimal)
                    .Parameters("MP110").Direction = ParameterDirection.Input
                    .Parameters("MP110").Precision = 9
                    .Parameters("MP110").Scale = 4
                    .Parameters("MP110").Value = Convert.ToDecimal(ZeroSeVuoto(MP110), myFormatProvider)
                    .Parameters.Add("MP111", SqlDbType.Decimal)
                    .Parameters("MP111").Direction = ParameterDirection.Input
                    .Parameters("MP111").Precision = 9
                    .Parameters("MP111").Scale = 4
                    .Parameters("MP111").Value = Convert.ToDecimal(ZeroSeVuoto(MP111), myFormatProvider)
                    .Parameters.Add("MP112", SqlDbType.Decimal)
                    .Parameters("MP112").Direction = ParameterDirection.Input
                    .Parameters("MP112").Precision = 9
                    .Parameters("MP112").Scale = 4
                    .Parameters("MP112").Value = Convert.ToDecimal(ZeroSeVuoto(MP112), myFormatProvider)
                    .Parameters.Add("MP113", SqlDbType.Decimal)
                    .Parameters("MP113").Direction = ParameterDirection.Input
                    .Parameters("MP113").Precision = 9
                    .Parameters("MP113").Scale = 4
                    .Parameters("MP113").Value = Convert.ToDecimal(ZeroSeVuoto(MP113), myFormatProvider)
                    .Parameters.Add("MP114", SqlDbType.Decimal)
                    .Parameters("MP114").Direction = ParameterDirection.Input
                    .Parameters("MP114").Precision = 9
                    .Parameters("MP114").Scale = 4
                    .Parameters("MP114").Value = Convert.ToDecimal(ZeroSeVuoto(MP114), myFormatProvider)
                    .Parameters.Add("MP115", SqlDbType.Decimal)
                    .Parameters("MP115").Direction = ParameterDirection.Input
                    .Parameters("MP115").Precision = 9
                    .Parameters("MP115").Scale = 4
                    .Parameters("MP115").Value = Convert.ToDecimal(ZeroSeVuoto(MP115), myFormatProvider)
                    .Parameters.Add("MP116", SqlDbType.Decimal)
                    .Parameters("MP116").Direction = ParameterDirection.Input
                    .Parameters("MP116").Precision = 9
                    .Parameters("MP116").Scale = 4
                    .Parameters("MP116").Value = Convert.ToDecimal(ZeroSeVuoto(MP116), myFormatProvider)
                    .Parameters.Add("MP117", SqlDbType.Decimal)
                    .Parameters("MP117").Direction = ParameterDirection.Input
                    .Parameters("MP117").Precision = 9
                    .Parameters("MP117").Scale = 4
                    .Parameters("MP117").Value = Convert.ToDecimal(ZeroSeVuoto(MP117), myFormatProvider)

                    ' The number of affected rows is not read. A lot that matches no row on the
                    ' database side still leaves bRet as computed from the file.
                    .ExecuteNonQuery()
                End With
            End Using
        End Using

        ' The result reflects only whether the file had a two-field line, not whether the
        ' procedure changed anything.
        Return bRet
    End Function

#End Region


#Region "Import allegati"
    ''' <summary>
    ''' Decides, for each attachment type configured for automatic import, whether to run it now,
    ''' and starts the import. Errors are caught here and written to the event log, so the caller
    ''' never sees them.
    ''' </summary>
    Private Sub ImportAllegatiSync(ByRef Azienda As GoAzienda)

        ' Start and success entries are written only in debug mode. The error entry in the Catch
        ' is always written.
        If m_Debug Then
            EventLog.WriteEntry("ImportAllegatiSync (" & Azienda.NomeDb & ") - Start")
        End If

        Try
            Dim GoTipiAllegati As String = ""
            Dim PathFilesDaAutoImportare As String = ""
            Dim TimeInizioImportAllegati As Integer = 0
            Dim TimeFineImportAllegati As Integer = 0
            Dim Ore As Integer = 0
            Dim Minuti As Integer = 0
            Dim Secondi As Integer = 0
            Dim ForzaImpAllegati As Boolean = False
            Dim OraImportAllegato As DateTime = DateTime.MinValue
            Dim OraImportAllegatoPiuTempoInt As DateTime = DateTime.MinValue
            Dim OraImportAllegatoInt As Integer = 0
            Dim sSQL As String = ""

            ' Rows with an empty path or a zero start, end or interval are excluded by the query.
            ' The comparisons also drop NULLs in those columns, because a comparison with NULL is
            ' never true in SQL.
            Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
                SqlConn.Open()
                sSQL = ""
                sSQL &= "SELECT JTab, "
                sSQL &= "       FileImpAuto, "
                sSQL &= "       TImpAutoIni, "
                sSQL &= "       TImpAutoFin, "
                sSQL &= "       TImpAutoInt, "
                sSQL &= "       ForzaImpAuto "
                sSQL &= "FROM   TipiAllegati "
                sSQL &= "WHERE  FileImpAuto <> '' "
                sSQL &= "AND    TImpAutoIni <> 0 "
                sSQL &= "AND    TImpAutoFin <> 0 "
                sSQL &= "AND    TImpAutoInt <> 0"
                Using command As New SqlCommand(sSQL, SqlConn)
                    command.CommandType = CommandType.Text
                    ' The reader stays open on this connection for the whole loop. Both import
                    ' calls below run while it is still open.
                    Dim myReader As SqlDataReader = command.ExecuteReader()
                    While (myReader.Read())
                        GoTipiAllegati = myReader.Item("JTab")
                        PathFilesDaAutoImportare = myReader.Item("FileImpAuto")
                        TimeInizioImportAllegati = myReader.Item("TImpAutoIni")
                        TimeFineImportAllegati = myReader.Item("TImpAutoFin")
                        OraImportAllegatoInt = myReader.Item("TImpAutoInt")
                        ' ForzaImpAuto is not filtered by the query. A NULL there fails the
                        ' conversion to Boolean and ends the whole pass through the Catch.
                        ForzaImpAllegati = myReader.Item("ForzaImpAuto")
                        OraImportAllegato = DateTime.Now

                        Ore = OraImportAllegato.Hour
                        Minuti = OraImportAllegato.Minute
                        Secondi = OraImportAllegato.Second

                        ' The current clock time is packed as HHMMSS, so 14:05:09 becomes 140509.
                        ' It is compared with TImpAutoIni and TImpAutoFin, which are read as
                        ' integers in the same form.
                        Dim nOra As Integer = Convert.ToInt32(Ore) * 10000 + Convert.ToInt32(Minuti) * 100 + Convert.ToInt32(Secondi)
                        ' Both ends of the window are inclusive. The window cannot cross midnight:
                        ' with start 220000 and end 060000, any time is either below the start or
                        ' above the end, so the type is always skipped.
                        If nOra < TimeInizioImportAllegati Or nOra > TimeFineImportAllegati Then Continue While
                        ' On the first sighting of a type, the stamp is set to now. The check
                        ' below then fails until TImpAutoInt seconds have passed, unless the force
                        ' flag is set.
                        If Not Azienda.ImpAllegatiTime.ContainsKey(GoTipiAllegati) Then
                            Azienda.ImpAllegatiTime.Add(GoTipiAllegati, DateTime.Now)
                        End If
                        ' The interval is read in seconds. With a last stamp of 10:00:00 and an
                        ' interval of 300, the next run is due after 10:05:00.
                        OraImportAllegatoPiuTempoInt = Azienda.ImpAllegatiTime(GoTipiAllegati).Add(New TimeSpan(0, 0, OraImportAllegatoInt))

                        ' A run needs the current time to be strictly later than the stamp plus
                        ' the interval, unless the force flag is set. Outside the window the stamp
                        ' is not touched.
                        If ForzaImpAllegati = False And DateTime.Compare(OraImportAllegato, OraImportAllegatoPiuTempoInt) <= 0 Then Continue While
                        ' The stamp moves before the import runs. An import that throws still
                        ' waits a full interval before the next try.
                        Azienda.ImpAllegatiTime(GoTipiAllegati) = OraImportAllegato

                        ' Called with False only when the row's force flag is set, and always
                        ' before the import for that type.
                        If ForzaImpAllegati Then
                            ImportAllegatoSyncForzaImpAutoUpdate(Azienda, GoTipiAllegati, False)
                        End If

                        ' The same stamp rules apply whether or not the run was forced. An
                        ' exception here leaves the loop, so later types in the reader are not
                        ' reached in this pass.
                        ImportAllegatoSync(Azienda, GoTipiAllegati, PathFilesDaAutoImportare)
                    End While
                    myReader.Close()
                End Using
            End Using

            If m_Debug Then
                EventLog.WriteEntry("ImportAllegatiSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            ' Only the message is logged. The connection and command are disposed by the Using
            ' blocks as the exception passes through them.
            EventLog.WriteEntry("ImportAllegatiSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub
#End Region


End Class
