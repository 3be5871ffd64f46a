''' <summary>
''' Small dialog for entering a document reference (year, type, sequence, number) through the GM
''' mask. LoadForm takes the caller's GoPlusCe, binds the mask, chooses the YDoc search command by
''' TpProc and sizes the form to end below CmdOk. The properties read and write mask fields of the
''' same name. Cancel stays True unless CmdOk closes the form, and search requests from the mask are
''' passed on to m_PlusCe.
''' </summary>
Public Class fpNumDoc
    Private m_Cancel As Boolean
    ''' <summary>
    ''' Replaced in LoadForm by the caller's instance, so the connection and settings are shared
    ''' with it.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe


    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent

    End Sub
    Public Sub LoadForm(ByVal TpProc As String, ByVal TpDoc As String, ByRef PlusCe As GoPlusCe)

        m_PlusCe = PlusCe

        ' Full screen width; the height is recalculated below once the controls are placed.
        Me.Bounds = New Rectangle(0, 0, Screen.PrimaryScreen.WorkingArea.Width, 120)
        Me.Text = m_PlusCe.TitleApp
        Me.AutoScroll = False
        Me.ControlBox = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.WindowState = FormWindowState.Normal

        m_PlusCe.InitializeGoMask(Me, GM)

        GM.LabelText("Anno") = m_PlusCe.GetDesBas("DREWCE", TpDoc)
        ' TpProc chooses which search command the YDoc field uses; any other value leaves it
        ' unset.
        Select Case TpProc
            Case "YDoc"

                GM.SearchGridCommand("YDoc") = "InpDoc,DDoc,True,YDoc,%Anno,TpDoc,%JSeqDoc,TpConto,JConto,Evaso,$N"
            Case "JConto"

                GM.SearchGridCommand("YDoc") = "InpDoc,JConto,True,YDoc,%Anno,TpDoc,%JSeqDoc,TpConto,JConto,Evaso,$N"
        End Select

        ' Inizio nuova gestione controlli

        GM.InitializeControls()

        ' Dimensionamento della altezza del form
        Me.Height = GM.ControlCE("CmdOk").Top + GM.ControlCE("CmdOk").Height + Me.Height - Me.ClientSize.Height + 5

        ' Set last so that any close other than CmdOk reports a cancel.
        m_Cancel = True


    End Sub
    ''' <summary>
    ''' Each property reads or writes the mask field with the same name, converting the value
    ''' implicitly.
    ''' </summary>
    Public Property Anno() As Int16
        Get
            Anno = GM.Value("Anno")
        End Get
        Set(ByVal Value As Int16)
            GM.Value("Anno") = Value
        End Set
    End Property


    Public Property TpDoc() As String
        Get
            TpDoc = GM.Value("TpDoc")

        End Get
        Set(ByVal Value As String)
            GM.Value("TpDoc") = Value
        End Set
    End Property


    Public Property JSeqDoc() As String
        Get
            JSeqDoc = GM.Value("JSeqDoc")
        End Get
        Set(ByVal Value As String)
            GM.Value("JSeqDoc") = Value
        End Set
    End Property


    Public Property YDoc() As Int32
        Get
            YDoc = GM.Value("YDoc")
        End Get
        Set(ByVal Value As Int32)
            GM.Value("YDoc") = Value
        End Set
    End Property


    ''' <summary>
    ''' TpConto, JConto and Evaso are set only by the caller; their field names appear in the YDoc
    ''' search command.
    ''' </summary>
    Public WriteOnly Property TpConto() As String
        Set(ByVal Value As String)
            GM.Value("TpConto") = Value
        End Set
    End Property


    Public WriteOnly Property JConto() As Int32
        Set(ByVal Value As Int32)
            GM.Value("JConto") = Value
        End Set
    End Property


    Public WriteOnly Property Evaso() As String
        Set(ByVal Value As String)
            GM.Value("Evaso") = Value
        End Set
    End Property


    ''' <summary>
    ''' True unless the dialog was closed with CmdOk.
    ''' </summary>
    Public ReadOnly Property Cancel() As Boolean
        Get
            Cancel = m_Cancel
        End Get
    End Property


    Private Sub fpNumDoc_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        ' The cursor starts on the document number field each time the dialog is activated.
        GM.Focus("YDoc")

    End Sub
    ' Eventi GO MASK

    Private Sub GM_Click(ByVal Name As String) Handles GM.Click


        Select Case Name

            Case "CmdOk"
                ' Cleared before closing so the caller can tell a confirmed entry from a dismissed
                ' one.
                m_Cancel = False
                Me.Close()

            Case "CmdCancel"
                Me.Close()

        End Select
    End Sub

    Private Sub GM_Close() Handles GM.Close
        ' Closing from the mask leaves m_Cancel True.
        Me.Close()
    End Sub
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        ' Parameters are passed ByRef, so the values and Cancel set by m_PlusCe.SearchGrid flow
        ' back to the mask.
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub
    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable

        ' Same pass-through for a table lookup; Text and Cancel return to the mask.
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)

    End Sub
End Class
