Imports System.Diagnostics
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

' Makes what a certificate run needs: a company database in the SQL Server stand-in holding one
' document row, the PDF form template (fields suffixed 1 to 3) and the attachment PDFs.
Public Class Certificati
    Implements IDisposable

    ''' <summary>
    ''' The program under test is expected next to the test assembly.
    ''' </summary>
    Public Shared ReadOnly Exe As String = Path.Combine(Path.GetDirectoryName(GetType(Certificati).Assembly.Location), "GoPlusCertificati.exe")
    ''' <summary>
    ''' There are 19 field names. MakeTemplate puts indices 0 to 9 in a left column and 10 to 18 in
    ''' a right one, and adds the copy number to each name, for example "Qt3".
    ''' </summary>
    Public Shared ReadOnly Campi As String() = {"RagSoc", "Indirizzo", "Citta", "RifDoc", "RifOrd", "RifOrdInt", "RifOrdExt", "Line", "Ca", "CaCli",
        "DesArt", "DesRiga", "Um", "Qt", "YLotto", "YLottoExt", "Nomenclatura", "Origine", "Allegati"}

    Public ReadOnly Sql As New SqlStandIn()
    ''' <summary>
    ''' Each run gets a new temporary folder holding the template, the output folder and the
    ''' Allegati folder.
    ''' </summary>
    Public ReadOnly Dir As String = NewTempDir()
    Public ReadOnly Template As String = Path.Combine(Dir, "Modello.pdf")
    Public ReadOnly OutDir As String = Path.Combine(Dir, "Certificati")

    ''' <summary>Document 7, row 10 (RigaId 71) of item VAL-100 whose certificate type is TpCertificato.</summary>
    Public Sub New(TpCertificato As String, TpFile As String, ParamArray Lotti As String())
        ' Mono writes a registry value to its file only some seconds later: the program starts sooner.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\TelmeRix\Plus\Parametri", True).Flush()
        ' Both folders exist before the Certificati row below stores their paths.
        Directory.CreateDirectory(OutDir)
        Directory.CreateDirectory(Path.Combine(Dir, "Allegati"))
        MakeTemplate(Template)
        ' Mat1.pdf is the only attachment created, although the DocRig row's Allegati value names
        ' more than Mat1.
        MakeAttachment(Path.Combine(Dir, "Allegati", "Mat1.pdf"), "Allegato Mat1")
        Sql.Execute("Azienda", "INSERT INTO DocTes (DocId, JSeqDoc, YDoc, DDoc, RagSoc, Indirizzo, Cap, Citta, Provincia) VALUES (7, 'A', 125, 20260310, 'Officine Rossi SpA', 'Via Roma 1', '20100', 'Milano', 'MI')")
        ' TpCertificato, TpFile and the lot strings are pasted into the SQL text, so they must not
        ' contain a single quote.
        Sql.Execute("Azienda", "INSERT INTO Articoli (Ca, DesArt, DesArtEN, Nomenclatura, Origine, TpCertificato) VALUES ('VAL-100', 'Valvola a sfera', 'Ball valve DN50', '84818085', 'IT', '" & TpCertificato & "')")
        ' The template path is stored as FileOrigine, OutDir as PathCertificato, and the
        ' attachment folder as PathAllegati.
        Sql.Execute("Azienda", "INSERT INTO Certificati (TpCertificato, DesCertificato, TpFile, FileOrigine, FileCertificato, PathCertificato, PathAllegati, TpAllCertificato) VALUES ('" & TpCertificato & "', 'Certificato 3.1', '" & TpFile & "', '" & Template & "', 'CERT', '" &
                    OutDir & "', '" & Path.Combine(Dir, "Allegati") & "', 'CER')")
        Sql.Execute("Azienda", "INSERT INTO DocRig (RigaId, DocId, Riga, Ca, CaExt, Um, Qt, RifOrd, DRifOrd, NumItemPA, YDocOcl, DDocOcl, Allegati) VALUES (71, 7, 10, 'VAL-100', 'C-4711', 'PZ', 12.5, 'PO-889', 20260215, '3', 'OCL 2026/41', 20260220, 'Mat1/ /Manca')")
        Sql.Execute("Azienda", "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('NAZ', 'IT', 'Italia')")
        For Each Lotto As String In Lotti
            ' Each lot string has the form "lot,type": "A1,S" gives YLotto 'A1' and TpLotto 'S'. A
            ' string with no comma throws IndexOutOfRangeException.
            Sql.Execute("Azienda", "INSERT INTO DocRigLotti (RigaId, YLotto, TpLotto, DScadenza1) VALUES (71, '" & Lotto.Split(","c)(0) & "', '" & Lotto.Split(","c)(1) & "', 20271231)")
        Next
    End Sub

    Public Function Run() As String
        ' The argument is the database name and the DocId, joined by a comma.
        Return RunProgram(Exe, "Azienda,7")
    End Function

    Public Function Allegati() As DataTable
        ' Ordering by Id returns the registered attachments in the order they were inserted.
        Return Sql.Query("Azienda", "SELECT DocTp, DocId, TpAll, Note, Url FROM DocAll ORDER BY Id")
    End Function

    ''' <summary>The text of a PDF as pdftotext (poppler-utils) reads it, and its page count.</summary>
    Public Shared Function Testo(FileName As String, ByRef Pagine As Integer) As String
        ' The page count comes from PdfReader, and the reader is closed before the external tool
        ' reads the same file.
        Using Reader As New PdfReader(FileName)
            Pagine = Reader.NumberOfPages
        End Using
        ' The "-" argument makes pdftotext write to standard output. Redirecting that output needs
        ' UseShellExecute set to False, and the path is quoted in case it contains spaces.
        Dim Info As New ProcessStartInfo("pdftotext", """" & FileName & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using Run As Process = Process.Start(Info)
            Return Run.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Shared Sub MakeTemplate(FileName As String)
        Using Fs As New FileStream(FileName, FileMode.Create), Doc As New Document(PageSize.A4)
            Dim Writer As PdfWriter = PdfWriter.GetInstance(Doc, Fs)
            Doc.Open()
            Dim Font As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.WINANSI, False)
            Dim Cb As PdfContentByte = Writer.DirectContent
            For Copia As Integer = 1 To 3
                ' The three copies are stacked 272 points apart from 822, giving tops at 822, 550
                ' and 278. Each box is 262 points high, so copy 3 spans 16 to 278.
                Dim Top As Single = 822 - (Copia - 1) * 272
                Cb.Rectangle(25, Top - 262, 545, 262)
                Cb.Stroke()
                Cb.BeginText()
                Cb.SetFontAndSize(Font, 9)
                Cb.ShowTextAligned(Element.ALIGN_LEFT, "Certificate of conformity - copy " & Copia, 30, Top - 12, 0)
                Cb.SetFontAndSize(Font, 7)
                For i As Integer = 0 To Campi.Length - 1
                    ' Labels sit at x 30 or 300 and move 24 points down per row. Field 12 (Um) is
                    ' at x 300, on row 2 of the right column, at Top-82.
                    Cb.ShowTextAligned(Element.ALIGN_LEFT, Campi(i), If(i < 10, 30, 300), Top - 34 - (i Mod 10) * 24, 0)
                Next
                Cb.EndText()
                For i As Integer = 0 To Campi.Length - 1
                    ' Each field box is 200 by 22 points at x 90 or 360. Its bottom edge is 8
                    ' points below its label's baseline.
                    Dim X As Single = If(i < 10, 90, 360), Y As Single = Top - 42 - (i Mod 10) * 24
                    ' In iTextSharp a font size of 0 sizes the text to fit the box, and MULTILINE
                    ' lets longer values wrap.
                    Dim Field As New TextField(Writer, New Rectangle(X, Y, X + 200, Y + 22), Campi(i) & Copia) With {.FontSize = 0, .Options = TextField.MULTILINE}
                    Writer.AddAnnotation(Field.GetTextField())
                Next
            Next
        End Using
    End Sub

    Private Shared Sub MakeAttachment(FileName As String, Text As String)
        Using Fs As New FileStream(FileName, FileMode.Create), Doc As New Document(PageSize.A4)
            ' The writer only has to be attached to Doc; closing Doc writes the file.
            PdfWriter.GetInstance(Doc, Fs)
            Doc.Open()
            Doc.Add(New Paragraph(Text))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the database is disposed; the temporary folder and its PDFs stay on disk.
        Sql.Dispose()
    End Sub
End Class
