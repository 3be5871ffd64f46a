' Three routines work through invoice transmission queues: spotting files signed by hand, signing
' files automatically as CAdES with a keystore certificate, and preparing files for sending, with
' optional zipping. Each one builds a GoFatSdi for m_Azienda and checks ExistsTx for its queue
' key. It then reads the rows that the stored procedure sp_FattureTx_Key returns for that key, and
' records each outcome through WriteTx and WriteLog. For every row, the file names come from the
' row's NomeFlusso: ".xml" and ".zip" in PathDaFirmare, and ".xml.p7m" in PathFirmate. Rows whose
' signature type is "M" or "A" pass preparation only once their .p7m exists in PathFirmate.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.IO.Compression

Partial Public Class GoPlusServiceFatSdi
''' <summary>
''' Company whose connection string and database name every method below uses. Each method builds
''' its own GoFatSdi and does nothing at all when that constructor reports an error in sErr.
''' </summary>
' m_Azienda is declared once, in GoPlusServiceFatSdi.vb (the two halves of the class are joined).
'Private m_Azienda As GoAzienda

    Public Sub FirmaFattureManuale()
        ' An empty sErr after the constructor is the only success signal, so it must start empty.
        Dim sErr As String = ""

        Dim oFat As New GoFatSdi(m_Azienda, sErr, False)
        If String.IsNullOrEmpty(sErr) Then
            Try
                ' An unset folder parameter ends the method silently: nothing is logged or written
                ' to the queue.
                If String.IsNullOrEmpty(oFat.ParamFat("PathDaFirmare")) Then Exit Sub
                If String.IsNullOrEmpty(oFat.ParamFat("PathFirmate")) Then Exit Sub
                ' Missing folders are created even when no rows turn out to be queued, because
                ' this happens before the ExistsTx check.
                If Not (IO.Directory.Exists(oFat.ParamFat("PathDaFirmare"))) Then
                    IO.Directory.CreateDirectory(oFat.ParamFat("PathDaFirmare"))
                End If
                If Not (IO.Directory.Exists(oFat.ParamFat("PathFirmate"))) Then
                    IO.Directory.CreateDirectory(oFat.ParamFat("PathFirmate"))
                End If
                ' ExistsTx is checked first, so no connection is opened when the manual-signing
                ' queue is empty.
                If Not (oFat.ExistsTx(eFatSdiKeyTx.DaFirmareManualmente)) Then Exit Sub
                Using oConn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                    oConn.Open()
                    ' The same call shape is used by every queue read in this class: Top is False
                    ' and NumKey is the queue key. The result set must provide NomeFlusso and
                    ' FatturaId, and the preparation reads also need TpFirma and Zippato.
                    Using oCmd As New SqlCommand("sp_FattureTx_Key", oConn)
                        oCmd.CommandType = CommandType.StoredProcedure
                        With oCmd
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyTx.DaFirmareManualmente
                        End With
                        Dim oReader As SqlClient.SqlDataReader = oCmd.ExecuteReader()
                        While oReader.Read()
                            ' Trimmed so that trailing blanks in NomeFlusso do not end up inside
                            ' the three path names built next.
                            Dim sFileOnly As String = oReader("NomeFlusso").ToString.Trim
                            Dim sFileXml As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".xml")
                            Dim sFileFirmato As String = Path.Combine(oFat.ParamFat("PathFirmate"), sFileOnly & ".xml.p7m")
                            Dim sFileDaFirmareP7m As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".xml.p7m")
                            ' A signed file left in PathDaFirmare is moved to PathFirmate only
                            ' when the XML is present and no signed file is there yet. For
                            ' NomeFlusso "ABC" the checks are PathDaFirmare\ABC.xml,
                            ' PathFirmate\ABC.xml.p7m and PathDaFirmare\ABC.xml.p7m, so an
                            ' existing signed copy is never replaced.
                            If File.Exists(sFileXml) And Not File.Exists(sFileFirmato) And File.Exists(sFileDaFirmareP7m) Then
                                ' Copy followed by Delete acts as a move. If either call throws,
                                ' the Catch ends the loop, and the remaining rows wait for the
                                ' next run.
                                System.IO.File.Copy(sFileDaFirmareP7m, sFileFirmato)
                                System.IO.File.Delete(sFileDaFirmareP7m)
                            End If
                            'In path di origine cerca file.
                            If File.Exists(sFileXml) And File.Exists(sFileFirmato) Then
                                ' The row is marked Firmata with the .p7m file name and a 1 in the
                                ' eleventh position. This also covers a signed file placed
                                ' straight into PathFirmate, because the move above is not
                                ' required.
                                oFat.WriteTx(oReader("FatturaId"), -1, -1, "", "", eFatSdiStatoTx.Firmata, "", Path.GetFileName(sFileFirmato), "", -1, 1, -1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                oFat.WriteLog("T", oReader("FatturaId"), eFatSdiCodErrore.Messaggio, "Il file" & sFileOnly & " e' stato trovato firmato manualmente")
                            End If
                        End While
                        oReader.Close()
                    End Using
                End Using
            Catch ex As Exception
                ' Any exception ends the whole pass, and the company database name in the message
                ' shows which company failed.
                WriteError("FatSdi-FirmaFattureManuale (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub


''' <summary>
''' Signs each queued XML as an enveloping CAdES-BES .p7m using RSA with SHA-256. The certificate is
''' loaded once for the whole pass. Rows without their XML are switched to manual signing.
''' </summary>
Public Sub FirmaFattureAutomatica()
        Dim sErr As String = ""
        ' Stays Nothing until the first row is read, so the keystore is opened only when at least
        ' one row is queued. After that the same certificate is reused for every row.
        Dim cert As X509Certificate2 = Nothing
        Dim oFat As New GoFatSdi(m_Azienda, sErr, False)
        If String.IsNullOrEmpty(sErr) Then
            Try
                If String.IsNullOrEmpty(oFat.ParamFat("PathDaFirmare")) Then Exit Sub
                If String.IsNullOrEmpty(oFat.ParamFat("PathFirmate")) Then Exit Sub
                ' Both the keystore path and its password must be configured, and the file must
                ' exist, before any row is touched.
                If String.IsNullOrEmpty(oFat.ParamFat("FileKs")) Then Exit Sub
                If String.IsNullOrEmpty(oFat.ParamFat("PasswordKs")) Then Exit Sub
                If Not (File.Exists(oFat.ParamFat("FileKs"))) Then Exit Sub
                If Not (IO.Directory.Exists(oFat.ParamFat("PathDaFirmare"))) Then
                    IO.Directory.CreateDirectory(oFat.ParamFat("PathDaFirmare"))
                End If
                If Not (IO.Directory.Exists(oFat.ParamFat("PathFirmate"))) Then
                    IO.Directory.CreateDirectory(oFat.ParamFat("PathFirmate"))
                End If
                If Not (oFat.ExistsTx(eFatSdiKeyTx.DaFirmareAutomaticamente)) Then Exit Sub
                Using oConn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    oConn.Open()
                    Using oCmd As New SqlCommand("sp_FattureTx_Key", oConn)
                        oCmd.CommandType = CommandType.StoredProcedure
                        With oCmd
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyTx.DaFirmareAutomaticamente
                        End With
                        Dim oReader As SqlClient.SqlDataReader = oCmd.ExecuteReader()
                        While oReader.Read()
                            Dim sFileOnly As String = oReader("NomeFlusso").ToString.Trim
                            If cert Is Nothing Then
                                ' ImpostaCertificato reports failure as a non-empty error string,
                                ' which is reused in sErr here.
                                sErr = ImpostaCertificato(oFat.ParamFat("FileKs"), oFat.ParamFat("PasswordKs"), cert)
                                If Not String.IsNullOrEmpty(sErr) Then
                                    ' On a certificate failure only the current row is written,
                                    ' with 1 in the twentieth position. The error is logged, a
                                    ' certificate message is raised, and Exit While leaves every
                                    ' later row untouched. The 0 reset written further down is
                                    ' skipped for this row, so its flag stays at 1.
                                    oFat.WriteTx(oReader("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 1, -1, -1, -1)
                                    oFat.WriteLog("T", oReader("FatturaId"), eFatSdiCodErrore.Certificato, "FatSdi-FirmaFatture - Errore impostazione certificato: " & sErr)
                                    WriteMessaggio(eFatSdiCodMessaggio.ErroreCertificatoFirma, sErr)
                                    Exit While
                                End If
                            End If

                                Dim sFileXml As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".xml")
                                Dim sFileFirmato As String = Path.Combine(oFat.ParamFat("PathFirmate"), sFileOnly & ".xml.p7m")
                            ' File.OpenWrite does not truncate an existing file, so the old signed
                            ' output is deleted first. Without this, a shorter new signature would
                            ' leave trailing bytes from the previous file.
                            If File.Exists(sFileFirmato) Then File.Delete(sFileFirmato)
                            'In path di origine cerca file.
                            If File.Exists(sFileXml) Then
                                ' A new service, token and parameter set is built for every file.
                                ' The token holds the certificate loaded once above.
                                Dim signature As New EU.Europa.EC.Markt.Dss.Signature.Cades.CAdESService()
                                Dim token As New EU.Europa.EC.Markt.Dss.Signature.Token.MSCAPISignatureToken
                                token.Cert = cert
                                Dim param As New EU.Europa.EC.Markt.Dss.Signature.SignatureParameters
                                param.SignatureAlgorithm = EU.Europa.EC.Markt.Dss.SignatureAlgorithm.RSA
                                param.SignatureFormat = EU.Europa.EC.Markt.Dss.Signature.SignatureFormat.CAdES_BES
                                param.DigestAlgorithm = EU.Europa.EC.Markt.Dss.DigestAlgorithm.SHA256
                                ' Enveloping packaging means the .p7m carries the XML content
                                ' inside the signature rather than beside it.
                                param.SignaturePackaging = EU.Europa.EC.Markt.Dss.Signature.SignaturePackaging.ENVELOPING
                                ' The .NET certificate is converted to its BouncyCastle form,
                                ' which is the form the signature parameters take.
                                param.SigningCertificate = Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(token.Cert)
                                param.SigningDate = DateTime.UtcNow
                                Dim fileDoc = New EU.Europa.EC.Markt.Dss.Signature.FileDocument(sFileXml)
                                ' Signing takes three steps: ToBeSigned produces the bytes to
                                ' sign, the token signs them with its first key, and SignDocument
                                ' assembles the signed document from the original and that
                                ' signature value.
                                Dim dataToSign = signature.ToBeSigned(fileDoc, param)
                                ' Takes the first key that the token returns, so the certificate
                                ' must expose at least one key.
                                Dim signed = token.Sign(dataToSign, param.DigestAlgorithm, token.GetKeys()(0))
                                Dim documentSigned = signature.SignDocument(fileDoc, param, signed)
                                Using signedDocStream As FileStream = File.OpenWrite(sFileFirmato)
                                    Using docStream As Stream = documentSigned.OpenStream()
                                        docStream.CopyTo(signedDocStream)
                                    End Using
                                End Using
                                ' Success uses the same WriteTx arguments as the manual routine:
                                ' the Firmata status, the .p7m file name and a 1 in the eleventh
                                ' position.
                                oFat.WriteTx(oReader("FatturaId"), -1, -1, "", "", eFatSdiStatoTx.Firmata, "", Path.GetFileName(sFileFirmato), "", -1, 1, -1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                oFat.WriteLog("T", oReader("FatturaId"), eFatSdiCodErrore.Messaggio, "Il file" & sFileOnly & " e' stato firmato correttamente")
                            Else
                                ' When the XML is missing, "M" in the fourth position switches the
                                ' row to manual signing, and the log says so.
                                oFat.WriteTx(oReader("FatturaId"), -1, -1, "M", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                oFat.WriteLog("T", oReader("FatturaId"), eFatSdiCodErrore.Generico, "Non è stato possibile firmare il file " & sFileOnly & " in quanto non e' presente nella cartella " & oFat.ParamFat("PathDaFirmare") & " - La firma e' stata impostata a manuale")
                            End If
                            ' Runs for every row that gets past the certificate step, whether it
                            ' was signed or switched to manual, and writes 0 in the twentieth
                            ' position, the same slot the certificate failure sets to 1.
                            oFat.WriteTx(oReader("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 0, -1, -1, -1)
                        End While
                        oReader.Close()
                    End Using
                End Using
            Catch ex As Exception
                WriteError("FatSdi-FirmaFattureAutomatica (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works in two phases: zipping, only when ZipFileTx is true, and then preparation. CBool
    ''' throws on a parameter it cannot convert, and that skips both phases through the Catch.
    ''' </summary>
    Private Sub PrepararaFattureDaTrasmettere()
        Dim sErr As String = ""
        Dim oFat As New GoFatSdi(m_Azienda, sErr, False)
        If String.IsNullOrEmpty(sErr) Then
            Try
                If CBool(oFat.ParamFat("ZipFileTx")) Then
                    If (oFat.ExistsTx(eFatSdiKeyTx.DaZippare)) Then
                        Using oConn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                            oConn.Open()
                            Using oCmd As New SqlCommand("sp_FattureTx_Key", oConn)
                                oCmd.CommandType = CommandType.StoredProcedure
                                With oCmd
                                    .Parameters.Add("Top", SqlDbType.Bit)
                                    .Parameters("Top").Direction = ParameterDirection.Input
                                    .Parameters("Top").Value = False
                                    .Parameters.Add("NumKey", SqlDbType.SmallInt)
                                    .Parameters("NumKey").Direction = ParameterDirection.Input
                                    .Parameters("NumKey").Value = eFatSdiKeyTx.DaZippare
                                End With
                                Dim oReader As SqlDataReader = oCmd.ExecuteReader()
                                ' These values carry over from row to row: whether the next
                                ' eligible row opens a new archive, the FatturaId that numbers the
                                ' current group, and the path of the archive being filled.
                                Dim bNuovoZip As Boolean = True
                                Dim nNumZip As Integer = 0
                                Dim sFileXmlSource As String = ""
                                Dim sFileZip As String = ""
                                While oReader.Read()
                                    Dim sFileOnly As String = oReader("NomeFlusso").ToString.Trim
                                    Dim sFileXml As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".xml")
                                    Dim sFileFirmato As String = Path.Combine(oFat.ParamFat("PathFirmate"), sFileOnly & ".xml.p7m")
                                    ' Unsigned rows ("N") need only the XML, while "M" and "A"
                                    ' rows also need the .p7m. Rows with any other type, or with a
                                    ' missing file, get no write and stay queued.
                                    If (oReader("TpFirma") = "N" And File.Exists(sFileXml)) _
                                     Or (oReader("TpFirma") = "M" And File.Exists(sFileXml) And File.Exists(sFileFirmato)) _
                                     Or (oReader("TpFirma") = "A" And File.Exists(sFileXml) And File.Exists(sFileFirmato)) Then
                                        ' Signed rows put the .p7m into the archive, and unsigned
                                        ' rows put the plain XML.
                                        If oReader("TpFirma") <> "N" Then
                                            sFileXmlSource = sFileFirmato
                                        Else
                                            sFileXmlSource = sFileXml
                                        End If
                                        ' AndAlso keeps FileInfo from reading the empty path on
                                        ' the first row. The size is checked before adding, so an
                                        ' archive can pass MaxRequestLen by one entry. With a
                                        ' limit of 5000000, a 4900000-byte archive still takes the
                                        ' next file and reaches, say, 5200000 bytes. The following
                                        ' row then starts a new archive.
                                        If Not (bNuovoZip) AndAlso New FileInfo(sFileZip).Length >= oFat.ParamFat("MaxRequestLen") Then
                                            'Max raggiunto
                                            bNuovoZip = True
                                        End If

                                        If bNuovoZip Then 'file .zip
                                            bNuovoZip = False
                                            ' A group takes the FatturaId of its first row as its
                                            ' number, and the archive is named after that row's
                                            ' NomeFlusso.
                                            nNumZip = oReader("FatturaId")
                                            sFileZip = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".zip")
                                            ' ZipArchiveMode.Create fails on a file that already
                                            ' exists, so a leftover archive with the same name is
                                            ' removed first.
                                            If File.Exists(sFileZip) Then File.Delete(sFileZip)
                                            Using zip As ZipArchive = ZipFile.Open(sFileZip, ZipArchiveMode.Create)
                                                zip.CreateEntryFromFile(sFileXmlSource, Path.GetFileName(sFileXmlSource))
                                            End Using
                                            ' The first row of a group records the group number
                                            ' and the archive file name, with 1 in the twelfth
                                            ' position.
                                            oFat.WriteTx(oReader("FatturaId"), -1, nNumZip, "", "", -1, "", Path.GetFileName(sFileZip), "", -1, -1, 1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                        Else  'esiste già nuovo zip 
                                            Using zip As ZipArchive = ZipFile.Open(sFileZip, ZipArchiveMode.Update)
                                                zip.CreateEntryFromFile(sFileXmlSource, Path.GetFileName(sFileXmlSource))
                                            End Using
                                            ' Later rows record the same group number and "-" in
                                            ' place of a file name, with 1 in the thirteenth
                                            ' position instead.
                                            oFat.WriteTx(oReader("FatturaId"), -1, nNumZip, "", "", -1, "", "-", "", -1, -1, -1, 1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                        End If
                                    End If
                                End While
                                oReader.Close()
                            End Using
                        End Using
                    End If
                End If

                'Da Preparare
                If (oFat.ExistsTx(eFatSdiKeyTx.DaPreparare)) Then
                    Using oConn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                        oConn.Open()
                        Using oCmd As New SqlCommand("sp_FattureTx_Key", oConn)
                            oCmd.CommandType = CommandType.StoredProcedure
                            With oCmd
                                .Parameters.Add("Top", SqlDbType.Bit)
                                .Parameters("Top").Direction = ParameterDirection.Input
                                .Parameters("Top").Value = False
                                .Parameters.Add("NumKey", SqlDbType.SmallInt)
                                .Parameters("NumKey").Direction = ParameterDirection.Input
                                .Parameters("NumKey").Value = eFatSdiKeyTx.DaPreparare
                            End With
                            Dim oReader As SqlClient.SqlDataReader = oCmd.ExecuteReader()
                            While oReader.Read()
                                Dim sFileOnly As String = oReader("NomeFlusso").ToString.Trim
                                Dim sFileXmlSource As String = ""
                                Dim sFileXml As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".xml")
                                Dim sFileFirmato As String = Path.Combine(oFat.ParamFat("PathFirmate"), sFileOnly & ".xml.p7m")
                                Dim sFileZip As String = Path.Combine(oFat.ParamFat("PathDaFirmare"), sFileOnly & ".zip")
                                ' An archive built from the row's own NomeFlusso makes the row
                                ' eligible whatever its signature type. Otherwise the same file
                                ' rules as in the zipping phase apply.
                                If (oReader("Zippato") = True And File.Exists(sFileZip)) _
                                 Or (oReader("TpFirma") = "N" And File.Exists(sFileXml)) _
                                 Or (oReader("TpFirma") = "M" And File.Exists(sFileXml) And File.Exists(sFileFirmato)) _
                                 Or (oReader("TpFirma") = "A" And File.Exists(sFileXml) And File.Exists(sFileFirmato)) Then
                                    Dim bBaseFirmata As Boolean = (oReader("TpFirma") <> "N")
                                    ' The file to send is chosen in this order: the archive, then
                                    ' the signed .p7m, then the plain XML.
                                    If oReader("Zippato") Then
                                        sFileXmlSource = sFileZip
                                    ElseIf bBaseFirmata Then
                                        sFileXmlSource = sFileFirmato
                                    Else
                                        sFileXmlSource = sFileXml
                                    End If
                                    Dim oFileInfo As New FileInfo(sFileXmlSource)
                                    ' Records the chosen file name, its length in bytes and
                                    ' whether the base is signed. CInt throws for files of 2 GB or
                                    ' more, which ends the pass through the Catch.
                                    oFat.WriteTx(oReader("FatturaId"), -1, -1, "", "", -1, "", Path.GetFileName(sFileXmlSource), "", CInt(oFileInfo.Length), CShort(bBaseFirmata), -1, -1, "", -1, -1, "", "", -1, -1, -1, -1, -1)
                                End If
                            End While
                            oReader.Close()
                        End Using
                    End Using
                End If

            Catch ex As Exception
                WriteError("FatSdi-PrepararaFattureDaTrasmettere (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

End Class
