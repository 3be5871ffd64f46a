''' <summary>
''' Builds a full-screen menu with one button per XML configuration file found beside the executing
''' assembly, labelled from each file's first TerminalName element. Load finds and sorts the file
''' names, splits the primary screen's working area into equal-height rows and wires every button to
''' the same four handlers. Choosing a button by click or Enter copies its file over PlusCE.xml in
''' the same folder and closes the form, while Escape closes without copying. m_ActiveMenuIndex
''' starts at -1 and then holds the chosen button's position, which Activated uses to restore focus.
''' </summary>
Public Class fpSelCnn

    ''' <summary>
    ''' -1 means no button has been chosen yet; otherwise it holds the index parsed from the chosen
    ''' button's Tag.
    ''' </summary>
    Private m_ActiveMenuIndex As Integer
    Private m_MenuBackColor As Color
    Private m_MenuForeColor As Color
    Private m_MenuSelectionBackColor As Color
    Private m_MenuSelectionForeColor As Color

    Private Sub fpSelCnn_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        '----------------------------------------------------------------------------
        ' Imposta alcune proprietà per inizializzare i componenti del programma
        '----------------------------------------------------------------------------
        m_ActiveMenuIndex = -1
        m_MenuBackColor = Color.White
        m_MenuForeColor = Color.Blue
        m_MenuSelectionBackColor = Color.OrangeRed
        m_MenuSelectionForeColor = Color.White

        '------------------------------------------------------------------------------
        ' Controlla quanti file di configurazione esistono nella directory del progetto
        '------------------------------------------------------------------------------
        Dim cFontName As String = "Arial"
        Dim cFontSize As Single = 12.0F
        Dim nTotalHeight As Integer
        Dim nButtonHeight As Integer
        Dim nTotalWidth As Integer
        Dim nButtonWidth As Integer
        Dim cDir As String
        Dim cButton As Windows.Forms.Button
        Dim oFis As System.IO.FileInfo()
        Dim oGx As Generic.List(Of String)
        oGx = New Generic.List(Of String)
        ' CodeBase is a URI, so it is turned into a local path before taking its directory; the
        ' click and key handlers repeat this to reach the same folder.
        cDir = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
        With New System.IO.DirectoryInfo(cDir)
            oFis = .GetFiles("PlusCE?.xml")
            For Each oFi As System.IO.FileInfo In oFis
                oGx.Add(oFi.Name)
            Next
            ' Sorting by name fixes the button order, so the index written into each Tag matches
            ' the file's position in this list.
            oGx.Sort()
        End With

        '----------------------------------------------------------
        ' Ricava Altezza e Larghezza dello schermo
        '----------------------------------------------------------
        nTotalHeight = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - Me.Height + Me.ClientSize.Height
        ' In Visual Basic * binds tighter than \, so the border difference is divided by 4: with a
        ' working width of 240, Width 248 and client width 240, 8 \ 4 = 2 and the width is 238.
        nTotalWidth = Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - ((Me.Width - Me.ClientSize.Width) \ 2 * 2)

        '----------------------------------------------------------
        ' Ricava la dimensione dei bottoni
        '----------------------------------------------------------
        nButtonHeight = nTotalHeight \ oGx.Count
        nButtonWidth = nTotalWidth

        '----------------------------------------------------------------------
        ' Crea un pulsante per ogni file di configurazione così individuato
        '----------------------------------------------------------------------
        With oGx
            For nItem As Int16 = 0 To oGx.Count - 1
                Dim oD As New Xml.XmlDocument
                oD.Load(System.IO.Path.Combine(cDir, oGx.Item(nItem)))
                ' Only the text of the first TerminalName element becomes the label; nothing else
                ' in the file is read here.
                Dim cLabel As String = oD.GetElementsByTagName("TerminalName").Item(0).InnerText
                cButton = New Windows.Forms.Button()
                Me.Controls.Add(cButton)
                With cButton
                    .Bounds = New Rectangle(0, nButtonHeight * nItem, nButtonWidth, nButtonHeight)
                    .Font = New Font(cFontName, cFontSize, FontStyle.Regular)
                    .BackColor = Me.m_MenuBackColor
                    .ForeColor = Me.m_MenuForeColor
                    .Tag = nItem.ToString & "@" & oGx.Item(nItem)
                    .Text = cLabel
                End With
                AddHandler cButton.Click, AddressOf cButton_Click
                AddHandler cButton.KeyDown, AddressOf cButton_KeyDown
                AddHandler cButton.GotFocus, AddressOf cButton_GotFocus
                AddHandler cButton.LostFocus, AddressOf cButton_LostFocus
            Next
        End With

    End Sub

    Private Sub fpSelCnn_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        If m_ActiveMenuIndex <> -1 Then
            ' Treats the stored index as a position in Me.Controls and focuses that control again
            ' when the form is reactivated.
            DirectCast(Me.Controls(m_ActiveMenuIndex), Windows.Forms.Button).Focus()
        End If
    End Sub

    Private Sub cButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Windows.Forms.Button
        Dim aTag() As String
        Dim cDir As String
        Dim cTag As String
        cButton = DirectCast(sender, Windows.Forms.Button)
        cTag = cButton.Tag.ToString
        aTag = cTag.Split(New Char() {"@"c})
        m_ActiveMenuIndex = Int16.Parse(aTag(0))
        cDir = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
        ' The True argument allows overwriting an existing PlusCE.xml, so the chosen file's
        ' content replaces whatever configuration was stored under that fixed name.
        System.IO.File.Copy(System.IO.Path.Combine(cDir, aTag(1)), System.IO.Path.Combine(cDir, "PlusCE.xml"), True)
        Me.Close()
    End Sub

    Private Sub cButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim cButton As Windows.Forms.Button
        Dim cDir As String
        Dim aTag() As String
        Select Case e.KeyCode
            ' Enter repeats the click path: parse the Tag, copy the file over PlusCE.xml, close.
            Case Keys.Enter
                cButton = DirectCast(sender, Windows.Forms.Button)
                aTag = cButton.Tag.ToString.Split(New Char() {"@"c})
                m_ActiveMenuIndex = Int16.Parse(aTag(0))
                cDir = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
                System.IO.File.Copy(System.IO.Path.Combine(cDir, aTag(1)), System.IO.Path.Combine(cDir, "PlusCE.xml"), True)
                Me.Close()
            Case Keys.Escape
                ' Escape closes the form and leaves PlusCE.xml as it was.
                Me.Close()
        End Select
    End Sub

    Private Sub cButton_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Windows.Forms.Button
        cButton = DirectCast(sender, Windows.Forms.Button)
        With cButton
            ' Together with LostFocus this keeps the selection colours on the focused button only,
            ' moving the highlight as focus moves between buttons.
            .BackColor = Me.m_MenuSelectionBackColor
            .ForeColor = Me.m_MenuSelectionForeColor
        End With
    End Sub

    Private Sub cButton_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Windows.Forms.Button
        cButton = DirectCast(sender, Windows.Forms.Button)
        With cButton
            .BackColor = Me.m_MenuBackColor
            .ForeColor = Me.m_MenuForeColor
        End With
    End Sub

End Class
