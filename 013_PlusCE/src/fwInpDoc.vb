''' <summary>
''' Searches documents and hands the chosen row's data back to the caller. LoadForm must run first.
''' Most setters then write a search filter or the search value into GM, and ReturnField names the
''' field to return. SearchRefresh labels and dates the fields and refreshes the grid when
''' SearchDirect is True. When GM reports a selected row, Anno, JSeqDoc and ReturnValue are copied
''' out and Cancel turns False. Grid binding and searches are passed to GoPlusCe, and the Fz_Righe
''' key opens fwDocRig for the current row's DocId.
''' </summary>
Public Class fwInpDoc

    Private m_SearchDirect As Boolean
    Private m_ReturnField As String
    Private m_ReturnValue As Object
    ''' <summary>
    ''' LoadForm sets this to True and only GM_RowSelected clears it, so a form closed without a
    ''' selection reports Cancel = True.
    ''' </summary>
    Private m_Cancel As Boolean

    Private m_Anno As Short
    Private m_JSeqDoc As String

    Private m_PlusCe As GoPlusCe

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub LoadForm(ByRef PlusCE As GoPlusCe)
        m_PlusCe = PlusCE
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
        GM.InitializeControls()
        m_Cancel = True
    End Sub

    Public WriteOnly Property SearchKey() As String
        Set(ByVal Value As String)
            GM.SearchKeyPage() = Value
        End Set
    End Property

    ''' <summary>
    ''' The String is converted to Boolean when assigned, so it should be "True" or "False".
    ''' SearchRefresh reads it.
    ''' </summary>
    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            m_SearchDirect = Value
        End Set
    End Property

    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' Writes to the entry named by the current search key, so SearchKey must be set first.
            ' For example, SearchKey "JConto" followed by SearchValue "12" sets
            ' GM.Value("JConto").
            GM.Value(GM.SearchKeyPage()) = Value
        End Set
    End Property

    ''' <summary>
    ''' Get returns the Anno of the last selected row, not the value Set wrote into GM. It stays 0
    ''' until GM_RowSelected runs.
    ''' </summary>
    Public Property Anno() As Short
        Get
            Return m_Anno
        End Get
        Set(ByVal Value As Short)
            GM.Value("Anno") = Value
        End Set
    End Property

    Public WriteOnly Property TpDoc() As String
        Set(ByVal Value As String)
            GM.Value("TpDoc") = Value
        End Set
    End Property

    ''' <summary>
    ''' Like Anno, Get returns the last selected row's JSeqDoc and is Nothing before any selection.
    ''' </summary>
    Public Property JSeqDoc() As String
        Get
            Return m_JSeqDoc
        End Get
        Set(ByVal Value As String)
            GM.Value("JSeqDoc") = Value
        End Set
    End Property

    Public WriteOnly Property TpConto() As String
        Set(ByVal Value As String)
            GM.Value("TpConto") = Value
        End Set
    End Property

    Public WriteOnly Property JConto() As Integer
        Set(ByVal Value As Integer)
            GM.Value("JConto") = Value
        End Set
    End Property

    Public WriteOnly Property JContoEnabled() As Boolean
        Set(ByVal Value As Boolean)
            GM.Enabled("JConto") = Value
        End Set
    End Property

    Public WriteOnly Property Evaso() As String
        Set(ByVal Value As String)
            GM.Value("Evaso") = Value
        End Set
    End Property

    Public WriteOnly Property SoloStDoc() As String
        Set(ByVal Value As String)
            GM.Value("SoloStDoc") = Value
        End Set
    End Property

    Public WriteOnly Property RigaZero() As String
        Set(ByVal Value As String)
            GM.Value("RigaZero") = Value
        End Set
    End Property

    Public WriteOnly Property ReturnField() As String
        Set(ByVal Value As String)
            m_ReturnField = Value
        End Set
    End Property

    Public ReadOnly Property ReturnValue() As Object
        Get
            Return m_ReturnValue
        End Get
    End Property

    Public ReadOnly Property Cancel() As Boolean
        Get
            Return m_Cancel
        End Get
    End Property

    Public Sub SearchRefresh()
        Dim TpConto As Object = GM.Value("TpConto")
        ' TpConto "C" sets the label to Cliente and "F" sets it to Fornitore. Any other value
        ' leaves the label as it was.
        If TpConto = "C" Then
            GM.LabelText("JConto") = "Cliente"
        ElseIf TpConto = "F" Then
            GM.LabelText("JConto") = "Fornitore"
        End If
        GM.Value("DDoc") = m_PlusCe.DateNow
        ' IIf evaluates both branches, so DateNow is read in either case. JConto_DDoc gets DateNow
        ' when EVASO compares equal to "" and 0 otherwise.
        GM.Value("JConto_DDoc") = IIf(GM.Value("EVASO") = "", m_PlusCe.DateNow, 0)

        If m_SearchDirect Then
            Dim Key As String = GM.SearchKeyPage()
            ' A search on JConto refreshes JConto_DDoc, whose value was just set above. Any other
            ' key refreshes the entry with the same name as the key.
            If Key = "JConto" Then
                GM.GridRefresh("JConto_DDoc")
            Else
                GM.GridRefresh(GM.SearchKeyPage())
            End If
        End If
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each selected row overwrites the three captured values with those read from grid Name.
    ''' ReturnField should be set before the form is shown.
    ''' </summary>
    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        m_Cancel = False
        m_Anno = GM.Value(Name, , , "Anno")
        m_JSeqDoc = GM.Value(Name, , , "JSeqDoc")
        m_ReturnValue = GM.Value(Name, , , m_ReturnField)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        ' Name and GridName are not passed on. The ByRef GridBindingSource and Cancel go through
        ' unchanged, so SearchGridBind can set them.
        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub

    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    ''' <summary>
    ''' Only Fz_Righe is handled, and other function names fall through and do nothing. Evaso is
    ''' assigned before DocId because setting DocId triggers fwDocRig's grid refresh.
    ''' </summary>
    Private Sub GM_KeyFunction(ByVal Name As String, ByVal KeyFunctionName As String, ByVal KeyCode As String, ByRef FocusControlName As String, ByRef Cancel As Boolean) Handles GM.KeyFunction
        Select Case KeyFunctionName
            Case "Fz_Righe"
                Dim FP As New fwDocRig
                With FP
                    .LoadForm(m_PlusCe)

                    .Evaso = GM.Value("Evaso")

                    .DocId = GM.Value(Name, , , "DocId")

                    .ShowDialog()
                    ' A form shown with ShowDialog is not disposed when it closes, so it is
                    ' released here.
                    .Dispose()
                End With
                FP = Nothing
        End Select
    End Sub

End Class
