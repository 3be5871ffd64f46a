Imports System.IO

' GoPlusCertificati.exe started with "database,DocId" as a user starts it, against the
' SQL Server stand-in, a PDF form template and attachment PDFs made for the run.
Public Class GoPlusCertificatiTests

    <Fact>
    Public Sub MakesTheStandardCertificateWithItsAttachmentsAndRegistersIt()
        ' The certificate type is "ST" and TpFile is "02", with lot A1 of type S and lot B2 of
        ' type T.
        Using Run As New Certificati("ST", "02", "A1,S", "B2,T")
            ' MakesNothingWithoutTheTemplate also expects an empty result, so this check alone
            ' does not tell a made certificate from a skipped one; the file checks below do.
            Assert.Equal("", Run.Run())

            ' With TpFile "02" the name is the FileCertificato prefix followed by DocId 7 and Riga
            ' 10.
            Dim FileName As String = Path.Combine(Run.OutDir, "CERT_7_10.pdf")
            Dim Pagine As Integer
            Dim Testo As String = Certificati.Testo(FileName, Pagine)
            ' Two pages means the certificate page plus the one page of Mat1.pdf, whose text is
            ' checked below.
            Assert.Equal(2, Pagine)
            For Each Atteso As String In {"Officine Rossi SpA", "20100 Milano MI", "125/A of 10/03/2026", "OCL 2026/41 of 20/02/2026",
                                          "PO-889 of 15/02/2026", "Ball valve DN50", "12.50", "A1 - B2", "IT-Italia", "Allegato Mat1"}
                Assert.Contains(Atteso, Testo)
            Next
            ' "D" text: a line per lot, the expiry date only for lots not of type "T".
            Assert.Contains("Lot: A1" & vbLf & "Expir. date: 31/12/2027" & vbLf & "Lot: B2" & vbLf, Testo)
            ' This fails if any expiry line follows B2, the lot of type T.
            Assert.DoesNotContain("Expir. date: 31/12/2027" & vbLf & "Lot: B2" & vbLf & "Expir.", Testo)

            Dim Allegato As DataRow = Run.Allegati().Rows.Cast(Of DataRow).Single()
            ' TpAll comes from TpAllCertificato, Note from DesCertificato, and Url is the full
            ' path of the certificate.
            Assert.Equal({"DOC", "7", "CER", "Certificato 3.1", FileName}, Allegato.ItemArray.Select(Function(v) v.ToString()).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub MakesOneSerialCodeCertificatePerSerialCode()
        ' Type "01" with two lots of type S must give one file per serial code.
        Using Run As New Certificati("01", "02", "SN-001,S", "SN-002,S")
            Assert.Equal("", Run.Run())

            For Each Seriale As String In {"SN-001", "SN-002"}
                Dim Pagine As Integer
                Dim Testo As String = Certificati.Testo(Path.Combine(Run.OutDir, "CERT_" & Seriale & ".pdf"), Pagine)
                Assert.Equal(2, Pagine)
                Assert.Contains("Officine Rossi SpA", Testo)
                Assert.Contains(Seriale, Testo)
                ' Each file must name only its own serial code.
                Assert.DoesNotContain(If(Seriale = "SN-001", "SN-002", "SN-001"), Testo)
            Next
            Assert.Equal({Path.Combine(Run.OutDir, "CERT_SN-001.pdf"), Path.Combine(Run.OutDir, "CERT_SN-002.pdf")},
                         Run.Allegati().Rows.Cast(Of DataRow).Select(Function(r) r("Url").ToString()).ToArray())
            ' Only the two serial files may be written to OutDir.
            Assert.Equal(2, Directory.GetFiles(Run.OutDir).Length)
        End Using
    End Sub

    <Fact>
    Public Sub NamesTheFileByOrderAndItemWhenTpFileIs01()
        Using Run As New Certificati("ST", "01")
            Run.Run()

            ' With TpFile "01" the name is built from the row's RifOrd and NumItemPA.
            Assert.Equal({Path.Combine(Run.OutDir, "CERT_PO-889_3.pdf")}, Directory.GetFiles(Run.OutDir))
        End Using
    End Sub

    <Fact>
    Public Sub MakesNothingWithoutTheTemplate()
        Using Run As New Certificati("ST", "02", "A1,S")
            ' The template is deleted only after the constructor has built the database rows that
            ' point to it.
            File.Delete(Run.Template)

            Assert.Equal("", Run.Run())
            Assert.Empty(Directory.GetFiles(Run.OutDir))
            Assert.Equal(0, Run.Allegati().Rows.Count)
        End Using
    End Sub
End Class
