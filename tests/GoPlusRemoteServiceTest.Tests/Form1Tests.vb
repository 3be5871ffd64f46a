Imports System.IO
Imports System.Windows.Forms
Imports GoPlusRemoteServiceTest

' Form1's buttons against the GoPlusRemoteService stand-in (stubs/printserver).
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The port is picked before the server starts, so the server and the form agree on it.
    ''' </summary>
    Private ReadOnly m_Port As Integer = FreePort()
    ''' <summary>
    ''' Each log line is the request, a tab, and the server's answer.
    ''' </summary>
    Private ReadOnly m_Log As String = Path.Combine(NewTempDir(), "requests.log")
    Private ReadOnly m_Server As Diagnostics.Process
    Private ReadOnly m_Form As New Form1()
    Private ReadOnly m_Boxes As New MessageBoxes()

    Public Sub New()
        ' The server script gets the port and the log path as its arguments.
        m_Server = StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "printserver", "printserver.py") & """ " & m_Port & " """ & m_Log & """", m_Port)
        m_Form.Show()
        ' The form is shown first, then pointed at the local server; the other fields keep the
        ' form's own values.
        Field("txtIP").Text = "127.0.0.1"
        Field("txtPort").Text = m_Port.ToString()
    End Sub

    Private Function Field(Name As String) As Control
        ' The search is recursive over nested containers; indexing the result with 0 throws if no
        ' control has that name.
        Return m_Form.Controls.Find(Name, True)(0)
    End Function

    Private Function Requests() As String()
        ' A missing log means no request reached the server, so this returns an empty array.
        Return If(File.Exists(m_Log), File.ReadAllLines(m_Log), New String() {})
    End Function

    <Fact>
    Public Sub DocumentoButtonSendsThePrintDocumentRequest()
        ' Running the click through m_Boxes collects the message box texts into Texts.
        m_Boxes.Run(Sub() CType(Field("cmdDoc"), Button).PerformClick())

        Assert.Equal({"WINCEPRINTDOC;STD;US;88;D;2" & vbTab & "OK"}, Requests())
        Assert.Equal({"Documento stampato"}, m_Boxes.Texts)
    End Sub

    <Fact>
    Public Sub EtichettaButtonAsksForOneLabel()
        Field("txtCaId").Text = "7"
        m_Boxes.Run(Sub() CType(Field("CmdEti"), Button).PerformClick())

        Assert.Equal({"WINCEPRINTETI;STD;US;88;7;1" & vbTab & "OK"}, Requests())
        Assert.Equal({"Etichetta stampata"}, m_Boxes.Texts)
    End Sub

    <Fact>
    Public Sub AnswerOtherThanOkIsAFailure()
        ' The value contains the ";" separator, so the request gets an extra field and the server
        ' answers with something other than OK.
        Field("txtAzienda").Text = "S;TD"
        m_Boxes.Run(Sub() CType(Field("cmdDoc"), Button).PerformClick())
        Dim Result As Boolean = True
        m_Boxes.Run(Sub() Result = m_Form.StampaEtichetta(88, 100, 2))

        Assert.False(Result)
        ' Index 1 is the label request; index 0 is the one sent by the cmdDoc click.
        Assert.StartsWith("WINCEPRINTETI;S;TD;US;88;100;2" & vbTab & "ERRORE", Requests()(1))
        Assert.Equal(2, m_Boxes.Texts.Count)
        Assert.All(m_Boxes.Texts, Sub(Text) Assert.StartsWith("Stampa non eseguita (ERRORE", Text))
    End Sub

    <Fact>
    Public Sub NoServerIsReportedAsACommunicationError()
        ' A second free port has no listener, so the connection fails.
        Field("txtPort").Text = FreePort().ToString()
        Dim Result As Boolean = True
        m_Boxes.Run(Sub() CType(Field("cmdDoc"), Button).PerformClick())
        m_Boxes.Run(Sub() Result = m_Form.StampaDocumento(88, "D", 2))

        Assert.False(Result)
        Assert.StartsWith("Errore di comunicazione con il server", m_Boxes.Texts(0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Form.Dispose()
        ' The form is disposed before the server process is stopped.
        StopProcess(m_Server)
    End Sub
End Class
