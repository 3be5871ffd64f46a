''' <summary>
''' Builds a terminal's main menu from a string that a stored procedure returns, and opens the
''' matching sub-form when an entry is chosen. LoadForm applies the keyboard registry setting, sets
''' the title, fetches the menu, splits it on ";" into entries and on "@" into fields, and stacks
''' one button per entry in a scrolling panel. Each button's Tag carries its index, type code and
''' app id; a click or Enter parses the Tag, stores the index in m_ActiveMenuIndex and passes type
''' and id to ShowForm. Activated uses that index to refocus the last chosen button, and the focus
''' handlers swap colours to mark the selection. ControlloAggiornamento reports the running version
''' to the database and can start an update installer.
''' </summary>
Public Class fpMenGen
    ''' <summary>
    ''' Index into m_MenuPanel.Controls of the last chosen button; -1 means none yet, which tells
    ''' Activated not to set focus.
    ''' </summary>
    Private m_ActiveMenuIndex As Integer
    Private m_MenuBackColor As Color
    Private m_MenuForeColor As Color
    Private m_MenuSelectionBackColor As Color
    Private m_MenuSelectionForeColor As Color
    ''' <summary>
    ''' Holds every menu button; LoadForm sizes it to the working area and adds it to the form.
    ''' </summary>
    Private m_MenuPanel As New Panel
    ''' <summary>
    ''' Supplies the connection, settings and helpers used here; Destroy is called on it when the
    ''' form closes.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe
    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent

    End Sub
    Public Sub LoadForm()
        ' Reset here so that Activated does not focus anything until the user picks an entry.
        m_ActiveMenuIndex = -1
        m_MenuBackColor = Color.White
        m_MenuForeColor = Color.Blue
        m_MenuSelectionBackColor = Color.RoyalBlue
        m_MenuSelectionForeColor = Color.White

        m_PlusCe.InitializeForm(Me)

        ' "S" writes TurnOffAutoDeploy = 0 and "N" writes 1; any other value, or a missing key,
        ' leaves the registry unchanged.
        Select Case m_PlusCe.Tastiera
            Case "S", "N"
                Dim rkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\SIP", True)
                If Not rkey Is Nothing Then
                    If m_PlusCe.Tastiera = "S" Then
                        rkey.SetValue("TurnOffAutoDeploy", 0)
                    Else
                        rkey.SetValue("TurnOffAutoDeploy", 1)
                    End If
                    rkey.Close()
                End If
        End Select


        Text = m_PlusCe.TitleApp & " - " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision.ToString() & " - " & m_PlusCe.TerminalID

        Dim cmdSql As New SqlClient.SqlCommand
        Dim MenuLine As String = ""
        ' FontPack is read as "name,size", e.g. "Tahoma,9" gives Tahoma at size 9; the size text
        ' is converted implicitly to Single.
        Dim FontName As String = m_PlusCe.FontPack.Split(",")(0)
        Dim FontSize As Single = m_PlusCe.FontPack.Split(",")(1)
        Using cmd As New SqlClient.SqlCommand("sp_WinCeTerminaliApp_GetMenu", m_PlusCe.Connection)
            With cmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@JTab", SqlDbType.VarChar, 6)
                .Parameters("@JTab").Direction = ParameterDirection.Input
                .Parameters("@JTab").Value = m_PlusCe.TerminalID
                .Parameters.Add("@Menu", SqlDbType.VarChar, 500)
                .Parameters("@Menu").Direction = ParameterDirection.Output
                m_PlusCe.ExecuteNonQuery(cmd)
                MenuLine = .Parameters("@Menu").Value
            End With
        End Using
        ' Each entry is read as "TYPE@ID@Caption": the type code goes to p(0), the app id to p(1)
        ' and the button text to p(2).
        Dim AllMenu() As String = MenuLine.Split(";")
        Dim MenuAreaHeight, MenuAreaWidth As Integer
        MenuAreaHeight = m_PlusCe.FormWorkingAreaHeight(Me)
        MenuAreaWidth = m_PlusCe.FormWorkingAreaWidth(Me)

        ' The area is shared equally among entries, e.g. 260 px for 5 entries gives 52 px each; 20
        ' entries would give 13 px, raised to the 30 px minimum, so the 600 px stack overflows the
        ' panel and AutoScroll adds a scrollbar.
        Dim cHeight As Integer = MenuAreaHeight \ (UBound(AllMenu) + 1)
        Dim cHeightMin As Integer = 30
        If cHeight < cHeightMin Then cHeight = cHeightMin
        Dim cWidth As Integer = MenuAreaWidth
        ' crea un panel con scrollBar se necessario
        With m_MenuPanel
            .AutoScroll = True
            .Height = MenuAreaHeight
            .Width = MenuAreaWidth
        End With
        Me.Controls.Add(m_MenuPanel)
        Dim i As Integer
        For i = 0 To UBound(AllMenu)
            Dim p() As String = AllMenu(i).Split("@")

            Dim NewButton As Button
            NewButton = New Button

            With NewButton
                ' Buttons are stacked top to bottom, button i starting at i * cHeight.
                .Bounds = New Rectangle(0, i * cHeight, cWidth, cHeight)
                .Font = New Font(FontName, FontSize, FontStyle.Regular)
                .BackColor = m_MenuBackColor
                .ForeColor = m_MenuForeColor
                ' The Tag packs "index@TYPE@ID", e.g. "2@DOC@15", so the click and key handlers
                ' get everything they need from the sender alone.
                .Tag = i.ToString & "@" & p(0) & "@" & p(1)
                .Text = p(2)
            End With

            AddHandler NewButton.Click, AddressOf cButton_Click
            AddHandler NewButton.KeyDown, AddressOf cButton_KeyDown
            AddHandler NewButton.GotFocus, AddressOf cButton_GotFocus
            AddHandler NewButton.LostFocus, AddressOf cButton_LostFocus

            m_MenuPanel.Controls.Add(NewButton)
        Next
        ' A vertical scrollbar narrows the client area, so the buttons are shrunk to fit beside it
        ' instead of sliding under it.
        If cWidth <> m_MenuPanel.ClientSize.Width Then
            For i = 0 To m_MenuPanel.Controls.Count - 1
                m_MenuPanel.Controls(i).Width = m_MenuPanel.ClientSize.Width
            Next
        End If


    End Sub

    ''' <summary>
    ''' Returns True only after the user accepts the update and the installer has been started;
    ''' every other path returns False.
    ''' </summary>
    Public Function ControlloAggiornamento() As Boolean

        Dim FileName, ServerVer, LocalVer As String
        Dim cmdSql As SqlClient.SqlCommand
        ' Aggiornamento versione nel db

        Dim PlusCEVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString.PadLeft(3).Replace(" ", "0") & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString.PadLeft(3).Replace(" ", "0") & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString.PadLeft(3).Replace(" ", "0") & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision.ToString.PadLeft(3).Replace(" ", "0")

        ' Default used when no version file is found; it is never greater than the local version,
        ' so no update is offered.
        ServerVer = "000.000.000.000"
        ' The version is reported before the update-path checks, so it is recorded even when
        ' updates are disabled.
        Using cmd As New SqlClient.SqlCommand("sp_WinCeTerminali_UpdVersione", m_PlusCe.Connection)
            With cmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@JTab", SqlDbType.VarChar, 6)
                .Parameters("@JTab").Direction = ParameterDirection.Input
                .Parameters("@JTab").Value = m_PlusCe.TerminalID
                .Parameters.Add("@Versione", SqlDbType.VarChar, 15)
                .Parameters("@Versione").Direction = ParameterDirection.Input
                .Parameters("@Versione").Value = PlusCEVersion
                m_PlusCe.ExecuteNonQuery(cmd)
            End With
        End Using


        If m_PlusCe.PathAggiornamenti = "" Or m_PlusCe.NoAggiornamenti Then
            ControlloAggiornamento = False
            Exit Function
        End If

        ' Controllo di aggiornamenti
        FileName = IO.Path.Combine(m_PlusCe.PathAggiornamenti, "PlusCE.ver")

        ' Only the first line of PlusCE.ver is used; an empty file leaves the default in place.
        If IO.File.Exists(FileName) Then
            Dim wFile As New IO.StreamReader(FileName)
            Dim W64Version As String = wFile.ReadLine
            wFile.Close()
            If W64Version IsNot Nothing Then ServerVer = W64Version
        End If

        If ServerVer > PlusCEVersion Then
            If m_PlusCe.MsgBoxErr("E' disponibile una nuova versione del programma - Procedo con l'aggiornamento ?" _
                                  , "A new version of the program is available - Do I proceed with the update?" _
                                  , MsgBoxStyle.DefaultButton2 _
                                  Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim WorkingPath As String = IO.Path.GetTempPath()
                Dim wMsiFilename As String = IO.Path.Combine(WorkingPath, "PlusCE.cab")
                ' File.Copy here does not overwrite, so an earlier copy in the temp folder is
                ' removed first.
                If IO.File.Exists(wMsiFilename) Then IO.File.Delete(wMsiFilename)
                IO.File.Copy(IO.Path.Combine(m_PlusCe.PathAggiornamenti, "PlusCE.cab"), wMsiFilename)
                Dim proc As New Process
                With proc
                    ' wceload is the Windows CE cab installer; the process is started but not
                    ' waited on.
                    .StartInfo.FileName = "wceload"
                    .StartInfo.Arguments = "/noaskdest """ & wMsiFilename & """"
                    .Start()
                End With
                ControlloAggiornamento = True
                Exit Function
            End If
        End If
        ControlloAggiornamento = False
    End Function
    ''' <summary>
    ''' Runs again whenever a modal sub-form closes, so focus and highlight return to the entry that
    ''' opened it.
    ''' </summary>
    Private Sub fpMenGen_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If m_MenuPanel.Controls.Count > 0 And m_ActiveMenuIndex <> -1 Then
            CType(m_MenuPanel.Controls(m_ActiveMenuIndex), Button).Focus()
        End If

    End Sub

    Private Sub cButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Button
        cButton = CType(sender, Button)
        Dim s() As String = cButton.Tag.ToString.Split("@")
        ' Stored before ShowForm because the modal dialog blocks, and Activated needs the index
        ' once it closes.
        m_ActiveMenuIndex = Int16.Parse(s(0))
        ShowForm(s(1), Int32.Parse(s(2)))
    End Sub

    Private Sub cButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            ' Enter behaves exactly like a click, using the same Tag parsing.
            Case Keys.Enter
                Dim cButton As Button
                cButton = CType(sender, Button)
                Dim s() As String = cButton.Tag.ToString.Split("@")
                m_ActiveMenuIndex = Int16.Parse(s(0))
                ShowForm(s(1), Int32.Parse(s(2)))

            ' Escape on any button closes the whole menu.
            Case Keys.Escape
                Me.Close()
                Exit Sub

        End Select

    End Sub

    ''' <summary>
    ''' The focused button shows the selection colours; LostFocus restores the normal ones, so
    ''' exactly one entry looks selected.
    ''' </summary>
    Private Sub cButton_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Button
        cButton = CType(sender, Button)
        cButton.BackColor = m_MenuSelectionBackColor
        cButton.ForeColor = m_MenuSelectionForeColor
        cButton = Nothing
    End Sub

    Private Sub cButton_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Button
        cButton = CType(sender, Button)
        cButton.BackColor = m_MenuBackColor
        cButton.ForeColor = m_MenuForeColor
        cButton = Nothing
    End Sub

    ''' <summary>
    ''' Known type codes open their form modally with AppId set, and the menu waits until it closes;
    ''' unknown codes do nothing.
    ''' </summary>
    Private Sub ShowForm(ByVal TpApp As String, ByVal AppId As Integer)
        Select Case TpApp
            Case "DOC"
                Dim fpInpDoc As New fpInpDoc
                With fpInpDoc
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpInpDoc = Nothing
            Case "RTE"
                Dim fpRetEsi As New fpRetEsi
                With fpRetEsi
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpRetEsi = Nothing
            Case "COD"
                Dim fpCodBar As New fpCodBar
                With fpCodBar
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpCodBar = Nothing
            Case "STE"
                Dim fpStaEti As New fpStaEti
                With fpStaEti
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpStaEti = Nothing
            Case "INV"
                Dim fpInvent As New fpInvent
                With fpInvent
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpInvent = Nothing
            Case "ART"
                Dim fpArtAna As New fpArtAna
                With fpArtAna
                    .AppId = AppId
                    .ShowDialog()
                End With
                fpArtAna = Nothing
            Case "VNC"
                ' Ora Lancio PocketVNC
                Dim VNCPath As String
                ' CodeBase is a URI, so LocalPath turns it into a file path; the VNC folder sits
                ' beside the running assembly.
                VNCPath = IO.Path.Combine(System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath), "VNC")
                ' The viewer runs as a separate process with its ini file, and the menu does not
                ' wait for it.
                Dim Process As New Process
                With Process
                    .StartInfo.FileName = IO.Path.Combine(VNCPath, "PocketVNC.exe")
                    .StartInfo.Arguments = "/i " & IO.Path.Combine(VNCPath, "PocketVNC.ini")
                    .Start()
                End With

            ' Lets a menu entry act as an exit item.
            Case "ESC"
                Me.Close()
        End Select

    End Sub

    Private Sub fpMenGen_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        m_PlusCe.Destroy()
        ' Per forzare l'init del PlusCe al successivo Load
    End Sub
End Class
