' Plain stand-in for Outlook (Outlook.Application), a whole host program not to be had here.
' CreateObject finds it through its ProgId in the program's folder. It keeps each message it is
' asked to send or to show as a text file in the folder named by the environment setting
' OUTLOOK_STANDIN_DIR (default: <temp>/OutlookStandIn), under sent/ or shown/, with copies of the
' attachments in <message>.files/. The profile's accounts are the lines of accounts.txt there.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Outlook

    <ProgId("Outlook.Application")>
    Public Class Application
        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property Session As New [NameSpace]

        Public Function CreateItem(ItemType As Integer) As Object
            Return New MailItem
        End Function

        Friend Shared Function StoreDir() As String
            Dim Dir As String = Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR")
            Return If(String.IsNullOrEmpty(Dir), Path.Combine(Path.GetTempPath(), "OutlookStandIn"), Dir)
        End Function
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property Accounts As New List(Of Account)

        Public Sub New()
            Dim FileName As String = Path.Combine(Application.StoreDir(), "accounts.txt")
            If File.Exists(FileName) Then
                For Each Line As String In File.ReadAllLines(FileName)
                    If Line.Trim <> "" Then Accounts.Add(New Account With {.DisplayName = Line.Trim})
                Next
            End If
        End Sub
    End Class

    Public Class Account
        Public Property DisplayName As String
    End Class

    Public Class Recipient
        Public Property Address As String
        Public Property Type As Integer
    End Class

    Public Class Recipients
        Inherits List(Of Recipient)

        Public Overloads Function Add(Address As String) As Recipient
            Dim Result As New Recipient With {.Address = Address, .Type = 1}
            MyBase.Add(Result)
            Return Result
        End Function

        Public Function ResolveAll() As Boolean
            Return True
        End Function
    End Class

    Public Class Attachments
        Inherits List(Of String)
    End Class

    Public Class Inspector
    End Class

    Public Class MailItem
        Public Property SendUsingAccount As Object
        Public ReadOnly Property Recipients As New Recipients
        Public Property CC As String = ""
        Public Property BCC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HtmlBody As String = ""
        Public ReadOnly Property Attachments As New Attachments

        ' Opening the editor gives the message its empty HTML body, as Outlook does.
        Public Function GetInspector() As Inspector
            If HtmlBody = "" Then HtmlBody = "<html><body lang=IT></body></html>"
            Return New Inspector
        End Function

        Public Sub Send()
            Keep("sent")
        End Sub

        Public Sub Display(Optional Modal As Object = False)
            Keep("shown")
        End Sub

        Private Sub Keep(Folder As String)
            Dim Dir As String = Path.Combine(Application.StoreDir(), Folder)
            Directory.CreateDirectory(Dir)
            Dim Name As String = Path.Combine(Dir, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N").Substring(0, 6))
            Dim Lines As New System.Text.StringBuilder
            Lines.AppendLine("Account: " & If(SendUsingAccount Is Nothing, "", SendUsingAccount.DisplayName))
            Lines.AppendLine("To: " & String.Join(";", Recipients.ConvertAll(Function(R) R.Address)))
            Lines.AppendLine("CC: " & CC)
            Lines.AppendLine("BCC: " & BCC)
            Lines.AppendLine("Subject: " & Subject)
            For Each FileName As String In Attachments
                Directory.CreateDirectory(Name & ".files")
                File.Copy(FileName, Path.Combine(Name & ".files", Path.GetFileName(FileName)), True)
                Lines.AppendLine("Attachment: " & Path.GetFileName(FileName))
            Next
            Lines.AppendLine(If(HtmlBody <> "", "HtmlBody:", "Body:"))
            Lines.Append(If(HtmlBody <> "", HtmlBody, Body))
            File.WriteAllText(Name & ".txt", Lines.ToString())
        End Sub
    End Class

End Namespace
