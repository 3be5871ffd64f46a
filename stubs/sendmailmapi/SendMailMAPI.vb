' Plain stand-in for SendMailMAPI.exe, the program that hands a request file to the MAPI mail
' client, which is not here. It records the request file it was handed (the path, with '%' in
' place of spaces, as its callers write it) by moving it into the folder named by the
' environment setting SENDMAILMAPI_DIR (default: <temp>/SendMailMAPI).
Imports System.IO

Module SendMailMAPI
    Sub Main(Args As String())
        Dim FileName As String = Args(0).Trim.Replace("%", " ")
        If Not File.Exists(FileName) Then Exit Sub
        Dim Dir As String = Environment.GetEnvironmentVariable("SENDMAILMAPI_DIR")
        If String.IsNullOrEmpty(Dir) Then Dir = Path.Combine(Path.GetTempPath(), "SendMailMAPI")
        Directory.CreateDirectory(Dir)
        File.Move(FileName, Path.Combine(Dir, Path.GetFileName(FileName)))
    End Sub
End Module
