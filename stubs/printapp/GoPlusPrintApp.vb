' Stand-in for GoPlusPrintApp.exe, the ERP program that renders a document to PDF (not here).
' Called as: Caller,SBP,Debug,Azienda,Utente,PdfFile,Printer,Layout,Kind,DocId (one argument,
' comma-separated). It writes a one-page PDF at PdfFile naming the document, which is what the
' caller waits for. Caller,SDS,Debug,Azienda,Utente,Printer,Layout,Kind,DocId (print to a printer)
' is recorded in GoPlusPrintApp.log beside the program.
Imports System.IO
Imports System.Text

Module GoPlusPrintApp
    Function Main(Args As String()) As Integer
        Dim V As String() = String.Join(" ", Args).Split(","c)
        If V.Length = 9 AndAlso V(1) = "SDS" Then
            ' Printing to a printer (a device, not here): the request is kept as a line of
            ' GoPlusPrintApp.log beside the program.
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GoPlusPrintApp.log"), String.Join(",", V) & vbLf)
            Return 0
        End If
        If V.Length < 10 OrElse V(1) <> "SBP" Then
            Console.Error.WriteLine("Uso: Programma,SBP,Debug,Azienda,Utente,FilePdf,Stampante,Modulo,Tipo,DocId")
            Return 1
        End If
        Dim Text As String = "Documento " & V(9) & " - azienda " & V(3) & " - modulo " & V(7)
        File.WriteAllBytes(V(5), OnePagePdf(Text))
        Return 0
    End Function

    Private Function OnePagePdf(Text As String) As Byte()
        Dim Safe As String = Text.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
        Dim Stream As String = "BT /F1 12 Tf 50 780 Td (" & Safe & ") Tj ET"
        Dim Objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
            "<< /Length " & Stream.Length & " >>" & vbLf & "stream" & vbLf & Stream & vbLf & "endstream",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim Pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim Offsets As New List(Of Integer)
        For i As Integer = 0 To Objects.Length - 1
            Offsets.Add(Pdf.Length)
            Pdf.Append((i + 1) & " 0 obj" & vbLf & Objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim XRef As Integer = Pdf.Length
        Pdf.Append("xref" & vbLf & "0 " & (Objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each Offset As Integer In Offsets
            Pdf.Append(Offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        Pdf.Append("trailer" & vbLf & "<< /Size " & (Objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & XRef & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(Pdf.ToString())
    End Function
End Module
