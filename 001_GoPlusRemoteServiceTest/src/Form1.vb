' Windows form that sends print commands to a remote server over TCP. Each button copies the host,
' port, m_Azienda and m_Utente from the text boxes into fields, then calls StampaDocumento or
' StampaEtichetta. Those functions read the fields, open a new connection, write one
' semicolon-separated ASCII command, read one reply and count a case-insensitive "OK" as success.
' The fields must therefore be set before either function is called.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets

Public Class Form1
    Private m_ServerAddress As IPAddress
    ''' <summary>
    ''' Assigned from text through Visual Basic's implicit string-to-number conversion, so
    ''' non-numeric port text throws in the click handlers.
    ''' </summary>
    Private m_ServerPort As Long
    Private m_Azienda As String
    Private m_Utente As String

    ''' <summary>
    ''' Default values go into the text boxes, so either button can be pressed without typing
    ''' anything.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        m_ServerAddress = IPAddress.Parse("192.168.0.30")
        m_ServerPort = "1400"

        txtIP.Text = m_ServerAddress.ToString
        txtPort.Text = m_ServerPort.ToString

        txtAzienda.Text = "STD"
        txtUtente.Text = "US"
        txtAppId.Text = "88"
        txtTpDoc.Text = "D"
        txtDocId.Text = "2"
        txtCaId.Text = "100"
    End Sub

    Private Sub cmdDoc_Click(sender As Object, e As EventArgs) Handles cmdDoc.Click
        ' Parsing happens here, before the Try in the print functions, so a bad address or a
        ' non-numeric id raises out of the click handler instead of showing the communication
        ' message.
        m_ServerAddress = IPAddress.Parse(txtIP.Text)
        m_ServerPort = txtPort.Text
        m_Azienda = txtAzienda.Text
        m_Utente = txtUtente.Text
        Call StampaDocumento(Convert.ToInt32(txtAppId.Text), txtTpDoc.Text, Convert.ToInt32(txtDocId.Text))
    End Sub

    Private Sub CmdEti_Click(sender As Object, e As EventArgs) Handles CmdEti.Click
        m_ServerAddress = IPAddress.Parse(txtIP.Text)
        m_ServerPort = txtPort.Text
        m_Azienda = txtAzienda.Text
        m_Utente = txtUtente.Text
        ' The label count is always 1 from this button.
        Call StampaEtichetta(Convert.ToInt32(txtAppId.Text), Convert.ToInt32(txtCaId.Text), 1)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Public Function StampaDocumento(AppId As Integer, TpDoc As String, DocId As Integer) As Boolean
        Dim Result As Boolean = False
        Dim CmdString As String

        ' With the default inputs this builds "WINCEPRINTDOC;STD;US;88;D;2".
        CmdString = "WINCEPRINTDOC;" & m_Azienda & ";" & m_Utente & ";" & AppId.ToString & ";" & TpDoc & ";" & DocId.ToString

        Try
            Using Client As New TcpClient()
            Client.Connect(m_ServerAddress, m_ServerPort)

            Dim Stream As NetworkStream = Client.GetStream()
            Dim sendData As Byte() = Encoding.ASCII.GetBytes(CmdString)

            '-- invia il comando
            Stream.Write(sendData, 0, sendData.Length)

            '-- leggi la risposta
            Dim receivedData(Client.ReceiveBufferSize) As Byte
            ' Only the chunk returned by this single Read is decoded, and bytesRead limits
            ' decoding to the bytes actually received.
            Dim bytesRead As Integer = Stream.Read(receivedData, 0, Client.ReceiveBufferSize)
            Dim answer As String

            answer = Encoding.ASCII.GetString(receivedData, 0, bytesRead).Trim

            ' Trim drops surrounding whitespace such as a trailing newline, and CompareMethod.Text
            ' ignores case, so "ok" also counts as success.
            If StrComp(answer, "OK", CompareMethod.Text) = 0 Then Result = True

            '-- chiudi
            Stream.Close()
            Client.Close()

            If Result Then MsgBox("Documento stampato") Else MsgBox("Stampa non eseguita (" & answer & ")")
            End Using
        Catch exc As Exception
            ' Any connect, write or read exception lands here, and the function returns False.
            MsgBox("Errore di comunicazione con il server (" & exc.Message & ")")
        End Try

        Return Result
    End Function

    Public Function StampaEtichetta(AppId As Integer, CaId As Integer, NEtichette As Int16) As Boolean
        Dim Result As Boolean = False
        Dim CmdString As String

        ' With the default inputs this builds "WINCEPRINTETI;STD;US;88;100;1".
        CmdString = "WINCEPRINTETI;" & m_Azienda & ";" & m_Utente & ";" & AppId.ToString & ";" & CaId.ToString & ";" & NEtichette.ToString

        Try
            Using Client As New TcpClient()
            Client.Connect(m_ServerAddress, m_ServerPort)

            Dim Stream As NetworkStream = Client.GetStream()
            Dim sendData As Byte() = Encoding.ASCII.GetBytes(CmdString)

            '-- invia il comando
            Stream.Write(sendData, 0, sendData.Length)

            '-- leggi la risposta
            Dim receivedData(Client.ReceiveBufferSize) As Byte
            Dim bytesRead As Integer = Stream.Read(receivedData, 0, Client.ReceiveBufferSize)
            Dim answer As String

            answer = Encoding.ASCII.GetString(receivedData, 0, bytesRead).Trim

            If StrComp(answer, "OK", CompareMethod.Text) = 0 Then Result = True

            '-- chiudi
            Stream.Close()
            Client.Close()

            ' Any reply other than OK is shown to the user inside the message.
            If Result Then MsgBox("Etichetta stampata") Else MsgBox("Stampa non eseguita (" & answer & ")")
            End Using
        Catch exc As Exception
            MsgBox("Errore di comunicazione con il server (" & exc.Message & ")")
        End Try

        Return Result
    End Function


End Class
