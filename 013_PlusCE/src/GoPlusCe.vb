' Holds the session state of a handheld client and the data helpers its forms call. The
' constructor reads the terminal settings file and runs an initialization procedure that fills
' dozens of private settings. It then opens one long-lived SqlConnection, which the
' stored-procedure helpers share through ExecuteNonQuery; that wrapper reconnects and retries up
' to three times. Lookups turn a table name into a procedure call (SearchTable, with two small
' description caches in front), a modal search form (SearchGrid) or a bound DataTable
' (SearchGridBind). The remaining members convert integer dates, configure GoMaskCE controls, send
' print requests to a TCP server, and show localized messages with configurable sounds.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Reflection
Imports GoMaskCE

Partial Public Class GoPlusCe

    Const m_MaxCacheItems As Integer = 30

    ''' <summary>
    ''' InitializeForm gives this title to forms whose Name begins with "fp". MsgBoxErr and
    ''' MsgBoxStd use it as the caption of every message box.
    ''' </summary>
    Private m_TitleApp As String = "Plus 2015 CE"
    ''' <summary>
    ''' Title that InitializeForm gives to every form whose Name does not begin with "fp", such as
    ''' the fw search forms opened by SearchGrid.
    ''' </summary>
    Private m_TitleSearchApp As String = "F2=Cambia ricerca"

    Private m_AppId As Integer = 0
    Private m_TerminalID As String = ""
    ''' <summary>
    ''' Optional setting: it stays 0 when PlusCE.xml has no TerminalBatchID element.
    ''' </summary>
    Private m_TerminalBatchID As Integer = 0
    ''' <summary>
    ''' Shared connection used by every stored-procedure helper. ExecuteNonQueryWithCheckError may
    ''' replace it with a new instance on any call, disposing the old one.
    ''' </summary>
    Private m_Connection As SqlConnection
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' Idle limit in seconds. When more time than this has passed since m_ConnectionOpenLast, the
    ''' next command reopens the connection first. If the initialization procedure fails before
    ''' setting it, it stays 0, so any command run after the smallest elapsed time reconnects.
    ''' </summary>
    Private m_ConnectionPolling As Integer = 0
    ''' <summary>
    ''' Stamped when the connection is opened and again before each command runs. The idle test in
    ''' ExecuteNonQueryWithCheckError measures from this time.
    ''' </summary>
    Private m_ConnectionOpenLast As Date
    ''' <summary>
    ''' Database name parsed from the connection string by the constructor. It stays empty when no
    ''' Database or Initial Catalog item is present.
    ''' </summary>
    Private m_DataBase As String = ""
    ''' <summary>
    ''' Integer date returned by the initialization procedure and exposed by DateNow. It stays 0 if
    ''' that call fails before reaching it.
    ''' </summary>
    Private m_DateNow As Integer = 0
    Private m_Azienda As String = ""
    Private m_Utente As String = ""
    Private m_JUtilizzatore As String = ""
    ''' <summary>
    ''' Address of the print server. This loopback default, together with port 0, is kept only when
    ''' initialization fails before replacing them.
    ''' </summary>
    Private m_ServerAddress As IPAddress = System.Net.IPAddress.Parse("127.0.0.1")
    ''' <summary>
    ''' Port used by StampaDocumento and StampaEtichetta, taken from the initialization procedure.
    ''' </summary>
    Private m_ServerPort As Integer = 0
    Private m_PathAggiornamenti As String = ""
    Private m_NoAggiornamenti As Boolean = False
    Private m_BarCodeSuffix As String = "000"
    ''' <summary>
    ''' Sound codes read by PlayBeep for confirmations and for errors. A message code of "0" means
    ''' no sound; any other value names a .wav file. Volume codes "0" to "5" map onto Volumes.
    ''' </summary>
    Private m_TpSoundCnfMsg As String
    Private m_TpSoundCnfVol As String
    Private m_TpSoundErrMsg As String
    Private m_TpSoundErrVol As String
    ''' <summary>
    ''' Comma-separated font settings handed to GoMaskCE by InitializeGoMask. The initialization
    ''' procedure replaces this default when it succeeds.
    ''' </summary>
    Private m_FontPack As String = "Arial,14,Tahoma,08,10,08,10,10,10"
    Private m_JValuta As String = ""
    Private m_JDep As String = ""
    Private m_LenCa As Short = 0
    Private m_Lotti As Boolean = False
    Private m_DataOraDocAcc As Boolean = False
    ''' <summary>
    ''' Decimal counts that GetNumberDecimals returns, without any query, for the types QT, SCO,
    ''' PRV, MAN, PESO and ADD.
    ''' </summary>
    Private m_NDecQt As Short = 0
    Private m_NDecSco As Short = 0
    Private m_NDecPrv As Short = 0
    Private m_NDecMan As Short = 0
    Private m_NDecPeso As Short = 0
    Private m_NDecAdd As Short = 0
    ''' <summary>
    ''' Two-character language code. MsgBoxErr and MsgBoxStd compare it to "EN" ignoring case,
    ''' GetMessage matches it with Select Case, and InitializeGoMask passes it to GoMaskCE. It stays
    ''' Nothing when initialization fails before reading it.
    ''' </summary>
    Private m_Lingua As String
    Private m_Tastiera As String
    Private m_Pantheon As Boolean

    ''' <summary>
    ''' Builds the session in a fixed order: settings file, database name, initialization procedure
    ''' or its fallback, and finally the long-lived connection. A missing PlusCE.xml shows a message
    ''' box and returns early. In that case nothing else is set and m_Connection stays Nothing for
    ''' every later data call.
    ''' </summary>
    Sub New()

        ' PlusCE.xml is looked up next to the running assembly, through PathApp, not in the
        ' current directory.
        Dim PathApp As String = Path.Combine(Me.PathApp, "PlusCE.xml")
        If Not System.IO.File.Exists(PathApp) Then
            MsgBox("File PlusCE.xml not found")
            Exit Sub
        End If

        ' XmlDocument.Load throws on a file that is not well-formed XML. The constructor does not
        ' catch that, so construction fails.
        Dim XmlSettings As New XmlDocument
        XmlSettings.Load(PathApp)
        ' TerminalID and ConnectionString are required. Item(0) is Nothing when the element is
        ' absent, and reading InnerText then throws out of the constructor.
        m_TerminalID = XmlSettings.GetElementsByTagName("TerminalID").Item(0).InnerText
        m_ConnectionString = XmlSettings.GetElementsByTagName("ConnectionString").Item(0).InnerText
        ' Count converts to True when it is not zero, so the batch ID is read only when the
        ' element exists. Convert.ToInt32 throws on text that is not a whole number.
        If XmlSettings.GetElementsByTagName("TerminalBatchID").Count Then m_TerminalBatchID = Convert.ToInt32(XmlSettings.GetElementsByTagName("TerminalBatchID").Item(0).InnerText)

        ' Scans the connection string for the database name. For "Data Source=db01;Initial
        ' Catalog=Stock" the second item splits into exactly two parts, its key matches, and
        ' m_DataBase becomes "Stock". Items with no "=" or with more than one are skipped, and the
        ' first match ends the loop.
        Dim Items() As String = m_ConnectionString.Split(";")
        Dim ItemValue() As String
        For i As Short = 0 To UBound(Items)
            ItemValue = Items(i).Split("=")
            ' StrComp with CompareMethod.Text ignores case, and Trim removes spaces around the
            ' key. So "database", " Database " and "initial catalog" all match, while
            ' "InitialCatalog" without the space does not.
            If (UBound(ItemValue) = 1) AndAlso _
               ((StrComp(ItemValue(0).Trim, "DATABASE", CompareMethod.Text) = 0) Or _
                (StrComp(ItemValue(0).Trim, "INITIAL CATALOG", CompareMethod.Text) = 0)) Then
                ' The value is trimmed but otherwise kept as written, including any quotes or
                ' brackets around it.
                m_DataBase = ItemValue(1).Trim
                Exit For
            End If
        Next

        ' Runs the initialization procedure on its own short-lived connection. Any exception in
        ' this block sends control to the fallback below, whether it comes from opening, running,
        ' a failed conversion of a returned value or an unparsable server address. Fields assigned
        ' before the failing line keep their new values; later ones keep their defaults.
        Try
            Using InitConnection As New SqlConnection(m_ConnectionString)
                InitConnection.Open()
                ' sp_WinCe_Inizializza takes the terminal code and returns every session setting
                ' as an output parameter. The values are read back below once ExecuteNonQuery has
                ' returned.
                Using Cmd As New SqlCommand("sp_WinCe_Inizializza", InitConnection)
                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        ' @JTerminale is VarChar(6), so a longer terminal code is cut to the
                        ' parameter size when sent.
                        .Parameters.Add("@JTerminale", SqlDbType.VarChar, 6)
                        .Parameters("@JTerminale").Direction = ParameterDirection.Input
                        .Parameters("@JTerminale").Value = m_TerminalID
                        .Parameters.Add("@DateNow", SqlDbType.Int)
                        .Parameters("@DateNow").Direction = ParameterDirection.Output
                        .Parameters.Add("@Azienda", SqlDbType.VarChar, 3)
                        .Parameters("@Azienda").Direction = ParameterDirection.Output
                        .Parameters.Add("@Utente", SqlDbType.VarChar, 3)
                        .Parameters("@Utente").Direction = ParameterDirection.Output
                        .Parameters.Add("@JUtilizzatore", SqlDbType.VarChar, 4)
                        .Parameters("@JUtilizzatore").Direction = ParameterDirection.Output
                        .Parameters.Add("@ConnectionPolling", SqlDbType.SmallInt)
                        .Parameters("@ConnectionPolling").Direction = ParameterDirection.Output
                        .Parameters.Add("@ServerAddress", SqlDbType.VarChar, 30)
                        .Parameters("@ServerAddress").Direction = ParameterDirection.Output
                        .Parameters.Add("@ServerPort", SqlDbType.Int)
                        .Parameters("@ServerPort").Direction = ParameterDirection.Output
                        .Parameters.Add("@PathAggiornamenti", SqlDbType.VarChar, 150)
                        .Parameters("@PathAggiornamenti").Direction = ParameterDirection.Output
                        .Parameters.Add("@NoAggiornamenti", SqlDbType.Bit)
                        .Parameters("@NoAggiornamenti").Direction = ParameterDirection.Output
                        .Parameters.Add("@BarCodeSuffix", SqlDbType.Char, 3)
                        .Parameters("@BarCodeSuffix").Direction = ParameterDirection.Output
                        .Parameters.Add("@TpSoundCnfMsg", SqlDbType.Char, 1)
                        .Parameters("@TpSoundCnfMsg").Direction = ParameterDirection.Output
                        .Parameters.Add("@TpSoundCnfVol", SqlDbType.Char, 1)
                        .Parameters("@TpSoundCnfVol").Direction = ParameterDirection.Output
                        .Parameters.Add("@TpSoundErrMsg", SqlDbType.Char, 1)
                        .Parameters("@TpSoundErrMsg").Direction = ParameterDirection.Output
                        .Parameters.Add("@TpSoundErrVol", SqlDbType.Char, 1)
                        .Parameters("@TpSoundErrVol").Direction = ParameterDirection.Output
                        .Parameters.Add("@FontPack", SqlDbType.VarChar, 50)
                        .Parameters("@FontPack").Direction = ParameterDirection.Output
                        .Parameters.Add("@JValuta", SqlDbType.VarChar, 3)
                        .Parameters("@JValuta").Direction = ParameterDirection.Output
                        .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                        .Parameters("@JDep").Direction = ParameterDirection.Output
                        .Parameters.Add("@LenCa", SqlDbType.SmallInt)
                        .Parameters("@LenCa").Direction = ParameterDirection.Output
                        .Parameters.Add("@Lotti", SqlDbType.Bit)
                        .Parameters("@Lotti").Direction = ParameterDirection.Output
                        .Parameters.Add("@DataOraDocAcc", SqlDbType.Bit)
                        .Parameters("@DataOraDocAcc").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecQt", SqlDbType.SmallInt)
                        .Parameters("@NDecQt").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecSco", SqlDbType.SmallInt)
                        .Parameters("@NDecSco").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecPrv", SqlDbType.SmallInt)
                        .Parameters("@NDecPrv").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecMan", SqlDbType.SmallInt)
                        .Parameters("@NDecMan").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecPeso", SqlDbType.SmallInt)
                        .Parameters("@NDecPeso").Direction = ParameterDirection.Output
                        .Parameters.Add("@NDecAdd", SqlDbType.SmallInt)
                        .Parameters("@NDecAdd").Direction = ParameterDirection.Output
                        .Parameters.Add("@Lingua", SqlDbType.Char, 2)
                        .Parameters("@Lingua").Direction = ParameterDirection.Output
                        .Parameters.Add("@Tastiera", SqlDbType.Char, 1)
                        .Parameters("@Tastiera").Direction = ParameterDirection.Output
                        .Parameters.Add("@Pantheon", SqlDbType.Bit)
                        .Parameters("@Pantheon").Direction = ParameterDirection.Output
                        ' This call goes straight to SqlCommand, not through the retrying
                        ' ExecuteNonQuery wrapper. A failure therefore falls to the Catch at once.
                        .ExecuteNonQuery()
                        ' These assignments rely on implicit conversion of Value. A DBNull in a
                        ' numeric or Boolean output throws here and moves control to the fallback.
                        m_DateNow = .Parameters("@DateNow").Value
                        m_Azienda = .Parameters("@Azienda").Value.ToString.Trim
                        m_Utente = .Parameters("@Utente").Value.ToString.Trim
                        m_JUtilizzatore = .Parameters("@JUtilizzatore").Value.ToString.Trim
                        m_ConnectionPolling = .Parameters("@ConnectionPolling").Value
                        ' IPAddress.Parse accepts only a literal address. A host name makes it
                        ' throw, which also lands in the fallback and leaves the loopback default
                        ' in place.
                        m_ServerAddress = System.Net.IPAddress.Parse(.Parameters("@ServerAddress").Value.ToString.Trim)
                        m_ServerPort = .Parameters("@ServerPort").Value
                        m_PathAggiornamenti = .Parameters("@PathAggiornamenti").Value.ToString.Trim
                        m_NoAggiornamenti = .Parameters("@NoAggiornamenti").Value
                        ' @BarCodeSuffix is Char(3), so a two-character value comes back padded
                        ' with a space. Trim stores it without the padding, for example "AB "
                        ' becomes "AB".
                        m_BarCodeSuffix = .Parameters("@BarCodeSuffix").Value.ToString.Trim
                        m_TpSoundCnfMsg = .Parameters("@TpSoundCnfMsg").Value.ToString.Trim
                        m_TpSoundCnfVol = .Parameters("@TpSoundCnfVol").Value.ToString.Trim
                        m_TpSoundErrMsg = .Parameters("@TpSoundErrMsg").Value.ToString.Trim
                        m_TpSoundErrVol = .Parameters("@TpSoundErrVol").Value.ToString.Trim
                        m_FontPack = .Parameters("@FontPack").Value.ToString.Trim
                        m_JValuta = .Parameters("@JValuta").Value.ToString.Trim
                        m_JDep = .Parameters("@JDep").Value.ToString.Trim
                        ' SmallInt and Bit outputs are converted implicitly to Short and Boolean.
                        m_LenCa = .Parameters("@LenCa").Value
                        m_Lotti = .Parameters("@Lotti").Value
                        m_DataOraDocAcc = .Parameters("@DataOraDocAcc").Value
                        m_NDecQt = .Parameters("@NDecQt").Value
                        m_NDecSco = .Parameters("@NDecSco").Value
                        m_NDecPrv = .Parameters("@NDecPrv").Value
                        m_NDecMan = .Parameters("@NDecMan").Value
                        m_NDecPeso = .Parameters("@NDecPeso").Value
                        m_NDecAdd = .Parameters("@NDecAdd").Value
                        ' Lingua, Tastiera and Pantheon are assigned without Trim, unlike the
                        ' string settings above.
                        m_Lingua = .Parameters("@Lingua").Value
                        m_Tastiera = .Parameters("@Tastiera").Value
                        m_Pantheon = .Parameters("@Pantheon").Value
                    End With
                End Using
            End Using
        Catch ex As Exception
            ' Fallback: recovers only the update path and the no-update flag, using plain queries
            ' on a fresh connection. It has no Try of its own, so a failure here propagates out of
            ' the constructor. Every other setting keeps its declared default or whatever was
            ' assigned before the exception.
            Using Connection As New SqlConnection(m_ConnectionString)
                Connection.Open()
                Using Cmd As New SqlCommand("SELECT PathAggiornamenti From ParamWce WHERE KeyTab = 0", Connection)
                    With Cmd
                        .CommandType = CommandType.Text
                        ' CommandTimeout 0 lets the query wait without a time limit.
                        .CommandTimeout = 0
                        Dim Reader As SqlDataReader = Cmd.ExecuteReader()
                        ' Only the first row is read. When no row has KeyTab 0, the path stays
                        ' empty.
                        If Reader.Read() Then m_PathAggiornamenti = Reader("PathAggiornamenti").ToString
                        Reader.Close()
                    End With
                End Using
                ' The terminal code goes in as the @JTab parameter, not as text joined into the
                ' SQL.
                Using Cmd As New SqlCommand("SELECT NoAggiornamenti From WinCeTerminali WHERE JTab = @JTab", Connection)
                    With Cmd
                        .CommandType = CommandType.Text
                        .CommandTimeout = 0
                        .Parameters.AddWithValue("@JTab", m_TerminalID)
                        Dim Reader As SqlDataReader = Cmd.ExecuteReader()
                        ' CBool parses the column's text form, so a bit value is read from "True"
                        ' or "False". When no row matches the terminal, the flag stays False.
                        If Reader.Read() Then m_NoAggiornamenti = CBool(Reader("NoAggiornamenti").ToString)
                        Reader.Close()
                    End With
                End Using
            End Using

        End Try

        ' The shared connection is opened only after initialization and is separate from the
        ' connections used above. An open failure here propagates out of the constructor.
        m_Connection = New SqlConnection(m_ConnectionString)
        m_Connection.Open()
        ' Starts the idle clock that ExecuteNonQueryWithCheckError checks.
        m_ConnectionOpenLast = Date.Now

    End Sub

    ''' <summary>
    ''' Releases the shared connection. The Nothing check makes a second call do nothing. After
    ''' this, helpers that run commands on m_Connection have no connection to use.
    ''' </summary>
    Sub Destroy()

        If Not (m_Connection Is Nothing) Then
            m_Connection.Close()
            m_Connection.Dispose()
            m_Connection = Nothing
        End If

    End Sub

    Public ReadOnly Property TitleApp() As String
        Get
            Return m_TitleApp
        End Get
    End Property

    Public ReadOnly Property TitleSearchApp() As String
        Get
            Return m_TitleSearchApp
        End Get
    End Property

    Public ReadOnly Property DateNow() As Integer
        Get
            Return m_DateNow
        End Get
    End Property

    Public ReadOnly Property PathApp() As String
        Get
            ' Folder of the running assembly. CodeBase is a file URI; Uri.LocalPath turns it into
            ' a local path, and GetDirectoryName drops the file name. The constructor reads
            ' PlusCE.xml from here, and PlayBeep reads the Sound folder from here.
            Return Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase).LocalPath)
        End Get
    End Property

    Public ReadOnly Property TerminalID() As String
        Get
            Return m_TerminalID
        End Get
    End Property

    Public ReadOnly Property TerminalBatchID() As Integer
        Get
            Return m_TerminalBatchID
        End Get
    End Property
    Public ReadOnly Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Returns the current shared connection. ExecuteNonQueryWithCheckError can swap in a new one,
    ''' so a reference read here may later point to a closed, disposed instance.
    ''' </summary>
    Public ReadOnly Property Connection() As SqlConnection
        Get
            Return m_Connection
        End Get
    End Property

    Public ReadOnly Property Utente() As String
        Get
            Return m_Utente
        End Get
    End Property

    Public ReadOnly Property JUtilizzatore() As String
        Get
            Return m_JUtilizzatore
        End Get
    End Property

    Public ReadOnly Property PathAggiornamenti() As String
        Get
            Return m_PathAggiornamenti
        End Get
    End Property

    Public ReadOnly Property NoAggiornamenti() As Boolean
        Get
            Return m_NoAggiornamenti
        End Get
    End Property

    Public ReadOnly Property BarCodeSuffix() As String
        Get
            Return m_BarCodeSuffix
        End Get
    End Property

    Public ReadOnly Property FontPack() As String
        Get
            Return m_FontPack
        End Get
    End Property

    Public ReadOnly Property Lingua() As String
        Get
            Return m_Lingua
        End Get
    End Property

    Public ReadOnly Property Tastiera() As String
        Get
            Return m_Tastiera
        End Get
    End Property

    Public ReadOnly Property Pantheon() As Boolean
        Get
            Return m_Pantheon
        End Get
    End Property

    Public ReadOnly Property JValuta() As String
        Get
            Return m_JValuta
        End Get
    End Property
    Public ReadOnly Property JDep() As String
        Get
            Return m_JDep
        End Get
    End Property
    Public ReadOnly Property LenCa() As Short
        Get
            Return m_LenCa
        End Get
    End Property
    Public ReadOnly Property Lotti() As Boolean
        Get
            Return m_Lotti
        End Get
    End Property
    Public ReadOnly Property DataOraDocAcc() As Boolean
        Get
            Return m_DataOraDocAcc
        End Get
    End Property

    ''' <summary>
    ''' Application code stamped on AggiornaArticolo and AggiornaPrezzo requests.
    ''' GetDataTerminaliApp, StampaDocumento and StampaEtichetta take their own AppId argument
    ''' instead.
    ''' </summary>
    Public Property AppId() As Integer
        Get
            Return m_AppId
        End Get
        Set(ByVal value As Integer)
            m_AppId = value
        End Set
    End Property

    ''' <summary>
    ''' Runs a command with up to three attempts. The first attempt reuses the shared connection
    ''' unless it is closed, broken or idle too long; the second and third always rebuild it first.
    ''' Only after the third failure is an error box shown, with the command text. No exception
    ''' reaches the caller, so callers read output parameters whether or not the command ran.
    ''' </summary>
    Public Sub ExecuteNonQuery(ByRef SqlCeCommand As SqlCommand)

        If ExecuteNonQueryWithCheckError(SqlCeCommand) Then
            Exit Sub
        End If

        If ExecuteNonQueryWithCheckError(SqlCeCommand, True) Then
            Exit Sub
        End If

        If ExecuteNonQueryWithCheckError(SqlCeCommand, True) Then
            Exit Sub
        End If

        ' 16 is passed as the MsgBoxStyle for the error box. MsgBoxErr also plays the error sound
        ' before showing it.
        MsgBoxErr("SQL command error (" & SqlCeCommand.CommandText & ")", "SQL command error (" & SqlCeCommand.CommandText & ")", 16)

    End Sub

    ''' <summary>
    ''' Returns True when the command ran and False when reconnecting or executing threw. The
    ''' connection is rebuilt when forced, when its state is Broken or Closed, or when idle longer
    ''' than m_ConnectionPolling seconds. With polling 60, a last use 75 seconds ago forces a
    ''' reconnect (75 &gt; 60), while 45 seconds ago reuses the connection.
    ''' </summary>
    Private Function ExecuteNonQueryWithCheckError(ByRef SqlCeCommand As SqlCommand, Optional ByVal ForceCloseConnection As Boolean = False) As Boolean

        ' m_Connection must be set here. Or evaluates every operand, so State is read even when
        ' ForceCloseConnection is True.
        If ForceCloseConnection Or _
           m_Connection.State = ConnectionState.Broken Or _
           m_Connection.State = ConnectionState.Closed Or _
           ((Date.Now - m_ConnectionOpenLast).TotalSeconds > m_ConnectionPolling) Then
            Try
                ' The old connection is closed and disposed before a new one is built from the
                ' same connection string.
                m_Connection.Close()
                m_Connection.Dispose()
                m_Connection = Nothing
                m_Connection = New SqlConnection(m_ConnectionString)
                m_Connection.Open()
                ' Points the command at the new connection; without this it would still hold the
                ' disposed one. Only this branch reassigns Connection, so when no reconnect
                ' happens the command keeps whatever connection it was built with.
                SqlCeCommand.Connection = m_Connection
            Catch ex As Exception
                ' A failure anywhere in the reconnect returns False without running the command,
                ' and ExecuteNonQuery moves on to its next attempt.
                Return False
            End Try
        End If
        ' The idle clock is reset before execution, so even a command that then fails counts as
        ' use of the connection.
        m_ConnectionOpenLast = Date.Now

        Try
            ' Any exception, including a timeout or an error raised inside the procedure, is
            ' caught and reported only as False.
            SqlCeCommand.ExecuteNonQuery()
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Looks up the description text for one code. Blank or zero keys return at once with Text ""
    ''' and Cancel False, without a query. Results for TabDes and CliFor are cached under a key
    ''' built from the length of Value1, Value1 and Value2.
    ''' </summary>
    Public Sub SearchTable( _
          ByVal TableName As String, _
          ByVal ReturnField As String, _
          ByVal Value1 As String, _
          ByVal Value2 As String, _
          ByVal Value3 As String, _
          ByVal Value4 As String, _
          ByVal Value5 As String, _
          ByVal Value6 As String, _
          ByRef Text As String, ByRef Cancel As Boolean _
      )

        Text = ""
        Cancel = False
        ' Key of the TabDes and CliFor caches, read here and written below.
        Dim CacheKey As String = Len(Value1) & "|" & Value1 & Value2

        ' Per-table guards. Tables not listed here, and listed ones that pass their guard, go on
        ' to the query. Val reads the leading number of a string, so "abc" and "" count as 0 and
        ' skip the query, while "12abc" counts as 12.
        Select Case TableName
            Case "TabDes"
                ' For TabDes the code to describe is in Value2, and Value1 also takes part in the
                ' cache key. Value1 "IVA" and Value2 "22" give the key "3|IVA22". The length
                ' prefix keeps "AB" plus "C" ("2|ABC") apart from "A" plus "BC" ("1|ABC").
                If Value2.Trim = "" Then Exit Sub
                If m_TabDesCache.Contains(CacheKey) Then
                    Text = m_TabDesCache(CacheKey)
                    Cancel = False
                    Exit Sub
                End If
            Case "CliFor"
                ' CliFor skips the query when Value2 reads as 0, including an empty or non-numeric
                ' string.
                If Val(Value2) = 0 Then Exit Sub
                If m_CliForCache.Contains(CacheKey) Then
                    Text = m_CliForCache(CacheKey)
                    Cancel = False
                    Exit Sub
                End If
            Case "Recapiti"
                ' Recapiti and Commesse are guarded on Value3, not Value2.
                If Val(Value3) = 0 Then Exit Sub
            Case "Commesse"
                If Val(Value3) = 0 Then Exit Sub
            Case "Articoli"
                ' Articoli is the only table guarded on Value1.
                If Value1.Trim = "" Then Exit Sub
            Case "DocTes"
                ' DocTes is guarded on Value4. The other values are still passed to the procedure
                ' unchanged.
                If Val(Value4) = 0 Then Exit Sub
            Case "DepVan"
                If Value2.Trim = "" Then Exit Sub
        End Select

        ' One stored procedure serves every table. It receives the table name and six string
        ' values, and returns the description in @Text and a flag in @Cancel. The command uses the
        ' shared connection and runs through ExecuteNonQuery, so it gets the reconnect and retry
        ' behaviour.
        Using SqlCeCommand As New SqlCommand("sp_WinCe_RicercaTabella", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                ' @TableName is VarChar(10), so a longer table name is cut to ten characters when
                ' sent.
                .Parameters.Add("@TableName", SqlDbType.VarChar, 10)
                .Parameters("@TableName").Direction = ParameterDirection.Input
                .Parameters("@TableName").Value = TableName
                ' Each value parameter is VarChar sized by m_MaxCacheItems, 30 characters. A
                ' longer input is cut to that size when sent.
                .Parameters.Add("@Value1", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value1").Direction = ParameterDirection.Input
                .Parameters("@Value1").Value = Value1
                .Parameters.Add("@Value2", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value2").Direction = ParameterDirection.Input
                .Parameters("@Value2").Value = Value2
                .Parameters.Add("@Value3", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value3").Direction = ParameterDirection.Input
                .Parameters("@Value3").Value = Value3
                .Parameters.Add("@Value4", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value4").Direction = ParameterDirection.Input
                .Parameters("@Value4").Value = Value4
                .Parameters.Add("@Value5", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value5").Direction = ParameterDirection.Input
                .Parameters("@Value5").Value = Value5
                .Parameters.Add("@Value6", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@Value6").Direction = ParameterDirection.Input
                .Parameters("@Value6").Value = Value6
                .Parameters.Add("@Text", SqlDbType.VarChar, 100)
                .Parameters("@Text").Direction = ParameterDirection.Output
                .Parameters.Add("@Cancel", SqlDbType.Bit)
                .Parameters("@Cancel").Direction = ParameterDirection.Output
                ' Goes through the retrying wrapper. If all three attempts fail, an error box
                ' appears and the outputs below are read as they stand.
                ExecuteNonQuery(SqlCeCommand)
                ' Text and Cancel take the procedure's outputs, whatever @Cancel says. The caller
                ' decides what a set Cancel means.
                Text = .Parameters("@Text").Value
                Cancel = .Parameters("@Cancel").Value
            End With
        End Using

        ' Only TabDes and CliFor are cached. Every other table is queried on each call that passes
        ' its guard.
        Select Case TableName
            Case "TabDes"
                ' Collection.Add takes the item first and the key second, so Text is stored under
                ' the key read above. Results with Cancel set are not cached. The
                ' count is checked before the add, so each cache stops at 31 entries. Entries are
                ' never removed while this object lives. Collection keys compare ignoring case.
                If Not Cancel And m_TabDesCache.Count <= m_MaxCacheItems Then m_TabDesCache.Add(Text, CacheKey)
            Case "CliFor"
                If Not Cancel And m_CliForCache.Count <= m_MaxCacheItems Then m_CliForCache.Add(Text, CacheKey)
        End Select

    End Sub

    ''' <summary>
    ''' Description caches keyed as in SearchTable. A description that changes on the server after
    ''' being cached keeps being returned until a new GoPlusCe is created.
    ''' </summary>
    Private m_TabDesCache As New Collection
    Private m_CliForCache As New Collection

    ''' <summary>
    ''' Opens the modal search form matching TableName and hands back the user's choice. Each form
    ''' gets this object through LoadForm, plus the search key and mode, the current value and
    ''' table-specific filters starting at Value1. SearchRefresh fills the form before ShowDialog
    ''' blocks, and afterwards Cancel and Value are copied from it. An unknown TableName opens
    ''' nothing and leaves every ByRef argument as passed.
    ''' </summary>
    Public Sub SearchGrid( _
          ByVal TableName As String, _
          ByVal SearchKey As String, _
          ByVal SearchDirect As Boolean, _
          ByVal ReturnField As String, _
          ByRef Value As Object, _
          ByRef Value1 As Object, _
          ByRef Value2 As Object, _
          ByRef Value3 As Object, _
          ByRef Value4 As Object, _
          ByRef Value5 As Object, _
          ByRef Value6 As Object, _
          ByRef Value7 As Object, _
          ByRef Value8 As Object, _
          ByRef Value9 As Object, _
          ByRef Cancel As Boolean _
      )

        Select Case TableName
            Case "TabDes"
                Dim Form As New fwTabDes
                With Form
                    ' LoadForm receives this object, so the form can reach the shared connection
                    ' and settings before any search runs.
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    .TpTab = Value1
                    .ReturnField = ReturnField
                    ' The filters are set before SearchRefresh, so the first refresh already uses
                    ' them. ShowDialog blocks until the user closes the form.
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                End With
            Case "CliFor"
                Dim Form As New fwCliFor
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    ' CliFor takes the account type from Value1 and the supplier type from Value2.
                    .TpConto = Value1
                    .TpForni = Value2
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                End With
            Case "Recapiti"
                Dim Form As New fwRecapi
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    ' Recapiti filters on account type, account code and address code from Value1
                    ' to Value3.
                    .TpConto = Value1
                    .JConto = Value2
                    .DRecapito = Value3
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                End With
            Case "Commesse"
                Dim Form As New fwCommes
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    .AnnoCommessa = Value1
                    .JSeqCommessa = Value2
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                    ' Commesse copies the form's year and sequence back into Value1 and Value2
                    ' after the dialog, replacing what the caller passed.
                    Value1 = .AnnoCommessa
                    Value2 = .JSeqCommessa
                End With
            Case "Articoli"
                Dim Form As New fwArtico
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    ' Articoli and DepVan both take a deposit code from Value1.
                    .JDep = Value1
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                End With
            Case "InpDoc"
                Dim Form As New fwInpDoc
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    ' InpDoc takes seven filter values. After the dialog closes, Value1 and Value3
                    ' receive the form's year and sequence; Value2 and the others are not written
                    ' back.
                    .Anno = Value1
                    .TpDoc = Value2
                    .JSeqDoc = Value3
                    .TpConto = Value4
                    .JConto = Value5
                    .Evaso = Value6
                    .RigaZero = Value7
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                    Value1 = .Anno
                    Value3 = .JSeqDoc
                End With
            Case "DepVan"
                Dim Form As New fwDepVan
                With Form
                    .LoadForm(Me)
                    .SearchKey = SearchKey
                    .SearchDirect = SearchDirect
                    .SearchValue = Value
                    .JDep = Value1
                    .ReturnField = ReturnField
                    .SearchRefresh()
                    .ShowDialog()
                    Cancel = .Cancel
                    Value = .ReturnValue
                End With
        End Select

    End Sub

    ''' <summary>
    ''' Fills a grid's BindingSource from the per-table _Key stored procedure. Value1 onward are
    ''' positional filters whose meaning depends on TableName; for InpDoc, Value1 is the document
    ''' type here but the year in SearchGrid. The adapter works from the connection string, not the
    ''' shared connection, so Fill opens and closes its own connection and gets none of
    ''' ExecuteNonQuery's retries.
    ''' </summary>
    Public Sub SearchGridBind( _
          ByVal TableName As String, _
          ByVal KeyName As String, _
          ByVal Value1 As Object, _
          ByVal Value2 As Object, _
          ByVal Value3 As Object, _
          ByVal Value4 As Object, _
          ByVal Value5 As Object, _
          ByVal Value6 As Object, _
          ByVal Value7 As Object, _
          ByVal Value8 As Object, _
          ByVal Value9 As Object, _
          ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean _
      )

        ' The command text starts empty and is set for each table in the Select below.
        Dim DataAdapter As New SqlDataAdapter("", m_ConnectionString)

        Select Case TableName
            Case "TabDes"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeTabDes_Key"
                    ' @KeyName is VarChar(15) and tells the procedure which key column to search
                    ' on.
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@TpTab", SqlDbType.VarChar, 9)
                    .Parameters("@TpTab").Direction = ParameterDirection.Input
                    .Parameters("@TpTab").Value = Value1
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    .Parameters("@KeyValue").Value = Value2
                End With
            Case "CliFor"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeCliFor_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                    .Parameters("@TpConto").Direction = ParameterDirection.Input
                    .Parameters("@TpConto").Value = Value1
                    .Parameters.Add("@TpForni", SqlDbType.Char, 1)
                    .Parameters("@TpForni").Direction = ParameterDirection.Input
                    .Parameters("@TpForni").Value = Value2
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    ' @KeyValue is sent as text through ToString, so a numeric key like 1024
                    ' arrives as "1024". Value3 must not be Nothing here, or ToString throws.
                    .Parameters("@KeyValue").Value = Value3.ToString
                End With
            Case "Recapiti"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeRecapiti_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                    .Parameters("@TpConto").Direction = ParameterDirection.Input
                    .Parameters("@TpConto").Value = Value1
                    ' @JConto and @DRecapito are Int, so Value2 and Value3 must convert to whole
                    ' numbers when the command runs.
                    .Parameters.Add("@JConto", SqlDbType.Int)
                    .Parameters("@JConto").Direction = ParameterDirection.Input
                    .Parameters("@JConto").Value = Value2
                    .Parameters.Add("@DRecapito", SqlDbType.Int)
                    .Parameters("@DRecapito").Direction = ParameterDirection.Input
                    .Parameters("@DRecapito").Value = Value3
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    .Parameters("@KeyValue").Value = Value4.ToString
                End With
            Case "Commesse"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeCommesse_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@AnnoCommessa", SqlDbType.SmallInt)
                    .Parameters("@AnnoCommessa").Direction = ParameterDirection.Input
                    .Parameters("@AnnoCommessa").Value = Value1
                    .Parameters.Add("@JSeqCommessa", SqlDbType.VarChar, 3)
                    .Parameters("@JSeqCommessa").Direction = ParameterDirection.Input
                    .Parameters("@JSeqCommessa").Value = Value2
                    .Parameters.Add("@JCliente", SqlDbType.Int)
                    .Parameters("@JCliente").Direction = ParameterDirection.Input
                    .Parameters("@JCliente").Value = Value3
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    ' Commesse sends its key from Value4, after year, sequence and customer code.
                    .Parameters("@KeyValue").Value = Value4.ToString
                End With
            Case "Articoli"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeArticoli_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                    .Parameters("@JDep").Direction = ParameterDirection.Input
                    .Parameters("@JDep").Value = Value1
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    ' Articoli sends its key from Value2, after the deposit code.
                    .Parameters("@KeyValue").Value = Value2.ToString
                End With
            Case "InpDoc"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDocTes_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@TpDoc", SqlDbType.Char, 3)
                    .Parameters("@TpDoc").Direction = ParameterDirection.Input
                    .Parameters("@TpDoc").Value = Value1
                    .Parameters.Add("@JSeqDoc", SqlDbType.VarChar, 3)
                    .Parameters("@JSeqDoc").Direction = ParameterDirection.Input
                    .Parameters("@JSeqDoc").Value = Value2
                    .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                    .Parameters("@TpConto").Direction = ParameterDirection.Input
                    .Parameters("@TpConto").Value = Value3
                    .Parameters.Add("@JConto", SqlDbType.Int)
                    .Parameters("@JConto").Direction = ParameterDirection.Input
                    .Parameters("@JConto").Value = Value4
                    .Parameters.Add("@Evaso", SqlDbType.VarChar, 1)
                    .Parameters("@Evaso").Direction = ParameterDirection.Input
                    .Parameters("@Evaso").Value = Value5
                    .Parameters.Add("@DDoc", SqlDbType.Int)
                    .Parameters("@DDoc").Direction = ParameterDirection.Input
                    .Parameters("@DDoc").Value = Value6
                    .Parameters.Add("@SoloStDoc", SqlDbType.Bit)
                    .Parameters("@SoloStDoc").Direction = ParameterDirection.Input
                    ' "S" or "s" in Value7 gives True, and anything else, "N" or an empty string
                    ' included, gives False. Value8 for @RigaZero and Value3 for the DocRig
                    ' @OrderDesc follow the same rule.
                    .Parameters("@SoloStDoc").Value = (StrComp(Value7, "S", CompareMethod.Text) = 0)
                    .Parameters.Add("@RigaZero", SqlDbType.Bit)
                    .Parameters("@RigaZero").Direction = ParameterDirection.Input
                    .Parameters("@RigaZero").Value = (StrComp(Value8, "S", CompareMethod.Text) = 0)
                End With
            Case "DocRig"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDocRig_Key"
                    ' DocRig, DocOrd, DocSpe and DocSel take no @KeyName, so KeyName has no effect
                    ' for them.
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = Value1
                    .Parameters.Add("@Evaso", SqlDbType.VarChar, 1)
                    .Parameters("@Evaso").Direction = ParameterDirection.Input
                    .Parameters("@Evaso").Value = Value2
                    .Parameters.Add("@OrderDesc", SqlDbType.Bit)
                    .Parameters("@OrderDesc").Direction = ParameterDirection.Input
                    .Parameters("@OrderDesc").Value = (StrComp(Value3, "S", CompareMethod.Text) = 0)
                End With
            Case "DocOrd"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDocOrd_Key"
                    ' @HostId is Char(12), the same width as the value GetHostId builds.
                    .Parameters.Add("@HostId", SqlDbType.Char, 12)
                    .Parameters("@HostId").Direction = ParameterDirection.Input
                    .Parameters("@HostId").Value = Value1
                    .Parameters.Add("@AppId", SqlDbType.Int)
                    .Parameters("@AppId").Direction = ParameterDirection.Input
                    .Parameters("@AppId").Value = Value2
                    .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                    .Parameters("@JDep").Direction = ParameterDirection.Input
                    .Parameters("@JDep").Value = Value3
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = Value4
                    .Parameters.Add("@DocOrdId", SqlDbType.Int)
                    .Parameters("@DocOrdId").Direction = ParameterDirection.Input
                    .Parameters("@DocOrdId").Value = Value5
                End With
            Case "DocSpe"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDocSpe_Key"
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = Value1
                    .Parameters.Add("@DocSpeId", SqlDbType.Int)
                    .Parameters("@DocSpeId").Direction = ParameterDirection.Input
                    .Parameters("@DocSpeId").Value = Value2
                End With
            Case "DocSel"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDocSel_Key"
                    .Parameters.Add("@HostId", SqlDbType.Char, 12)
                    .Parameters("@HostId").Direction = ParameterDirection.Input
                    .Parameters("@HostId").Value = Value1
                End With
            Case "DepVan"
                With DataAdapter.SelectCommand()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sp_WinCeDepVan_Key"
                    .Parameters.Add("@KeyName", SqlDbType.VarChar, 15)
                    .Parameters("@KeyName").Direction = ParameterDirection.Input
                    .Parameters("@KeyName").Value = KeyName
                    .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                    .Parameters("@JDep").Direction = ParameterDirection.Input
                    .Parameters("@JDep").Value = Value1
                    .Parameters.Add("@KeyValue", SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@KeyValue").Direction = ParameterDirection.Input
                    .Parameters("@KeyValue").Value = Value2
                End With
        End Select

        ' The DataTable is named after TableName and becomes the BindingSource's DataSource,
        ' replacing any previous one.
        Dim Table As New DataTable(TableName)
        ' Fill opens the adapter's connection, runs the procedure and closes the connection again.
        ' An error propagates to the caller with no message box and no retry.
        DataAdapter.Fill(Table)
        GridBindingSource.DataSource = Table
        ' Cancel is True when no rows come back, for example when the key matches nothing.
        Cancel = Table.Rows.Count = 0

    End Sub

    ''' <summary>
    ''' Gives every form the same window style: maximized, with no minimize or maximize box and no
    ''' autoscroll. The title depends on the first two letters of the form's Name: "fp" gives the
    ''' application title and anything else gives the search title. A Name shorter than two
    ''' characters makes Substring throw.
    ''' </summary>
    Public Sub InitializeForm(ByRef FormObj As System.Windows.Forms.Form)

        With FormObj
            .Text = IIf(FormObj.Name.Substring(0, 2) = "fp", m_TitleApp, m_TitleSearchApp)
            .AutoScroll = False
            .ControlBox = True
            .MaximizeBox = False
            .MinimizeBox = False
            .WindowState = FormWindowState.Maximized
        End With

    End Sub

    ''' <summary>
    ''' Screen working width minus the form's side borders. The border total is halved with integer
    ''' division and doubled. A form 240 wide with client width 234 loses 6, 3 per side, while a
    ''' difference of 5 also becomes 4.
    ''' </summary>
    Public Function FormWorkingAreaWidth(ByRef FormObj As System.Windows.Forms.Form) As Integer
        Return _
            Screen.PrimaryScreen.WorkingArea.Width - _
            (((FormObj.Width - FormObj.ClientSize.Width) \ 2) * 2)
    End Function

    ''' <summary>
    ''' Screen working height minus everything outside the client area. For a form 320 high with
    ''' client height 294, the 26 pixels of title bar and borders are removed.
    ''' </summary>
    Public Function FormWorkingAreaHeight(ByRef FormObj As System.Windows.Forms.Form) As Integer
        Return _
            Screen.PrimaryScreen.WorkingArea.Height - _
            FormObj.Height + _
            FormObj.ClientSize.Height
    End Function

    ''' <summary>
    ''' Sizes a GoMaskCE control to the form's usable client area at the top-left corner, then gives
    ''' it the session language, loads its definitions and applies the font pack. Language is
    ''' already set when ReadFileDefinitions runs, and FontPack is applied only after it.
    ''' </summary>
    Public Sub InitializeGoMask(ByRef FormObj As System.Windows.Forms.Form, ByRef GoMaskObj As GoMaskCE.GoMaskCE)

        With GoMaskObj
            .Bounds = New Rectangle(0, 0, FormWorkingAreaWidth(FormObj), FormWorkingAreaHeight(FormObj))
            .Language = m_Lingua
            .ReadFileDefinitions()
            .FontPack = m_FontPack
        End With

    End Sub


    ''' <summary>
    ''' Sets the lot and expiry fields of a mask from its TpLotto value. "T" and "M" enable only
    ''' YLotto, "L" and "E" enable both, and "D" enables only DScadenza. Any other value, empty
    ''' included, disables both. The expiry type is VarDateShort for "L" and VarDate for every other
    ''' value.
    ''' </summary>
    Public Sub ImpostaControlliLotto(ByRef GoMaskObj As GoMaskCE.GoMaskCE)

        With GoMaskObj
            Select Case .Value("TpLotto")
                Case "T"
                    .Enabled("YLotto") = True
                    .Enabled("DScadenza") = False
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDate
                Case "L"
                    .Enabled("YLotto") = True
                    .Enabled("DScadenza") = True
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDateShort
                Case "E"
                    .Enabled("YLotto") = True
                    .Enabled("DScadenza") = True
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDate
                Case "D"
                    .Enabled("YLotto") = False
                    .Enabled("DScadenza") = True
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDate
                Case "M"
                    .Enabled("YLotto") = True
                    .Enabled("DScadenza") = False
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDate
                Case Else
                    .Enabled("YLotto") = False
                    .Enabled("DScadenza") = False
                    .VarType("DScadenza") = GoMaskCE.GoMaskCE.eVarType.VarDate
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Turns an integer date in yyyyMMdd form into a Date. For 20150314, Anno = 2015, Mese =
    ''' floor(314 / 100) = 3 and Giorno = 314 - 300 = 14, giving 14 March 2015. DateSerial rolls
    ''' out-of-range months and days over instead of rejecting them.
    ''' </summary>
    Public Function GoDataToDate(ByVal Value As Integer) As Date

        ' Zero returns DateSerial(0, 0, 0) instead of raising an error.
        If Value = 0 Then Return DateSerial(0, 0, 0)

        Dim Anno As Integer = Math.Floor(Value / 10000)
        Dim Mese As Integer = Math.Floor((Value - (Anno * 10000)) / 100)
        Dim Giorno As Integer = Value - (Anno * 10000) - (Mese * 100)

        Return DateSerial(Anno, Mese, Giorno)

    End Function

    ''' <summary>
    ''' Inverse of GoDataToDate: formats the date as yyyyMMdd and parses the digits. 14 March 2015
    ''' becomes 20150314 and converts back to the same day.
    ''' </summary>
    Public Function DateToGoData(ByVal Value As Date) As Integer

        Return Convert.ToInt32(Format(Value, "yyyyMMdd"))

    End Function

    ''' <summary>
    ''' Gives the display text for an expiry date, consistent with ImpostaControlliLotto. "T" and
    ''' "M" show nothing and "L" uses the short date format. Every other type, unknown ones
    ''' included, uses the full date format. The integer date goes to GoMaskCE.FormatText unchanged.
    ''' </summary>
    Public Function DScadenzaLottoToText(ByRef GoMaskObj As GoMaskCE.GoMaskCE, ByVal TpLotto As String, ByVal DScadenza As Integer) As String

        Select Case TpLotto
            Case "T", "M"
                Return ""
            Case "L"
                Return GoMaskObj.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDateShort, DScadenza)
            Case Else
                Return GoMaskObj.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDate, DScadenza)
        End Select

    End Function

    ''' <summary>
    ''' Sends an article's location, handling-unit and position codes and stock thresholds for one
    ''' deposit, stamped with m_AppId. The call goes through the retrying ExecuteNonQuery, so a
    ''' failure ends in an error box rather than an exception.
    ''' </summary>
    Public Sub AggiornaArticolo(ByVal CaId As Integer, ByVal JDep As String, ByVal JUbiArt As String, _
                                ByVal WmsUdc As String, ByVal WmsPos As String, _
                                ByVal ScortaMin As Decimal, ByVal ScortaMax As Decimal, ByVal ScortaSic As Decimal)

        'AppId, @CaId, @JDep, @JUbiArt, @WmsUdc, @WmsPos, 
        '@ScortaMin, @ScortaMax, @ScortaSic
        Using SqlCeCommand As New SqlCommand("sp_WinCe_AggiornaArticolo", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId
                .Parameters.Add("@CaId", SqlDbType.Int)
                .Parameters("@CaId").Direction = ParameterDirection.Input
                .Parameters("@CaId").Value = CaId
                .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                .Parameters("@JDep").Direction = ParameterDirection.Input
                .Parameters("@JDep").Value = JDep
                ' @JUbiArt is VarChar(9), @WmsUdc VarChar(15) and @WmsPos VarChar(10). Longer
                ' inputs are cut to these sizes when sent.
                .Parameters.Add("@JUbiArt", SqlDbType.VarChar, 9)
                .Parameters("@JUbiArt").Direction = ParameterDirection.Input
                .Parameters("@JUbiArt").Value = JUbiArt
                .Parameters.Add("@WmsUdc", SqlDbType.VarChar, 15)
                .Parameters("@WmsUdc").Direction = ParameterDirection.Input
                .Parameters("@WmsUdc").Value = WmsUdc
                .Parameters.Add("@WmsPos", SqlDbType.VarChar, 10)
                .Parameters("@WmsPos").Direction = ParameterDirection.Input
                .Parameters("@WmsPos").Value = WmsPos
                .Parameters.Add("@ScortaMin", SqlDbType.Decimal)
                .Parameters("@ScortaMin").Direction = ParameterDirection.Input
                ' The Decimal parameters are declared with precision 18 and scale 5, which leaves
                ' five digits after the point.
                .Parameters("@ScortaMin").Precision = 18
                .Parameters("@ScortaMin").Scale = 5
                .Parameters("@ScortaMin").Value = ScortaMin
                .Parameters.Add("@ScortaMax", SqlDbType.Decimal)
                .Parameters("@ScortaMax").Direction = ParameterDirection.Input
                .Parameters("@ScortaMax").Precision = 18
                .Parameters("@ScortaMax").Scale = 5
                .Parameters("@ScortaMax").Value = ScortaMax
                .Parameters.Add("@ScortaSic", SqlDbType.Decimal)
                .Parameters("@ScortaSic").Direction = ParameterDirection.Input
                .Parameters("@ScortaSic").Precision = 18
                .Parameters("@ScortaSic").Scale = 5
                .Parameters("@ScortaSic").Value = ScortaSic
                ExecuteNonQuery(SqlCeCommand)
            End With
        End Using

    End Sub


    ''' <summary>
    ''' Sends one price for a currency, price list, article, variant and validity date, stamped with
    ''' m_AppId, through the retrying ExecuteNonQuery. DValidita is passed as a plain integer.
    ''' </summary>
    Public Sub AggiornaPrezzo(ByVal JValuta As String, ByVal JListino As String, ByVal CaId As Integer, ByVal VarId As Integer, ByVal DValidita As Integer, ByVal Pz As Decimal)

        Using SqlCeCommand As New SqlCommand("sp_WinCe_AggiornaPrezzo", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId
                .Parameters.Add("@JValuta", SqlDbType.VarChar, 3)
                .Parameters("@JValuta").Direction = ParameterDirection.Input
                .Parameters("@JValuta").Value = JValuta
                .Parameters.Add("@JListino", SqlDbType.VarChar, 4)
                .Parameters("@JListino").Direction = ParameterDirection.Input
                .Parameters("@JListino").Value = JListino
                .Parameters.Add("@CaId", SqlDbType.Int)
                .Parameters("@CaId").Direction = ParameterDirection.Input
                .Parameters("@CaId").Value = CaId
                .Parameters.Add("@VarId", SqlDbType.Int)
                .Parameters("@VarId").Direction = ParameterDirection.Input
                .Parameters("@VarId").Value = VarId
                .Parameters.Add("@DValidita", SqlDbType.Int)
                .Parameters("@DValidita").Direction = ParameterDirection.Input
                .Parameters("@DValidita").Value = DValidita
                .Parameters.Add("@Pz", SqlDbType.Decimal)
                .Parameters("@Pz").Direction = ParameterDirection.Input
                .Parameters("@Pz").Precision = 18
                .Parameters("@Pz").Scale = 5
                .Parameters("@Pz").Value = Pz
                ExecuteNonQuery(SqlCeCommand)
            End With
        End Using

    End Sub


    ''' <summary>
    ''' Per-application terminal settings filled by GetDataTerminaliApp, with one field per output
    ''' parameter. Fields starting with St hold one-character codes, most other string fields hold
    ''' trimmed codes, and the Boolean fields come from bit outputs.
    ''' </summary>
    Public Structure TerminaliAppType
        Public JTab As String
        Public DesMenu As String
        Public StYDoc As Char
        Public StDDoc As Char
        Public StYDdt As Char
        Public StDDdt As Char
        Public StJCauMaga As Char
        Public StAnnoDocRif As Char
        Public StJSeqDocRif As Char
        Public StYDocRif As Char
        Public StYCommessa As Char
        Public StJDep As Char
        Public StJDepPri As Char
        Public StJDepSec As Char
        Public StJVano As Char
        Public StJConto As Char
        Public StJContoDest As Char
        Public StJRecapito As Char
        Public StDesRecapito As Char
        Public StDConsegnaTes As Char
        Public StJValuta As Char
        Public StJListino As Char
        Public StJListino1 As Char
        Public StJListino2 As Char
        Public StJListino3 As Char
        Public StJAgente As Char
        Public StJIva As Char
        Public StJCompilatore As Char
        Public StJPreparatore As Char
        Public StYDocRifRiga As Char
        Public StBarCode As Char
        Public StCaBarCode As Char
        Public StDesArt As Char
        Public StJUbiArt As Char
        Public StWmsUdc As Char
        Public StWmsPos As Char
        Public StScortaMin As Char
        Public StScortaMax As Char
        Public StScortaSic As Char
        Public StYLotto As Char
        Public StDScadenza As Char
        Public StIdBarCode As Char
        Public StUm As Char
        Public StQt As Char
        Public StQtEsi As Char
        Public StQtRil As Char
        Public StQtCartone As Char
        Public StQtCartoneAcq As Char
        Public StQtCartoneVen As Char
        Public StQtCartoneBarCode As Char
        Public StPzNetto As Char
        Public StATotale As Char
        Public StDConsegnaRig As Char
        Public StPesiRig As Char
        Public StDCheckEsi As Char
        Public StTotQt As Char
        Public StTotImporto As Char
        Public StTotRighe As Char
        Public StCmdRighe As Char
        Public StGrdRighe As Char
        Public StArtPrel As Char
        Public StLottoPrel As Char
        Public StUltArtRead As Char
        Public StUltLottoRead As Char
        Public StDesCliForRec As Char
        Public StJPagamento As Char
        Public StJVettore As Char
        Public StJSpedizione As Char
        Public StJPorto As Char
        Public StJImballo As Char
        Public StColli As Char
        Public StPesoLordo As Char
        Public StPesoNetto As Char
        Public StDPartenza As Char
        Public StOraPartenza As Char
        Public StNote As Char
        Public StNEtichette As Char
        Public TpDoc As String
        Public JSeqDoc As String
        Public JCauMaga As String
        Public JDep As String
        Public JVano As String
        Public TpDocRif As String
        Public JSeqDocRif As String
        Public JSeqCommessa As String
        Public JRecapito As Integer
        Public JValuta As String
        Public JListino As String
        Public JListino1 As String
        Public JListino2 As String
        Public JListino3 As String
        Public JAgente As Integer
        Public JIva As String
        Public JSpedizione As String
        Public JPorto As String
        Public JImballo As String
        Public IdBarCode As String
        Public NEtichette As Short
        Public PrDDdt As Boolean
        Public PrJCompilatore As Boolean
        Public PrJPreparatore As Boolean
        Public TpDesArt As Char
        Public HtDesArt As Short
        Public TpTotImporto As Char
        Public ScanTimeout As Short
        Public MaxCifreQt As Short
        Public TpConfPrelOrd As Char
        Public TpRigaPrelOrd As Char
        Public TpMsgRigaNoOrd As Char
        Public TpMsgQtEvaso As Char
        Public PropArtPrelOrd As Boolean
        Public VisErrDocSpe As Boolean
        Public RicTotColli As Boolean
        Public RicTotPesi As Boolean
        Public FzCarRig As Boolean
        Public InsCaRem As Boolean
        Public YDocEquRif As Boolean
        Public TpQtInv As String
        Public TpStampa As Char
        Public ChkQtEsi As Char
        Public ReadBarCode As Boolean
        Public NoChkEsiLotto As Boolean
        Public ChkDScadenzaRif As Boolean
    End Structure

    ''' <summary>
    ''' Fills ValueType for one application code through sp_WinCeTerminaliApp_Get. Every setting
    ''' comes back as an output parameter, and each parameter added below has a matching assignment
    ''' after the call. Adding a setting means adding the parameter, the structure field and the
    ''' assignment together.
    ''' </summary>
    Public Sub GetDataTerminaliApp(ByVal AppId As Integer, ByRef ValueType As TerminaliAppType)

        Using SqlCeCommand As New SqlCommand("sp_WinCeTerminaliApp_Get", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = AppId
                ' @JTab and everything after it are outputs; @AppId is the only input.
                .Parameters.Add("@JTab", SqlDbType.VarChar, 6)
                .Parameters("@JTab").Direction = ParameterDirection.Output
                ' @DesMenu is sized by m_MaxCacheItems, which makes it 30 characters.
                .Parameters.Add("@DesMenu", SqlDbType.VarChar, m_MaxCacheItems)
                .Parameters("@DesMenu").Direction = ParameterDirection.Output
                .Parameters.Add("@StYDoc", SqlDbType.Char, 1)
                .Parameters("@StYDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@StDDoc", SqlDbType.Char, 1)
                .Parameters("@StDDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@StYDdt", SqlDbType.Char, 1)
                .Parameters("@StYDdt").Direction = ParameterDirection.Output
                .Parameters.Add("@StDDdt", SqlDbType.Char, 1)
                .Parameters("@StDDdt").Direction = ParameterDirection.Output
                .Parameters.Add("@StJCauMaga", SqlDbType.Char, 1)
                .Parameters("@StJCauMaga").Direction = ParameterDirection.Output
                .Parameters.Add("@StAnnoDocRif", SqlDbType.Char, 1)
                .Parameters("@StAnnoDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@StJSeqDocRif", SqlDbType.Char, 1)
                .Parameters("@StJSeqDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@StYDocRif", SqlDbType.Char, 1)
                .Parameters("@StYDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@StYCommessa", SqlDbType.Char, 1)
                .Parameters("@StYCommessa").Direction = ParameterDirection.Output
                .Parameters.Add("@StJDep", SqlDbType.Char, 1)
                .Parameters("@StJDep").Direction = ParameterDirection.Output
                .Parameters.Add("@StJDepPri", SqlDbType.Char, 1)
                .Parameters("@StJDepPri").Direction = ParameterDirection.Output
                .Parameters.Add("@StJDepSec", SqlDbType.Char, 1)
                .Parameters("@StJDepSec").Direction = ParameterDirection.Output
                .Parameters.Add("@StJVano", SqlDbType.Char, 1)
                .Parameters("@StJVano").Direction = ParameterDirection.Output
                .Parameters.Add("@StJConto", SqlDbType.Char, 1)
                .Parameters("@StJConto").Direction = ParameterDirection.Output
                .Parameters.Add("@StJContoDest", SqlDbType.Char, 1)
                .Parameters("@StJContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@StJRecapito", SqlDbType.Char, 1)
                .Parameters("@StJRecapito").Direction = ParameterDirection.Output
                .Parameters.Add("@StDesRecapito", SqlDbType.Char, 1)
                .Parameters("@StDesRecapito").Direction = ParameterDirection.Output
                .Parameters.Add("@StDConsegnaTes", SqlDbType.Char, 1)
                .Parameters("@StDConsegnaTes").Direction = ParameterDirection.Output
                .Parameters.Add("@StJValuta", SqlDbType.Char, 1)
                .Parameters("@StJValuta").Direction = ParameterDirection.Output
                .Parameters.Add("@StJListino", SqlDbType.Char, 1)
                .Parameters("@StJListino").Direction = ParameterDirection.Output
                .Parameters.Add("@StJListino1", SqlDbType.Char, 1)
                .Parameters("@StJListino1").Direction = ParameterDirection.Output
                .Parameters.Add("@StJListino2", SqlDbType.Char, 1)
                .Parameters("@StJListino2").Direction = ParameterDirection.Output
                .Parameters.Add("@StJListino3", SqlDbType.Char, 1)
                .Parameters("@StJListino3").Direction = ParameterDirection.Output
                .Parameters.Add("@StJAgente", SqlDbType.Char, 1)
                .Parameters("@StJAgente").Direction = ParameterDirection.Output
                .Parameters.Add("@StJIva", SqlDbType.Char, 1)
                .Parameters("@StJIva").Direction = ParameterDirection.Output
                .Parameters.Add("@StJCompilatore", SqlDbType.Char, 1)
                .Parameters("@StJCompilatore").Direction = ParameterDirection.Output
                .Parameters.Add("@StJPreparatore", SqlDbType.Char, 1)
                .Parameters("@StJPreparatore").Direction = ParameterDirection.Output
                .Parameters.Add("@StYDocRifRiga", SqlDbType.Char, 1)
                .Parameters("@StYDocRifRiga").Direction = ParameterDirection.Output
                .Parameters.Add("@StBarCode", SqlDbType.Char, 1)
                .Parameters("@StBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@StCaBarCode", SqlDbType.Char, 1)
                .Parameters("@StCaBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@StDesArt", SqlDbType.Char, 1)
                .Parameters("@StDesArt").Direction = ParameterDirection.Output
                .Parameters.Add("@StJUbiArt", SqlDbType.Char, 1)
                .Parameters("@StJUbiArt").Direction = ParameterDirection.Output
                .Parameters.Add("@StWmsUdc", SqlDbType.Char, 1)
                .Parameters("@StWmsUdc").Direction = ParameterDirection.Output
                .Parameters.Add("@StWmsPos", SqlDbType.Char, 1)
                .Parameters("@StWmsPos").Direction = ParameterDirection.Output
                .Parameters.Add("@StScortaMin", SqlDbType.Char, 1)
                .Parameters("@StScortaMin").Direction = ParameterDirection.Output
                .Parameters.Add("@StScortaMax", SqlDbType.Char, 1)
                .Parameters("@StScortaMax").Direction = ParameterDirection.Output
                .Parameters.Add("@StScortaSic", SqlDbType.Char, 1)
                .Parameters("@StScortaSic").Direction = ParameterDirection.Output
                .Parameters.Add("@StYLotto", SqlDbType.Char, 1)
                .Parameters("@StYLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@StDScadenza", SqlDbType.Char, 1)
                .Parameters("@StDScadenza").Direction = ParameterDirection.Output
                .Parameters.Add("@StIdBarCode", SqlDbType.Char, 1)
                .Parameters("@StIdBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@StUm", SqlDbType.Char, 1)
                .Parameters("@StUm").Direction = ParameterDirection.Output
                .Parameters.Add("@StQt", SqlDbType.Char, 1)
                .Parameters("@StQt").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtEsi", SqlDbType.Char, 1)
                .Parameters("@StQtEsi").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtRil", SqlDbType.Char, 1)
                .Parameters("@StQtRil").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtCartone", SqlDbType.Char, 1)
                .Parameters("@StQtCartone").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtCartoneAcq", SqlDbType.Char, 1)
                .Parameters("@StQtCartoneAcq").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtCartoneVen", SqlDbType.Char, 1)
                .Parameters("@StQtCartoneVen").Direction = ParameterDirection.Output
                .Parameters.Add("@StQtCartoneBarCode", SqlDbType.Char, 1)
                .Parameters("@StQtCartoneBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@StPzNetto", SqlDbType.Char, 1)
                .Parameters("@StPzNetto").Direction = ParameterDirection.Output
                .Parameters.Add("@StATotale", SqlDbType.Char, 1)
                .Parameters("@StATotale").Direction = ParameterDirection.Output
                .Parameters.Add("@StDConsegnaRig", SqlDbType.Char, 1)
                .Parameters("@StDConsegnaRig").Direction = ParameterDirection.Output
                .Parameters.Add("@StPesiRig", SqlDbType.Char, 1)
                .Parameters("@StPesiRig").Direction = ParameterDirection.Output
                .Parameters.Add("@StDCheckEsi", SqlDbType.Char, 1)
                .Parameters("@StDCheckEsi").Direction = ParameterDirection.Output
                .Parameters.Add("@StTotQt", SqlDbType.Char, 1)
                .Parameters("@StTotQt").Direction = ParameterDirection.Output
                .Parameters.Add("@StTotImporto", SqlDbType.Char, 1)
                .Parameters("@StTotImporto").Direction = ParameterDirection.Output
                .Parameters.Add("@StTotRighe", SqlDbType.Char, 1)
                .Parameters("@StTotRighe").Direction = ParameterDirection.Output
                .Parameters.Add("@StCmdRighe", SqlDbType.Char, 1)
                .Parameters("@StCmdRighe").Direction = ParameterDirection.Output
                .Parameters.Add("@StGrdRighe", SqlDbType.Char, 1)
                .Parameters("@StGrdRighe").Direction = ParameterDirection.Output
                .Parameters.Add("@StArtPrel", SqlDbType.Char, 1)
                .Parameters("@StArtPrel").Direction = ParameterDirection.Output
                .Parameters.Add("@StLottoPrel", SqlDbType.Char, 1)
                .Parameters("@StLottoPrel").Direction = ParameterDirection.Output
                .Parameters.Add("@StUltArtRead", SqlDbType.Char, 1)
                .Parameters("@StUltArtRead").Direction = ParameterDirection.Output
                .Parameters.Add("@StUltLottoRead", SqlDbType.Char, 1)
                .Parameters("@StUltLottoRead").Direction = ParameterDirection.Output
                .Parameters.Add("@StDesCliForRec", SqlDbType.Char, 1)
                .Parameters("@StDesCliForRec").Direction = ParameterDirection.Output
                .Parameters.Add("@StJPagamento", SqlDbType.Char, 1)
                .Parameters("@StJPagamento").Direction = ParameterDirection.Output
                .Parameters.Add("@StJVettore", SqlDbType.Char, 1)
                .Parameters("@StJVettore").Direction = ParameterDirection.Output
                .Parameters.Add("@StJSpedizione", SqlDbType.Char, 1)
                .Parameters("@StJSpedizione").Direction = ParameterDirection.Output
                .Parameters.Add("@StJPorto", SqlDbType.Char, 1)
                .Parameters("@StJPorto").Direction = ParameterDirection.Output
                .Parameters.Add("@StJImballo", SqlDbType.Char, 1)
                .Parameters("@StJImballo").Direction = ParameterDirection.Output
                .Parameters.Add("@StColli", SqlDbType.Char, 1)
                .Parameters("@StColli").Direction = ParameterDirection.Output
                .Parameters.Add("@StPesoLordo", SqlDbType.Char, 1)
                .Parameters("@StPesoLordo").Direction = ParameterDirection.Output
                .Parameters.Add("@StPesoNetto", SqlDbType.Char, 1)
                .Parameters("@StPesoNetto").Direction = ParameterDirection.Output
                .Parameters.Add("@StDPartenza", SqlDbType.Char, 1)
                .Parameters("@StDPartenza").Direction = ParameterDirection.Output
                .Parameters.Add("@StOraPartenza", SqlDbType.Char, 1)
                .Parameters("@StOraPartenza").Direction = ParameterDirection.Output
                .Parameters.Add("@StNote", SqlDbType.Char, 1)
                .Parameters("@StNote").Direction = ParameterDirection.Output
                .Parameters.Add("@StNEtichette", SqlDbType.Char, 1)
                .Parameters("@StNEtichette").Direction = ParameterDirection.Output
                .Parameters.Add("@TpDoc", SqlDbType.Char, 3)
                .Parameters("@TpDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@JSeqDoc", SqlDbType.VarChar, 3)
                .Parameters("@JSeqDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@JCauMaga", SqlDbType.VarChar, 4)
                .Parameters("@JCauMaga").Direction = ParameterDirection.Output
                .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                .Parameters("@JDep").Direction = ParameterDirection.Output
                .Parameters.Add("@JVano", SqlDbType.VarChar, 4)
                .Parameters("@JVano").Direction = ParameterDirection.Output
                .Parameters.Add("@TpDocRif", SqlDbType.Char, 3)
                .Parameters("@TpDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@JSeqDocRif", SqlDbType.VarChar, 3)
                .Parameters("@JSeqDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@JSeqCommessa", SqlDbType.VarChar, 3)
                .Parameters("@JSeqCommessa").Direction = ParameterDirection.Output
                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Output
                .Parameters.Add("@JValuta", SqlDbType.VarChar, 3)
                .Parameters("@JValuta").Direction = ParameterDirection.Output
                .Parameters.Add("@JListino", SqlDbType.VarChar, 4)
                .Parameters("@JListino").Direction = ParameterDirection.Output
                .Parameters.Add("@JListino1", SqlDbType.VarChar, 4)
                .Parameters("@JListino1").Direction = ParameterDirection.Output
                .Parameters.Add("@JListino2", SqlDbType.VarChar, 4)
                .Parameters("@JListino2").Direction = ParameterDirection.Output
                .Parameters.Add("@JListino3", SqlDbType.VarChar, 4)
                .Parameters("@JListino3").Direction = ParameterDirection.Output
                .Parameters.Add("@JAgente", SqlDbType.Int)
                .Parameters("@JAgente").Direction = ParameterDirection.Output
                .Parameters.Add("@JIva", SqlDbType.VarChar, 4)
                .Parameters("@JIva").Direction = ParameterDirection.Output
                .Parameters.Add("@JSpedizione", SqlDbType.VarChar, 3)
                .Parameters("@JSpedizione").Direction = ParameterDirection.Output
                .Parameters.Add("@JPorto", SqlDbType.VarChar, 3)
                .Parameters("@JPorto").Direction = ParameterDirection.Output
                .Parameters.Add("@JImballo", SqlDbType.VarChar, 3)
                .Parameters("@JImballo").Direction = ParameterDirection.Output
                .Parameters.Add("@IdBarCode", SqlDbType.VarChar, 4)
                .Parameters("@IdBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@NEtichette", SqlDbType.SmallInt)
                .Parameters("@NEtichette").Direction = ParameterDirection.Output
                .Parameters.Add("@PrDDdt", SqlDbType.Bit)
                .Parameters("@PrDDdt").Direction = ParameterDirection.Output
                .Parameters.Add("@PrJCompilatore", SqlDbType.Bit)
                .Parameters("@PrJCompilatore").Direction = ParameterDirection.Output
                .Parameters.Add("@PrJPreparatore", SqlDbType.Bit)
                .Parameters("@PrJPreparatore").Direction = ParameterDirection.Output
                .Parameters.Add("@TpDesArt", SqlDbType.Char, 1)
                .Parameters("@TpDesArt").Direction = ParameterDirection.Output
                .Parameters.Add("@HtDesArt", SqlDbType.SmallInt)
                .Parameters("@HtDesArt").Direction = ParameterDirection.Output
                .Parameters.Add("@TpTotImporto", SqlDbType.Char, 1)
                .Parameters("@TpTotImporto").Direction = ParameterDirection.Output
                .Parameters.Add("@ScanTimeout", SqlDbType.SmallInt)
                .Parameters("@ScanTimeout").Direction = ParameterDirection.Output
                .Parameters.Add("@MaxCifreQt", SqlDbType.SmallInt)
                .Parameters("@MaxCifreQt").Direction = ParameterDirection.Output
                .Parameters.Add("@TpConfPrelOrd", SqlDbType.Char, 1)
                .Parameters("@TpConfPrelOrd").Direction = ParameterDirection.Output
                .Parameters.Add("@TpRigaPrelOrd", SqlDbType.Char, 1)
                .Parameters("@TpRigaPrelOrd").Direction = ParameterDirection.Output
                .Parameters.Add("@TpMsgRigaNoOrd", SqlDbType.Char, 1)
                .Parameters("@TpMsgRigaNoOrd").Direction = ParameterDirection.Output
                .Parameters.Add("@TpMsgQtEvaso", SqlDbType.Char, 1)
                .Parameters("@TpMsgQtEvaso").Direction = ParameterDirection.Output
                .Parameters.Add("@PropArtPrelOrd", SqlDbType.Bit)
                .Parameters("@PropArtPrelOrd").Direction = ParameterDirection.Output
                .Parameters.Add("@VisErrDocSpe", SqlDbType.Bit)
                .Parameters("@VisErrDocSpe").Direction = ParameterDirection.Output
                .Parameters.Add("@RicTotColli", SqlDbType.Bit)
                .Parameters("@RicTotColli").Direction = ParameterDirection.Output
                .Parameters.Add("@RicTotPesi", SqlDbType.Bit)
                .Parameters("@RicTotPesi").Direction = ParameterDirection.Output
                .Parameters.Add("@FzCarRig", SqlDbType.Bit)
                .Parameters("@FzCarRig").Direction = ParameterDirection.Output
                .Parameters.Add("@InsCaRem", SqlDbType.Bit)
                .Parameters("@InsCaRem").Direction = ParameterDirection.Output
                .Parameters.Add("@YDocEquRif", SqlDbType.Bit)
                .Parameters("@YDocEquRif").Direction = ParameterDirection.Output
                .Parameters.Add("@TpQtInv", SqlDbType.Char, 1)
                .Parameters("@TpQtInv").Direction = ParameterDirection.Output
                .Parameters.Add("@TpStampa", SqlDbType.Char, 1)
                .Parameters("@TpStampa").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkQtEsi", SqlDbType.Char, 1)
                .Parameters("@ChkQtEsi").Direction = ParameterDirection.Output
                .Parameters.Add("@ReadBarCode", SqlDbType.Bit)
                .Parameters("@ReadBarCode").Direction = ParameterDirection.Output
                .Parameters.Add("@NoChkEsiLotto", SqlDbType.Bit)
                .Parameters("@NoChkEsiLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkDScadenzaRif", SqlDbType.Bit)
                .Parameters("@ChkDScadenzaRif").Direction = ParameterDirection.Output
                ' The outputs are read only after this call returns. A DBNull in a Char, Integer,
                ' Short or Boolean output makes its conversion throw, and the structure keeps the
                ' fields already copied plus its old values for the rest.
                ExecuteNonQuery(SqlCeCommand)
                ' String codes are trimmed. The St codes are converted to Char from the returned
                ' one-character string.
                ValueType.JTab = .Parameters("@JTab").Value.ToString.Trim
                ValueType.DesMenu = .Parameters("@DesMenu").Value.ToString.Trim
                ValueType.StYDoc = .Parameters("@StYDoc").Value
                ValueType.StDDoc = .Parameters("@StDDoc").Value
                ValueType.StYDdt = .Parameters("@StYDdt").Value
                ValueType.StDDdt = .Parameters("@StDDdt").Value
                ValueType.StJCauMaga = .Parameters("@StJCauMaga").Value
                ValueType.StAnnoDocRif = .Parameters("@StAnnoDocRif").Value
                ValueType.StJSeqDocRif = .Parameters("@StJSeqDocRif").Value
                ValueType.StYDocRif = .Parameters("@StYDocRif").Value
                ValueType.StYCommessa = .Parameters("@StYCommessa").Value
                ValueType.StJDep = .Parameters("@StJDep").Value
                ValueType.StJDepPri = .Parameters("@StJDepPri").Value
                ValueType.StJDepSec = .Parameters("@StJDepSec").Value
                ValueType.StJVano = .Parameters("@StJVano").Value
                ValueType.StJConto = .Parameters("@StJConto").Value
                ValueType.StJContoDest = .Parameters("@StJContoDest").Value
                ValueType.StJRecapito = .Parameters("@StJRecapito").Value
                ValueType.StDesRecapito = .Parameters("@StDesRecapito").Value
                ValueType.StDConsegnaTes = .Parameters("@StDConsegnaTes").Value
                ValueType.StJValuta = .Parameters("@StJValuta").Value
                ValueType.StJListino = .Parameters("@StJListino").Value
                ValueType.StJListino1 = .Parameters("@StJListino1").Value
                ValueType.StJListino2 = .Parameters("@StJListino2").Value
                ValueType.StJListino3 = .Parameters("@StJListino3").Value
                ValueType.StJAgente = .Parameters("@StJAgente").Value
                ValueType.StJIva = .Parameters("@StJIva").Value
                ValueType.StJCompilatore = .Parameters("@StJCompilatore").Value
                ValueType.StJPreparatore = .Parameters("@StJPreparatore").Value
                ValueType.StYDocRifRiga = .Parameters("@StYDocRifRiga").Value
                ValueType.StBarCode = .Parameters("@StBarCode").Value
                ValueType.StCaBarCode = .Parameters("@StCaBarCode").Value
                ValueType.StDesArt = .Parameters("@StDesArt").Value
                ValueType.StJUbiArt = .Parameters("@StJUbiArt").Value
                ValueType.StWmsUdc = .Parameters("@StWmsUdc").Value
                ValueType.StWmsPos = .Parameters("@StWmsPos").Value
                ValueType.StScortaMin = .Parameters("@StScortaMin").Value
                ValueType.StScortaMax = .Parameters("@StScortaMax").Value
                ValueType.StScortaSic = .Parameters("@StScortaSic").Value
                ValueType.StYLotto = .Parameters("@StYLotto").Value
                ValueType.StDScadenza = .Parameters("@StDScadenza").Value
                ValueType.StIdBarCode = .Parameters("@StIdBarCode").Value
                ValueType.StUm = .Parameters("@StUm").Value
                ValueType.StQt = .Parameters("@StQt").Value
                ValueType.StQtEsi = .Parameters("@StQtEsi").Value
                ValueType.StQtRil = .Parameters("@StQtRil").Value
                ValueType.StQtCartone = .Parameters("@StQtCartone").Value
                ValueType.StQtCartoneAcq = .Parameters("@StQtCartoneAcq").Value
                ValueType.StQtCartoneVen = .Parameters("@StQtCartoneVen").Value
                ValueType.StQtCartoneBarCode = .Parameters("@StQtCartoneBarCode").Value
                ValueType.StPzNetto = .Parameters("@StPzNetto").Value
                ValueType.StATotale = .Parameters("@StATotale").Value
                ValueType.StDConsegnaRig = .Parameters("@StDConsegnaRig").Value
                ValueType.StPesiRig = .Parameters("@StPesiRig").Value
                ValueType.StDCheckEsi = .Parameters("@StDCheckEsi").Value
                ValueType.StCmdRighe = .Parameters("@StCmdRighe").Value
                ValueType.StGrdRighe = .Parameters("@StGrdRighe").Value
                ValueType.StTotQt = .Parameters("@StTotQt").Value
                ValueType.StTotImporto = .Parameters("@StTotImporto").Value
                ValueType.StTotRighe = .Parameters("@StTotRighe").Value
                ValueType.StArtPrel = .Parameters("@StArtPrel").Value
                ValueType.StDesCliForRec = .Parameters("@StDesCliForRec").Value
                ValueType.StArtPrel = .Parameters("@StArtPrel").Value
                ValueType.StLottoPrel = .Parameters("@StLottoPrel").Value
                ValueType.StUltArtRead = .Parameters("@StUltArtRead").Value
                ValueType.StUltLottoRead = .Parameters("@StUltLottoRead").Value
                ValueType.StJPagamento = .Parameters("@StJPagamento").Value
                ValueType.StJVettore = .Parameters("@StJVettore").Value
                ValueType.StJSpedizione = .Parameters("@StJSpedizione").Value
                ValueType.StJPorto = .Parameters("@StJPorto").Value
                ValueType.StJImballo = .Parameters("@StJImballo").Value
                ValueType.StColli = .Parameters("@StColli").Value
                ValueType.StPesoLordo = .Parameters("@StPesoLordo").Value
                ValueType.StPesoNetto = .Parameters("@StPesoNetto").Value
                ValueType.StDPartenza = .Parameters("@StDPartenza").Value
                ValueType.StOraPartenza = .Parameters("@StOraPartenza").Value
                ValueType.StNote = .Parameters("@StNote").Value
                ValueType.StNEtichette = .Parameters("@StNEtichette").Value
                ValueType.TpDoc = .Parameters("@TpDoc").Value.ToString.Trim
                ValueType.JSeqDoc = .Parameters("@JSeqDoc").Value.ToString.Trim
                ValueType.JCauMaga = .Parameters("@JCauMaga").Value.ToString.Trim
                ValueType.JDep = .Parameters("@JDep").Value.ToString.Trim
                ValueType.JVano = .Parameters("@JVano").Value.ToString.Trim
                ValueType.TpDocRif = .Parameters("@TpDocRif").Value.ToString.Trim
                ValueType.JSeqDocRif = .Parameters("@JSeqDocRif").Value.ToString.Trim
                ValueType.JSeqCommessa = .Parameters("@JSeqCommessa").Value.ToString.Trim
                ' JRecapito and JAgente are Int outputs copied without conversion beyond the
                ' implicit one to Integer.
                ValueType.JRecapito = .Parameters("@JRecapito").Value
                ValueType.JValuta = .Parameters("@JValuta").Value.ToString.Trim
                ValueType.JListino = .Parameters("@JListino").Value.ToString.Trim
                ValueType.JListino1 = .Parameters("@JListino1").Value.ToString.Trim
                ValueType.JListino2 = .Parameters("@JListino2").Value.ToString.Trim
                ValueType.JListino3 = .Parameters("@JListino3").Value.ToString.Trim
                ValueType.JAgente = .Parameters("@JAgente").Value
                ValueType.JIva = .Parameters("@JIva").Value.ToString.Trim
                ValueType.JSpedizione = .Parameters("@JSpedizione").Value.ToString.Trim
                ValueType.JPorto = .Parameters("@JPorto").Value.ToString.Trim
                ValueType.JImballo = .Parameters("@JImballo").Value.ToString.Trim
                ValueType.IdBarCode = .Parameters("@IdBarCode").Value.ToString.Trim
                ' NEtichette comes back as SmallInt and is stored as Short.
                ValueType.NEtichette = .Parameters("@NEtichette").Value
                ValueType.PrDDdt = .Parameters("@PrDDdt").Value
                ValueType.PrJCompilatore = .Parameters("@PrJCompilatore").Value
                ValueType.PrJPreparatore = .Parameters("@PrJPreparatore").Value
                ValueType.TpDesArt = .Parameters("@TpDesArt").Value
                ValueType.HtDesArt = .Parameters("@HtDesArt").Value
                ValueType.TpTotImporto = .Parameters("@TpTotImporto").Value
                ValueType.ScanTimeout = .Parameters("@ScanTimeout").Value
                ValueType.MaxCifreQt = .Parameters("@MaxCifreQt").Value
                ValueType.TpConfPrelOrd = .Parameters("@TpConfPrelOrd").Value
                ValueType.TpRigaPrelOrd = .Parameters("@TpRigaPrelOrd").Value
                ValueType.TpMsgRigaNoOrd = .Parameters("@TpMsgRigaNoOrd").Value
                ValueType.TpMsgQtEvaso = .Parameters("@TpMsgQtEvaso").Value
                ValueType.PropArtPrelOrd = .Parameters("@PropArtPrelOrd").Value
                ValueType.VisErrDocSpe = .Parameters("@VisErrDocSpe").Value
                ValueType.RicTotColli = .Parameters("@RicTotColli").Value
                ValueType.RicTotPesi = .Parameters("@RicTotPesi").Value
                ValueType.FzCarRig = .Parameters("@FzCarRig").Value
                ValueType.InsCaRem = .Parameters("@InsCaRem").Value
                ValueType.YDocEquRif = .Parameters("@YDocEquRif").Value
                ' TpQtInv is a String field but is stored without Trim, unlike the other string
                ' codes.
                ValueType.TpQtInv = .Parameters("@TpQtInv").Value
                ValueType.TpStampa = .Parameters("@TpStampa").Value
                ValueType.ChkQtEsi = .Parameters("@ChkQtEsi").Value
                ValueType.ReadBarCode = .Parameters("@ReadBarCode").Value
                ValueType.NoChkEsiLotto = .Parameters("@NoChkEsiLotto").Value
                ValueType.ChkDScadenzaRif = .Parameters("@ChkDScadenzaRif").Value
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Sequence settings filled by GetDataSequenze.
    ''' </summary>
    Public Structure SequenzeType
        Public JCauMaga As String
        Public TpConto As String
        Public JConto As Integer
        Public TpContoDest As Char
        Public JContoDest As Integer
        Public JDepPri As String
        Public JDepSec As String
        Public AgenteContoDest As Boolean
        Public ScontiContoDest As Boolean
        Public Lotti As Boolean
    End Structure

    ''' <summary>
    ''' Looks up a sequence by type and code. The return value is inverted: True means the procedure
    ''' reported it missing, and False means it was found. ValueType is filled in both cases with
    ''' whatever the procedure returns.
    ''' </summary>
    Public Function GetDataSequenze(ByVal TpSeq As String, ByVal JSeq As String, ByRef ValueType As SequenzeType) As Boolean

        Dim ValueExists As Boolean = False

        Using SqlCeCommand As New SqlCommand("sp_WinCeSequenze_Get", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                ' @TpSeq is Char(3) and @JSeq VarChar(3), so longer codes are cut to three
                ' characters when sent.
                .Parameters.Add("@TpSeq", SqlDbType.Char, 3)
                .Parameters("@TpSeq").Direction = ParameterDirection.Input
                .Parameters("@TpSeq").Value = TpSeq
                .Parameters.Add("@JSeq", SqlDbType.VarChar, 3)
                .Parameters("@JSeq").Direction = ParameterDirection.Input
                .Parameters("@JSeq").Value = JSeq
                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output
                .Parameters.Add("@JCauMaga", SqlDbType.VarChar, 4)
                .Parameters("@JCauMaga").Direction = ParameterDirection.Output
                .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Output
                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Output
                .Parameters.Add("@TpContoDest", SqlDbType.Char, 1)
                .Parameters("@TpContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@JContoDest", SqlDbType.Int)
                .Parameters("@JContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepPri", SqlDbType.VarChar, 4)
                .Parameters("@JDepPri").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepSec", SqlDbType.VarChar, 4)
                .Parameters("@JDepSec").Direction = ParameterDirection.Output
                .Parameters.Add("@AgenteContoDest", SqlDbType.Bit)
                .Parameters("@AgenteContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@ScontiContoDest", SqlDbType.Bit)
                .Parameters("@ScontiContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@Lotti", SqlDbType.Bit)
                .Parameters("@Lotti").Direction = ParameterDirection.Output
                ExecuteNonQuery(SqlCeCommand)
                ValueExists = .Parameters("@Exists").Value
                ValueType.JCauMaga = .Parameters("@JCauMaga").Value.ToString.Trim
                ' TpConto is stored without Trim, unlike JCauMaga and the deposit codes.
                ValueType.TpConto = .Parameters("@TpConto").Value
                ValueType.JConto = .Parameters("@JConto").Value
                ValueType.TpContoDest = .Parameters("@TpContoDest").Value
                ValueType.JContoDest = .Parameters("@JContoDest").Value
                ValueType.JDepPri = .Parameters("@JDepPri").Value.ToString.Trim
                ValueType.JDepSec = .Parameters("@JDepSec").Value.ToString.Trim
                ValueType.AgenteContoDest = .Parameters("@AgenteContoDest").Value
                ValueType.ScontiContoDest = .Parameters("@ScontiContoDest").Value
                ValueType.Lotti = .Parameters("@Lotti").Value
            End With
        End Using

        ' With @Exists = 1 this returns False; with 0 it returns True.
        Return Not ValueExists

    End Function

    ''' <summary>
    ''' Warehouse-cause settings filled by GetDataCauMagazzino. Char fields hold one-character
    ''' codes, and the Boolean fields come from bit outputs.
    ''' </summary>
    Public Structure CauMagazzinoType
        Public TpConto As Char
        Public JConto As Integer
        Public TpContoDest As Char
        Public JContoDest As Integer
        Public JDepPri As String
        Public JDepSec As String
        Public ReadDocRifTrp As Boolean
        Public ReadRigaRifTrp As Boolean
        Public ReadCommessaTrp As Boolean
        Public ScaOrdCaTrp As Boolean
        Public AvvisaPrivacy As Boolean
        Public VisNoteCliFor As Boolean
        Public ChkFidoCli As Boolean
        Public ChkEsiFido As Boolean
        Public AvvisoScadFido As Boolean
        Public NoPropDocRif As Boolean
        Public RicTotColli As Boolean
        Public RicTotPesi As Boolean
        Public ChkPzInsDoc As Boolean
        Public ChkPzOff As Boolean
        Public JDepDaDocRif As Boolean
        Public ChkLotto As Boolean
        Public JDepEsiLotto As String
        Public Lotti As Boolean
        Public OpLotti As Char
        Public ChkScadLotto As Boolean
        Public GgScadLotto As Short
        Public NoteDaDocRif As Boolean
        Public ChkQtEsiNeg As Char
    End Structure

    Public Function GetDataCauMagazzino(ByVal JTab As String, ByRef ValueType As CauMagazzinoType) As Boolean

        Dim ValueExists As Boolean = False

        Using SqlCeCommand As New SqlCommand("sp_WinCeCauMagazzino_Get", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@JTab", SqlDbType.VarChar, 4)
                .Parameters("@JTab").Direction = ParameterDirection.Input
                .Parameters("@JTab").Value = JTab
                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output
                .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Output
                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Output
                .Parameters.Add("@TpContoDest", SqlDbType.Char, 1)
                .Parameters("@TpContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@JContoDest", SqlDbType.Int)
                .Parameters("@JContoDest").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepPri", SqlDbType.VarChar, 4)
                .Parameters("@JDepPri").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepSec", SqlDbType.VarChar, 4)
                .Parameters("@JDepSec").Direction = ParameterDirection.Output
                .Parameters.Add("@ReadDocRifTrp", SqlDbType.Bit)
                .Parameters("@ReadDocRifTrp").Direction = ParameterDirection.Output
                .Parameters.Add("@ReadRigaRifTrp", SqlDbType.Bit)
                .Parameters("@ReadRigaRifTrp").Direction = ParameterDirection.Output
                .Parameters.Add("@ReadCommessaTrp", SqlDbType.Bit)
                .Parameters("@ReadCommessaTrp").Direction = ParameterDirection.Output
                .Parameters.Add("@ScaOrdCaTrp", SqlDbType.Bit)
                .Parameters("@ScaOrdCaTrp").Direction = ParameterDirection.Output
                .Parameters.Add("@AvvisaPrivacy", SqlDbType.Bit)
                .Parameters("@AvvisaPrivacy").Direction = ParameterDirection.Output
                .Parameters.Add("@VisNoteCliFor", SqlDbType.Bit)
                .Parameters("@VisNoteCliFor").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkFidoCli", SqlDbType.Bit)
                .Parameters("@ChkFidoCli").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkEsiFido", SqlDbType.Bit)
                .Parameters("@ChkEsiFido").Direction = ParameterDirection.Output
                .Parameters.Add("@AvvisoScadFido", SqlDbType.Bit)
                .Parameters("@AvvisoScadFido").Direction = ParameterDirection.Output
                .Parameters.Add("@NoPropDocRif", SqlDbType.Bit)
                .Parameters("@NoPropDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@RicTotColli", SqlDbType.Bit)
                .Parameters("@RicTotColli").Direction = ParameterDirection.Output
                .Parameters.Add("@RicTotPesi", SqlDbType.Bit)
                .Parameters("@RicTotPesi").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkPzInsDoc", SqlDbType.Bit)
                .Parameters("@ChkPzInsDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkPzOff", SqlDbType.Bit)
                .Parameters("@ChkPzOff").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepDaDocRif", SqlDbType.Bit)
                .Parameters("@JDepDaDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkLotto", SqlDbType.Bit)
                .Parameters("@ChkLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@JDepEsiLotto", SqlDbType.VarChar, 4)
                .Parameters("@JDepEsiLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@Lotti", SqlDbType.Bit)
                .Parameters("@Lotti").Direction = ParameterDirection.Output
                .Parameters.Add("@OpLotti", SqlDbType.Char, 1)
                .Parameters("@OpLotti").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkScadLotto", SqlDbType.Bit)
                .Parameters("@ChkScadLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@GgScadLotto", SqlDbType.SmallInt)
                .Parameters("@GgScadLotto").Direction = ParameterDirection.Output
                .Parameters.Add("@NoteDaDocRif", SqlDbType.Bit)
                .Parameters("@NoteDaDocRif").Direction = ParameterDirection.Output
                .Parameters.Add("@ChkQtEsiNeg", SqlDbType.Char, 1)
                .Parameters("@ChkQtEsiNeg").Direction = ParameterDirection.Output
                ExecuteNonQuery(SqlCeCommand)
                ValueExists = .Parameters("@Exists").Value
                ValueType.TpConto = .Parameters("@TpConto").Value
                ValueType.JConto = .Parameters("@JConto").Value
                ValueType.TpContoDest = .Parameters("@TpContoDest").Value
                ValueType.JContoDest = .Parameters("@JContoDest").Value
                ValueType.JDepPri = .Parameters("@JDepPri").Value.ToString.Trim
                ValueType.JDepSec = .Parameters("@JDepSec").Value.ToString.Trim
                ValueType.ReadDocRifTrp = .Parameters("@ReadDocRifTrp").Value
                ValueType.ReadRigaRifTrp = .Parameters("@ReadRigaRifTrp").Value
                ValueType.ReadCommessaTrp = .Parameters("@ReadCommessaTrp").Value
                ValueType.ScaOrdCaTrp = .Parameters("@ScaOrdCaTrp").Value
                ValueType.AvvisaPrivacy = .Parameters("@AvvisaPrivacy").Value
                ValueType.VisNoteCliFor = .Parameters("@VisNoteCliFor").Value
                ValueType.ChkFidoCli = .Parameters("@ChkFidoCli").Value
                ValueType.ChkEsiFido = .Parameters("@ChkEsiFido").Value
                ValueType.AvvisoScadFido = .Parameters("@AvvisoScadFido").Value
                ValueType.NoPropDocRif = .Parameters("@NoPropDocRif").Value
                ValueType.RicTotColli = .Parameters("@RicTotColli").Value
                ValueType.RicTotPesi = .Parameters("@RicTotPesi").Value
                ValueType.ChkPzInsDoc = .Parameters("@ChkPzInsDoc").Value
                ValueType.ChkPzOff = .Parameters("@ChkPzOff").Value
                ValueType.JDepDaDocRif = .Parameters("@JDepDaDocRif").Value
                ValueType.ChkLotto = .Parameters("@ChkLotto").Value
                ' JDepEsiLotto is the one string field here besides the two deposit codes, and it
                ' is trimmed like them.
                ValueType.JDepEsiLotto = .Parameters("@JDepEsiLotto").Value.ToString.Trim
                ValueType.Lotti = .Parameters("@Lotti").Value
                ValueType.OpLotti = .Parameters("@OpLotti").Value
                ValueType.ChkScadLotto = .Parameters("@ChkScadLotto").Value
                ValueType.GgScadLotto = .Parameters("@GgScadLotto").Value
                ValueType.NoteDaDocRif = .Parameters("@NoteDaDocRif").Value
                ValueType.ChkQtEsiNeg = .Parameters("@ChkQtEsiNeg").Value
            End With
        End Using

        ' With @Exists = 1 this returns False; with 0 it returns True.
        Return Not ValueExists

    End Function

    ''' <summary>
    ''' True for the lot types "L", "E" and "D", the same ones for which ImpostaControlliLotto
    ''' enables DScadenza. With no declared return type, the result is an Object holding a Boolean.
    ''' </summary>
    Function LottoIsDate(ByVal TpLotto As String)

        Return (TpLotto = "L" Or TpLotto = "E" Or TpLotto = "D")

    End Function

    ''' <summary>
    ''' Cache of decimal counts for types outside the six session ones. Entries are keyed by type
    ''' and value joined with no separator, so "VAL" and "EUR" become "VALEUR". The cache is never
    ''' cleared while this object lives.
    ''' </summary>
    Private m_Decimals As New Collection

    ''' <summary>
    ''' Returns how many decimals to use. QT, SCO, PRV, MAN, PESO and ADD come straight from the
    ''' session settings, whatever NumberDecimalValue is. For any other type, an empty value gives
    ''' 0. Otherwise the count is taken from m_Decimals or, on a miss, fetched once through
    ''' sp_GetDecimali and stored.
    ''' </summary>
    Function GetNumberDecimals(ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String) As Short

        Select Case NumberDecimalType
            Case "QT"
                Return m_NDecQt
            Case "SCO"
                Return m_NDecSco
            Case "PRV"
                Return m_NDecPrv
            Case "MAN"
                Return m_NDecMan
            Case "PESO"
                Return m_NDecPeso
            Case "ADD"
                Return m_NDecAdd
        End Select

        ' An empty value returns 0 without a query and without a cache entry. A value of spaces is
        ' not empty and goes on to the lookup.
        If NumberDecimalValue.Length = 0 Then Return 0

        If m_Decimals.Contains(NumberDecimalType & NumberDecimalValue) Then
            Return m_Decimals(NumberDecimalType & NumberDecimalValue)
        End If

        Dim NDecimali As Short = 0

        ' The query uses the shared connection through ExecuteNonQuery, with its reconnect and
        ' retry behaviour.
        Using SqlCeCommand As New SqlCommand("sp_GetDecimali", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@TpDecimali", SqlDbType.Char, 3)
                .Parameters("@TpDecimali").Direction = ParameterDirection.Input
                .Parameters("@TpDecimali").Value = NumberDecimalType
                .Parameters.Add("@JDecimali", SqlDbType.VarChar, 3)
                .Parameters("@JDecimali").Direction = ParameterDirection.Input
                .Parameters("@JDecimali").Value = NumberDecimalValue
                .Parameters.Add("@NDecimali", SqlDbType.SmallInt)
                .Parameters("@NDecimali").Direction = ParameterDirection.Output
                ExecuteNonQuery(SqlCeCommand)
                NDecimali = .Parameters("@NDecimali").Value
            End With
        End Using

        ' Stored even when the procedure returns 0, so that key is not queried again.
        m_Decimals.Add(NDecimali, NumberDecimalType & NumberDecimalValue)

        Return NDecimali

    End Function

    Public Function GetHostId() As String

        Dim FieldName As String = ""

        Using SqlCeCommand As New SqlCommand("sp_GetHostId", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 8)
                .Parameters("@HostId").Direction = ParameterDirection.Output
                ExecuteNonQuery(SqlCeCommand)
                FieldName = .Parameters("@HostId").Value
            End With
        End Using

        ' GetTempFileName creates an empty file to reserve the name. The file is deleted at once,
        ' and only the name without its extension is kept.
        Dim TmpFilePath As String = IO.Path.GetTempFileName()
        IO.File.Delete(TmpFilePath)
        Dim TmpFileName As String = System.IO.Path.GetFileNameWithoutExtension(TmpFilePath)

        Return FieldName.PadRight(8).Substring(0, 8) & TmpFileName.PadRight(4).Substring(0, 4)

    End Function

    ''' <summary>
    ''' Returns the description of one basic-table code through sp_TabBas_DesTab. The result is
    ''' neither trimmed nor cached, so each call queries the server.
    ''' </summary>
    Public Function GetDesBas(ByVal TpTab As String, ByVal JTab As String) As String

        Dim DesTab As String = ""

        Using SqlCeCommand As New SqlCommand("sp_TabBas_DesTab", m_Connection)
            With SqlCeCommand
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@TpTab", SqlDbType.VarChar, 6)
                .Parameters("@TpTab").Direction = ParameterDirection.Input
                .Parameters("@TpTab").Value = TpTab
                .Parameters.Add("@JTab", SqlDbType.VarChar, 18)
                .Parameters("@JTab").Direction = ParameterDirection.Input
                .Parameters("@JTab").Value = JTab
                .Parameters.Add("@DesTab", SqlDbType.VarChar, 150)
                .Parameters("@DesTab").Direction = ParameterDirection.Output
                ExecuteNonQuery(SqlCeCommand)
                DesTab = .Parameters("@DesTab").Value
            End With
        End Using

        Return DesTab

    End Function

    ''' <summary>
    ''' Asks the print server to print a document. The request is one ASCII string of
    ''' semicolon-separated fields: a fixed command word, company, user, application, document type
    ''' and document ID, for example "WINCEPRINTDOC;01;AB;5;DDT;1234". Success means the trimmed
    ''' reply equals "OK", ignoring case. Connection or stream errors show an error box and return
    ''' False.
    ''' </summary>
    Public Function StampaDocumento(ByVal AppId As Integer, ByVal TpDoc As String, ByVal DocId As Integer) As Boolean

        Dim Stampa As Boolean = False

        Dim ClientRequest As String = _
            "WINCEPRINTDOC;" & m_Azienda & ";" & m_Utente & ";" & _
            AppId.ToString & ";" & _
            TpDoc & ";" & _
            DocId.ToString

        ' A new TcpClient is used per request, so no socket is kept between prints.
        Dim Client As New System.Net.Sockets.TcpClient

        Try

            Client.Connect(m_ServerAddress, m_ServerPort)

            Dim NetStream As System.Net.Sockets.NetworkStream
            NetStream = Client.GetStream()

            Dim Buffer As Byte()
            Dim BufferLen As Integer
            Dim ServerResponse As String

            ' ASCII encoding turns any non-ASCII character in the fields into "?" before sending.
            Buffer = System.Text.Encoding.ASCII.GetBytes(ClientRequest)

            NetStream.Write(Buffer, 0, Buffer.Length)

            ' ReDim takes an upper bound, so the buffer holds ReceiveBufferSize + 1 bytes. The
            ' read below asks for at most ReceiveBufferSize.
            ReDim Buffer(Client.ReceiveBufferSize)

            ' Only this one Read is taken as the reply, holding whatever has arrived. If the
            ' server closes without sending, BufferLen is 0 and the empty reply counts as failure.
            BufferLen = NetStream.Read(Buffer, 0, Client.ReceiveBufferSize)

            ServerResponse = System.Text.Encoding.ASCII.GetString(Buffer, 0, BufferLen).Trim()

            ' "ok" and " OK " both count as success, because of Trim and CompareMethod.Text.
            Stampa = (StrComp(ServerResponse, "OK", CompareMethod.Text) = 0)

            NetStream.Close()
            Client.Close()

        Catch Ex As Exception
            MsgBoxErr("Communication server error (" & Ex.Message & ")", "Communication server error (" & Ex.Message & ")", 16)
        Finally
            ' Finally closes the client on both paths; on success it was already closed above.
            Client.Close()
        End Try

        Return Stampa

    End Function

    ''' <summary>
    ''' Same exchange as StampaDocumento, with the command word WINCEPRINTETI followed by the
    ''' article ID and the label count. Two labels for article 3071 send
    ''' "WINCEPRINTETI;01;AB;5;3071;2".
    ''' </summary>
    Public Function StampaEtichetta(ByVal AppId As Integer, ByVal CaId As Integer, ByVal NEtichette As Short) As Boolean

        Dim Stampa As Boolean = False

        Dim ClientRequest As String = _
            "WINCEPRINTETI;" & m_Azienda & ";" & m_Utente & ";" & _
            AppId.ToString & ";" & _
            CaId.ToString & ";" & _
            NEtichette.ToString

        Dim Client As New System.Net.Sockets.TcpClient

        Try

            ' Same server address and port as StampaDocumento, with the same defaults after a
            ' failed initialization.
            Client.Connect(m_ServerAddress, m_ServerPort)

            Dim NetStream As System.Net.Sockets.NetworkStream
            NetStream = Client.GetStream()

            Dim Buffer As Byte()
            Dim BufferLen As Integer
            Dim ServerResponse As String

            Buffer = System.Text.Encoding.ASCII.GetBytes(ClientRequest)

            NetStream.Write(Buffer, 0, Buffer.Length)

            ReDim Buffer(Client.ReceiveBufferSize)

            BufferLen = NetStream.Read(Buffer, 0, Client.ReceiveBufferSize)

            ServerResponse = System.Text.Encoding.ASCII.GetString(Buffer, 0, BufferLen).Trim()

            Stampa = (StrComp(ServerResponse, "OK", CompareMethod.Text) = 0)

            NetStream.Close()
            Client.Close()

        Catch Ex As Exception
            MsgBoxErr("Communication server error (" & Ex.Message & ")", "Communication server error (" & Ex.Message & ")", 16)
        Finally
            Client.Close()
        End Try

        Return Stampa

    End Function


    ''' <summary>
    ''' Plays the error sound and then shows the English prompt when m_Lingua is "EN" in any case,
    ''' otherwise the Italian one. The box uses the application title as its caption.
    ''' </summary>
    Public Function MsgBoxErr( _
                       ByVal PromptIT As String, _
                       ByVal PromptEN As String, _
                       ByVal Buttons As MsgBoxStyle _
                   ) As MsgBoxResult

        PlayBeep(PlayBeepTypes.PlayBeepError)

        ' StrComp treats a Nothing m_Lingua as an empty string, so after a failed initialization
        ' the Italian prompt is shown.
        Return MsgBox(IIf(StrComp(m_Lingua, "EN", CompareMethod.Text) = 0, PromptEN, PromptIT), Buttons, m_TitleApp)

    End Function

    ''' <summary>
    ''' Same language choice as MsgBoxErr, but with no sound.
    ''' </summary>
    Public Function MsgBoxStd( _
                       ByVal PromptIT As String, _
                       ByVal PromptEN As String, _
                       ByVal Buttons As MsgBoxStyle _
                   ) As MsgBoxResult

        Return MsgBox(IIf(StrComp(m_Lingua, "EN", CompareMethod.Text) = 0, PromptEN, PromptIT), Buttons, m_TitleApp)

    End Function

    ''' <summary>
    ''' PlayBeepOk selects the confirmation sound codes in PlayBeep; any other value selects the
    ''' error codes.
    ''' </summary>
    Public Enum PlayBeepTypes
        PlayBeepOk = 0
        PlayBeepError = 1
    End Enum

    ''' <summary>
    ''' Volume levels passed to waveOutSetVolume. PlayBeep maps the volume codes "0" to "5" onto
    ''' these members in order.
    ''' </summary>
    Public Enum Volumes As Integer
        Off = &H0 ' Volume is off

        Low = &H33333333 ' Softest sound

        Normal = &H66666666 'Quiet but audible

        Medium = &H99999999 'Medium volume

        High = &HCCCCCCCC 'pretty loud

        VeryHigh = &HFFFFFFFF 'Loudest possible volume
    End Enum

    ''' <summary>
    ''' Windows CE audio calls from CoreDll.dll. PlayBeep always passes IntPtr.Zero as the device.
    ''' </summary>
    Private Declare Function waveOutGetVolume _
        Lib "CoreDll.dll" (ByVal device As IntPtr, ByRef volume As Int32) As Int32

    Private Declare Function waveOutSetVolume _
        Lib "CoreDll.dll" (ByVal device As IntPtr, ByVal volume As Int32) As Int32

    Private Declare Function PlaySound Lib "coredll.dll" ( _
        ByVal pszSound As String, _
        ByVal hMod As System.IntPtr, _
        ByVal fdwSound As Integer _
    ) As Integer

    ''' <summary>
    ''' Plays the confirmation or error sound at its configured volume and restores the previous
    ''' volume afterwards. The message code names the file, so code "7" plays Sound\7.wav under
    ''' PathApp. A message code of "0" plays nothing and leaves the volume untouched.
    ''' </summary>
    Public Sub PlayBeep(ByVal PlayBeepType As PlayBeepTypes)

        Dim OldVolume As Int32
        Dim Retval As Int32
        Dim SoundFile As String

        Dim TpSoundMsg As String
        Dim TpSoundVol As String

        Select Case PlayBeepType
            Case PlayBeepTypes.PlayBeepOk
                TpSoundMsg = m_TpSoundCnfMsg
                TpSoundVol = m_TpSoundCnfVol
            Case Else
                TpSoundMsg = m_TpSoundErrMsg
                TpSoundVol = m_TpSoundErrVol
        End Select

        ' This check comes before any volume change, so a silent code leaves the device volume as
        ' it was.
        If TpSoundMsg = "0" Then Exit Sub

        SoundFile = System.IO.Path.Combine(System.IO.Path.Combine(PathApp, "Sound"), TpSoundMsg & ".wav")

        'Get the existing volume

        Try
            ' The current volume is saved first, so it can be set back after playback.
            Retval = waveOutGetVolume(IntPtr.Zero, OldVolume)
        Catch ex As DllNotFoundException
            ' CoreDll.dll is on Windows CE only: elsewhere no sound is played.
            Exit Sub
        End Try
        ' Set the volume to something different
        Dim Volume As Volumes
        ' Volume codes outside "0" to "5" match no case and leave Volume at its default 0, which
        ' is Volumes.Off.
        Select Case TpSoundVol
            Case "0"
                Volume = Volumes.Off
            Case "1"
                Volume = Volumes.Low
            Case "2"
                Volume = Volumes.Normal
            Case "3"
                Volume = Volumes.Medium
            Case "4"
                Volume = Volumes.High
            Case "5"
                Volume = Volumes.VeryHigh
        End Select

        ' The mapped volume is set before playback, and the saved one is set back after PlaySound
        ' returns.
        Retval = waveOutSetVolume(IntPtr.Zero, Volume)

        'Play sound.wav synchronously

        PlaySound(SoundFile, _
                    IntPtr.Zero, _
                    &H20000)
        'Put the old volume back to normal
        Retval = waveOutSetVolume(IntPtr.Zero, OldVolume)

    End Sub

    ''' <summary>
    ''' Parses an integer, treating blank or all-space text as 0. Other text goes to Int32.Parse,
    ''' which accepts surrounding spaces, so " 42 " gives 42, and throws on input such as "12a".
    ''' </summary>
    Public Function Int32Parse(ByVal Value As String) As Integer

        If Value.Trim = "" Then Return 0

        Return Int32.Parse(Value)

    End Function


    ''' <summary>
    ''' Picks MessageEN when m_Lingua matches "EN" in the Select Case and MessageIT for every other
    ''' value, including Nothing.
    ''' </summary>
    Public Function GetMessage(ByVal MessageIT As String, ByVal MessageEN As String) As String

        Select Case m_Lingua
            Case "EN"
                Return MessageEN
            Case Else
                Return MessageIT
        End Select

    End Function

End Class
