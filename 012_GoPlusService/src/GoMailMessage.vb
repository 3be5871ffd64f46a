''' <summary>
''' A mail kept back while the print queue is read, sent once the queue's reader is closed: sender,
''' recipients, subject, text, the PDF to attach and the document it belongs to.
''' </summary>
Public Class GoMailMessage
    Public Property MailFrom As String
    Public Property MailTo As String
    Public Property MailCc As String
    Public Property MailCcn As String
    Public Property MailObj As String
    Public Property MailMsg As String
    Public Property FileName As String
    Public Property TpDoc As String
    Public Property DocId As Integer

    Public Sub New(MailFrom As String, MailTo As String, MailCc As String, MailCcn As String, MailObj As String, MailMsg As String, FileName As String, TpDoc As String, DocId As Integer)
        Me.MailFrom = MailFrom
        Me.MailTo = MailTo
        Me.MailCc = MailCc
        Me.MailCcn = MailCcn
        Me.MailObj = MailObj
        Me.MailMsg = MailMsg
        Me.FileName = FileName
        Me.TpDoc = TpDoc
        Me.DocId = DocId
    End Sub
End Class
