Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.SqlClient

''' <summary>
''' The service's start: settings from HKLM\Software\TelmeRix\Plus\Parametri, the companies
''' flagged for the service, and a one-shot timer that runs every job for each company and is
''' re-armed at the end of each scan.
''' </summary>
Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Filled on the first scan that finds companies, then kept for the life of the service, so
    ''' the last-run times each company holds carry over from one scan to the next.
    ''' </summary>
    Private m_Aziende As List(Of GoAzienda) = New List(Of GoAzienda)
    Private m_ScanTime As Integer
    Private m_ScanTimeDefault As Integer
    Private m_ScanTimeStart As Integer
    Private m_CommandTimeout As Int16
    Private m_Timer As System.Threading.Timer
    Private m_Stopped As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_DirProgrammi = ""
        m_ConnectionString = ""
        m_ConnectionExcelString = ""
        m_Debug = False
        m_ScanTimeDefault = 60
        m_ScanTimeStart = 3
        m_Stopped = False
        Try
            ' Missing values are created so they show up for editing.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", "")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", "")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "ConnessioneExcel", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "ConnessioneExcel", "Provider=Microsoft.ACE.OLEDB.12.0;Extended Properties=""Excel 12.0 Xml;HDR=YES"";")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceDebug", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceDebug", "0")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceScanTime", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceScanTime", m_ScanTimeDefault)
            End If
            m_DirProgrammi = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", ""), String)
            ' Parts naming PROVIDER are dropped, SqlClient does not accept them; each kept part
            ' ends with ";" ready for "Database=name;".
            Dim values() As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing).ToString().Split(";"c)
            For n = 0 To UBound(values)
                If values(n).Trim <> "" And Not values(n).ToUpper.Contains("PROVIDER") Then
                    m_ConnectionString += values(n).Trim & ";"
                End If
            Next
            ' The ADO connection for the Excel templates keeps its provider; the file is appended
            ' as "Data Source=" by GoMailReport.
            m_ConnectionExcelString = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "ConnessioneExcel", ""), String)
            m_Debug = (My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceDebug", "0") = "1")
            ' Seconds from the end of one scan to the start of the next.
            m_ScanTime = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "GoPlusServiceScanTime", 0) * 1000
            m_CommandTimeout = 900
            If String.IsNullOrEmpty(m_DirProgrammi) Then
                EventLog.WriteEntry("Percorso programmi non presente: " & m_DirProgrammi)
                Return
            End If
            If String.IsNullOrEmpty(m_ConnectionString) Then
                EventLog.WriteEntry("Stringa connessione non presente: " & m_ConnectionString)
                Return
            End If
            m_Timer = New Timer(AddressOf Me.ServiceTimerFired, Nothing, m_ScanTimeStart * 1000, Timeout.Infinite)
            If m_Debug Then
                EventLog.WriteEntry("GoPlusService avviato su connessione " & m_ConnectionString)
            End If
        Catch ex As Exception
            EventLog.WriteEntry("GoPlusService - Errore avvio servizio: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        m_Stopped = True
        If m_Timer IsNot Nothing Then
            m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Fired by the one-shot timer: stopped first and re-armed at the end, so scans never overlap;
    ''' a scan running when the service stops does not re-arm it.
    ''' </summary>
    Private Sub ServiceTimerFired(ByVal state As Object)
        m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
        If m_Stopped Then Return
        Try
            If m_Aziende.Count = 0 Then
                Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(m_ConnectionString & "Database=Plus" & ";")
                    db.Open()
                    Dim strSql As String = ""
                    strSql += "SELECT Aziende.Azienda,"
                    strSql += vbCrLf & "       Aziende.RagSoc,"
                    strSql += vbCrLf & "       Aziende.Iso,"
                    strSql += vbCrLf & "       Aziende.PartitaIva,"
                    strSql += vbCrLf & "       Aziende.CodFiscale,"
                    strSql += vbCrLf & "       Aziende.NomeDb"
                    strSql += vbCrLf & "FROM   Aziende"
                    strSql += vbCrLf & "WHERE  Aziende.GoPlusService = 1"
                    strSql += vbCrLf & "AND    EXISTS (SELECT Master.dbo.sysdatabases.Name"
                    strSql += vbCrLf & "               FROM   Master.dbo.sysdatabases"
                    strSql += vbCrLf & "               WHERE  Master.dbo.sysdatabases.Name = Aziende.NomeDb COLLATE SQL_LATIN1_General_CP1_CI_AS)"
                    Using comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, db)
                        comm.CommandType = CommandType.Text
                        Dim dr As SqlClient.SqlDataReader = comm.ExecuteReader
                        Do While dr.Read()
                            m_Aziende.Add(New GoAzienda(dr("Azienda").ToString.Trim, dr("RagSoc").ToString.Trim, dr("Iso").ToString.Trim, dr("PartitaIva").ToString.Trim, dr("CodFiscale").ToString.Trim, dr("NomeDb").ToString.Trim, m_DirProgrammi, m_ConnectionString, m_CommandTimeout, m_Debug))
                        Loop
                        dr.Close()
                    End Using
                End Using
            End If
            ' Each job catches its own errors, so one failing job or company does not stop the
            ' others.
            For Each Azienda As GoAzienda In m_Aziende
                EseguiServizi(Azienda)
            Next
        Catch ex As Exception
            EventLog.WriteEntry("GoPlusService-Error - ServiceTimerFired: " & ex.Message)
        End Try
        If Not m_Stopped Then
            m_Timer.Change(m_ScanTime, Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Every job of the service for one company, in the order the files give them. Each job
    ''' decides from its own settings, plan and time window whether it has work to do now.
    ''' </summary>
    Private Sub EseguiServizi(ByRef Azienda As GoAzienda)
        MailSequenzeDocumentiInConsegna(Azienda)
        MailSequenzeDocumentiInScadenza(Azienda)
        MailLettereIntento(Azienda)
        MailListiniOffertaInScadenza(Azienda)
        MailOrdiniInRitardoDiConsegna(Azienda, "OCL")
        MailOrdiniInRitardoDiConsegna(Azienda, "OFN")
        MailCommesseFuoriBudget(Azienda)
        MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna(Azienda)
        MailErroriLifo(Azienda)
        MailLottiInPreScadenza(Azienda)
        MailControlloProgressivoFatturaProtocolloVendita(Azienda)
        MailControlloVendutoAnomalo(Azienda)
        MailAccessiPlus(Azienda)
        MailAccessiPlusWeb(Azienda)
        MailTimeAttivita(Azienda)
        MailTimePresenze(Azienda)
        MailEsistenzeNegativeGiornaliere(Azienda)
        MailSottoScorta(Azienda)
        MailControlloFatturazioneElettronica(Azienda)
        WebEdiOrdiniClienti(Azienda)
        StampaDocumentiBackGround(Azienda)
        ModulaWmsJobs(Azienda)
        WebServiceDoganeSync(Azienda)
        ImportDaaSync(Azienda)
        ImportScrignoSync(Azienda)
        DocumentiImpiantiSync(Azienda)
        ProductionManagerSync(Azienda)
        ProduzioneTranciatiSync(Azienda)
        ImportDdtStefSync(Azienda)
        ImportProduzionePrisaViaSync(Azienda)
        ImportMacOpeDrv01Sync(Azienda)
        ImportMacOpeDrv02Sync(Azienda)
        ImportMacOpeDrv04Sync(Azienda)
        ImportMacOpeDrv05Sync(Azienda)
        ImportMacOpeDrv06Sync(Azienda)
        ImportAllegatiSync(Azienda)
        FatSdiSync(Azienda)
        ReWiDeSync(Azienda)
        ReWiDeMailControlloEsistenzePlusReWiDe(Azienda)
        MailErroriProgramma(Azienda)
        MailPrisaViaReport(Azienda)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Il punto di ingresso principale del processo
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GoPlusService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "GoPlusService"
    End Sub

End Class
