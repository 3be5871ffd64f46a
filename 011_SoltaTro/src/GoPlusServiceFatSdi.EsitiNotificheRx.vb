' Runs one company's electronic-invoice jobs against the exchange system. ImportFattureTx reads up
' to two configured import locations and hands each to ImportFatturaTx. The two V10 methods share
' one flow: check the connector parameters, build the transmitter id, fetch pending items from the
' web service, match each to a local received invoice with ReadRx, record it, then send back the
' FatturaId values that matched. Transport failures and service errors both end up in MsgErrore
' and are logged through g.WriteLog; any other exception goes to WriteError. IsPathInFolder keeps
' every written file inside its target folder, and EstraiArchivio uses it when unpacking archives.
Imports GoMailReport
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Partial Public Class GoPlusServiceFatSdi



#Region "ExportFattureTxRx"

    Public Sub ImportFattureTx()

        Dim sLog As String = ""
        Dim g As New GoFatSdi(m_Azienda, sLog, False)

        ' If sLog holds text once g is built, the method returns before reading any parameter.
        If Not String.IsNullOrEmpty(sLog) Then
            Return
        End If

        ' Two independent slots: the unsuffixed parameters and the same names ending in "1". Each
        ' slot runs only when its path is not empty.
        If Not String.IsNullOrEmpty(g.ParamFat("PathImportTx")) Then
            ImportFatturaTx(g.ParamFat("PathImportTx"), g.ParamFat("AllSubDirImportTx"), g.ParamFat("StatoTxImportTx"), g.ParamFat("TrasmittenteImportTx"), g.ParamFat("JContoTx"))
        End If

        If Not String.IsNullOrEmpty(g.ParamFat("PathImportTx1")) Then
            ImportFatturaTx(g.ParamFat("PathImportTx1"), g.ParamFat("AllSubDirImportTx1"), g.ParamFat("StatoTxImportTx1"), g.ParamFat("TrasmittenteImportTx1"), g.ParamFat("JContoTx1"))
        End If

    End Sub

#End Region

#Region "V10"
    Public Sub GetEsitiRxV10()

        Dim sLog As String = ""
        Dim g As New GoFatSdi(m_Azienda, sLog, False)

        Dim dicRx As Dictionary(Of String, Object)

        If Not String.IsNullOrEmpty(sLog) Then
            Return
        End If

        Try

            ' Work goes ahead only when the connector is "W", the transmitter code and sync URL
            ' are not empty, and the environment parameter is not "P". Otherwise the method
            ' returns silently and logs nothing.
            If g.ParamFat("ConnettoreRx") <> "W" Then
                Return
            End If

            If String.IsNullOrEmpty(g.ParamFat("CodTrasmittente")) Then
                Return
            End If

            If String.IsNullOrEmpty(g.ParamFat("UrlSync")) Then
                Return
            End If

            If g.ParamFat("TpAmbiente") = "P" Then
                Return
            End If

            ' The id is the country followed by the code, so "IT" and "12345" give "IT12345". The
            ' same id is passed again to the commit call.
            Dim sIdTrasmittente As String = g.ParamFat("PaeseTrasmittente") & g.ParamFat("CodTrasmittente")

            Dim sdiWebs As New FatSdi.FatSdiWeb
            ImpostaWs(sdiWebs, g.ParamFat("UrlSync"))

            Dim esitoRx As New FatSdi.EsitoRxOutV10_Type()

            ' A thrown exception is copied into MsgErrore on the pre-built object. The check that
            ' follows then covers both errors the service reports and failed calls.
            Try
                esitoRx = sdiWebs.GetEsitiRxV10(sIdTrasmittente, m_Azienda.PartitaIva)

            Catch ex As Exception
                esitoRx.MsgErrore = ex.Message
            End Try

            If Not String.IsNullOrEmpty(esitoRx.MsgErrore) Then
                g.WriteLog("R", 0, eFatSdiCodErrore.Trasmissione, "Errore nella ricezione degli esiti delle fatture ricevute - Errore: " & esitoRx.MsgErrore)
                Return
            End If

            ' A missing or empty list means there is nothing to record, so no commit is sent.
            If esitoRx.EsitiRx Is Nothing Then
                Return
            End If

            If esitoRx.EsitiRx.Length = 0 Then
                Return
            End If

            'riporto gli esiti
            dicRx = Nothing
            Dim ritorno() As FatSdi.CommitEsitoRxV10_Type = Nothing
            ' indiceRitorno counts the committed entries minus one, and ReDim Preserve grows
            ' ritorno by one slot per match. Both counters are Int16, so a batch beyond 32767
            ' items overflows, and the outer Catch reports it.
            Dim indiceRitorno As Int16 = -1

            For i As Int16 = 0 To esitoRx.EsitiRx.Length - 1
                ' An empty dictionary means no local invoice has this id. That item is skipped and
                ' left out of the commit.
                dicRx = g.ReadRx(0, esitoRx.EsitiRx(i).FatturaId)

                If dicRx.Count = 0 Then
                    'la fattura non esiste
                Else

                    ' Writes use the local FatturaId read from the record, while the commit uses
                    ' the id the service sent. StatoRx runs after WriteRx for the same invoice.
                    g.WriteRx(CInt(dicRx("FatturaId")), -1, -1, esitoRx.EsitiRx(i).Esito, esitoRx.EsitiRx(i).DEsito, esitoRx.EsitiRx(i).TEsito, -1)
                    g.StatoRx(CInt(dicRx("FatturaId")))

                    Dim ritornoSingolo As New FatSdi.CommitEsitoRxV10_Type
                    ritornoSingolo.FatturaId = esitoRx.EsitiRx(i).FatturaId

                    indiceRitorno += 1
                    ReDim Preserve ritorno(indiceRitorno)
                    ritorno(indiceRitorno) = ritornoSingolo

                End If

            Next

            'effettuo il commit
            If indiceRitorno = -1 Then
                ' When nothing matched, no commit call is made.
                Return
            End If

            Dim commit As New FatSdi.CommitEsitoRxOutV10_Type

            Try
                commit = sdiWebs.CommitEsitiRxV10(sIdTrasmittente, m_Azienda.PartitaIva, ritorno)
            Catch ex As Exception
                commit.MsgErrore = ex.Message
            End Try

            If Not String.IsNullOrEmpty(commit.MsgErrore) Then
                g.WriteLog("R", 0, eFatSdiCodErrore.Commit, "Errore nel commit degli esiti delle fatture ricevute - Errore: " & commit.MsgErrore)
                Return
            Else
                g.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, "Gli esiti delle fatture ricevute sono stati ricevuti dal SdI")
            End If


        Catch ex As Exception
            ' An exception here, for example from ReadRx or WriteRx in the middle of the loop,
            ' skips the commit. Invoices already written stay written.
            WriteError("FatSdi-GetEsitiRxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)

        End Try

    End Sub

    Public Sub GetNotificheDecTerRxV10()

        Dim sLog As String = ""
        Dim g As New GoFatSdi(m_Azienda, sLog, False)

        Dim dicRx As Dictionary(Of String, Object)

        If Not String.IsNullOrEmpty(sLog) Then
            Return
        End If

        Try

            If g.ParamFat("ConnettoreRx") <> "W" Then
                Return
            End If

            If String.IsNullOrEmpty(g.ParamFat("CodTrasmittente")) Then
                Return
            End If

            If String.IsNullOrEmpty(g.ParamFat("UrlSync")) Then
                Return
            End If

            If g.ParamFat("TpAmbiente") = "P" Then
                Return
            End If

            Dim sIdTrasmittente As String = g.ParamFat("PaeseTrasmittente") & g.ParamFat("CodTrasmittente")

            Dim sdiWebs As New FatSdi.FatSdiWeb
            ImpostaWs(sdiWebs, g.ParamFat("UrlSync"))

            Dim NotificheDecTerRx As New FatSdi.NotificaDecTerRxOutV10_Type()

            Try
                NotificheDecTerRx = sdiWebs.GetNotificheDecTerRxV10(sIdTrasmittente, m_Azienda.PartitaIva)

            Catch ex As Exception
                NotificheDecTerRx.MsgErrore = ex.Message
            End Try

            If Not String.IsNullOrEmpty(NotificheDecTerRx.MsgErrore) Then
                g.WriteLog("R", 0, eFatSdiCodErrore.Trasmissione, "Errore nella ricezione delle notifiche decorrenza termini delle fatture ricevute - Errore: " & NotificheDecTerRx.MsgErrore)
                Return
            End If

            If NotificheDecTerRx.NotificheDecTerRx Is Nothing Then
                Return
            End If

            If NotificheDecTerRx.NotificheDecTerRx.Length = 0 Then
                Return
            End If

            ' The decorrenza-termini flow matches the outcome flow. It adds two steps for each
            ' notification: the attached file is saved into the invoice's folder, and a row is
            ' inserted through a stored procedure.
            Dim sFilePath As String = ""

            'riporto le notifiche decorrenza termini
            dicRx = Nothing
            Dim ritorno() As FatSdi.CommitNotificaDecTerRxV10_Type = Nothing
            Dim indiceRitorno As Int16 = -1

            For i As Int16 = 0 To NotificheDecTerRx.NotificheDecTerRx.Length - 1
                dicRx = g.ReadRx(0, NotificheDecTerRx.NotificheDecTerRx(i).FatturaId)

                If dicRx.Count = 0 Then
                    'la fattura non esiste
                Else

                    ' The folder comes from the invoice's DFat value. The file name comes from the
                    ' service.
                    Dim sFolder As String = g.GetPathTxRx(False, CInt(dicRx("DFat")))
                    sFilePath = System.IO.Path.Combine(sFolder, NotificheDecTerRx.NotificheDecTerRx(i).NomeFile)

                    ' A name that resolves outside the folder, such as "..\x.xml", skips the item
                    ' entirely: no file, no row and no commit entry.
                    If Not IsPathInFolder(sFolder, sFilePath) Then
                        Continue For
                    End If

                    ' When StreamFile is Nothing, no file is written, but the row is still
                    ' inserted and the item is still committed. Otherwise any existing file of
                    ' that name is replaced.
                    If Not NotificheDecTerRx.NotificheDecTerRx(i).StreamFile Is Nothing Then
                        If File.Exists(sFilePath) Then
                            File.Delete(sFilePath)
                        End If

                        File.WriteAllBytes(sFilePath, NotificheDecTerRx.NotificheDecTerRx(i).StreamFile)
                    End If

                    ' A new connection is opened and closed for each notification. The row is
                    ' inserted before the id is added to the commit list.
                    Using cnAzienda As SqlConnection = New SqlConnection(m_Azienda.ConnectionStringAzienda)
                        cnAzienda.Open()
                        Using cmdAzienda As SqlCommand = New SqlCommand("sp_FattureRxNdt_Ins", cnAzienda)
                            cmdAzienda.CommandType = CommandType.StoredProcedure
                            cmdAzienda.CommandTimeout = m_Azienda.CommandTimeout

                            With cmdAzienda
                                .Parameters.Add("FatturaId", SqlDbType.Int)
                                .Parameters("FatturaId").Direction = ParameterDirection.Input
                                .Parameters("FatturaId").Value = dicRx("FatturaId")

                                ' Input values longer than the declared sizes, 12 and 50, are
                                ' truncated by SqlClient.
                                .Parameters.Add("IdentificativoSdI", SqlDbType.VarChar, 12)
                                .Parameters("IdentificativoSdI").Direction = ParameterDirection.Input
                                .Parameters("IdentificativoSdI").Value = NotificheDecTerRx.NotificheDecTerRx(i).IdentificativoSdI

                                .Parameters.Add("NomeFile", SqlDbType.VarChar, 50)
                                .Parameters("NomeFile").Direction = ParameterDirection.Input
                                .Parameters("NomeFile").Value = NotificheDecTerRx.NotificheDecTerRx(i).NomeFile

                                .Parameters.Add("DRicezione", SqlDbType.Int)
                                .Parameters("DRicezione").Direction = ParameterDirection.Input
                                .Parameters("DRicezione").Value = NotificheDecTerRx.NotificheDecTerRx(i).DRicezione

                                .Parameters.Add("TRicezione", SqlDbType.Int)
                                .Parameters("TRicezione").Direction = ParameterDirection.Input
                                .Parameters("TRicezione").Value = NotificheDecTerRx.NotificheDecTerRx(i).TRicezione

                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using

                    ' Only notifications that reached this point are acknowledged in the commit.
                    Dim ritornoSingolo As New FatSdi.CommitNotificaDecTerRxV10_Type
                    ritornoSingolo.FatturaId = NotificheDecTerRx.NotificheDecTerRx(i).FatturaId

                    indiceRitorno += 1
                    ReDim Preserve ritorno(indiceRitorno)
                    ritorno(indiceRitorno) = ritornoSingolo

                End If

            Next

            'effettuo il commit
            If indiceRitorno = -1 Then
                Return
            End If

            Dim commit As New FatSdi.CommitNotificaDecTerRxOutV10_Type

            Try
                commit = sdiWebs.CommitNotificheDecTerRxV10(sIdTrasmittente, m_Azienda.PartitaIva, ritorno)
            Catch ex As Exception
                commit.MsgErrore = ex.Message
            End Try

            If Not String.IsNullOrEmpty(commit.MsgErrore) Then
                g.WriteLog("R", 0, eFatSdiCodErrore.Commit, "Errore nel commit delle notifiche decorrenza termini delle fatture ricevute - Errore: " & commit.MsgErrore)
                Return
            Else
                g.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, "Le notifiche decorrenza termini delle fatture ricevute sono state ricevute dal SdI")
            End If


        Catch ex As Exception
            WriteError("FatSdi-GetNotificheDecTerRxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)

        End Try

    End Sub

    Private Shared Function IsPathInFolder(sFolder As String, sFilePath As String) As Boolean
        ' An empty folder resolves to the current directory. The base always ends with a
        ' separator, so "C:\Rx" does not match "C:\RxOld\a.xml".
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase &= Path.DirectorySeparatorChar
        End If
        Dim sFull As String = Path.GetFullPath(sFilePath)
        ' The comparison ignores case and works on fully resolved paths. "C:\Rx\..\a.xml" becomes
        ' "C:\a.xml" and returns False. The folder path itself returns False because it lacks the
        ' trailing separator.
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Extracts the archive into sFolder, overwriting a name already there. An entry that would
    ''' land outside sFolder throws, as ZipFile.ExtractToDirectory does.
    ''' </summary>
    Private Shared Sub EstraiArchivio(sZipFile As String, sFolder As String)
        Using oZip As ZipArchive = ZipFile.OpenRead(sZipFile)
            For Each oEntry As ZipArchiveEntry In oZip.Entries
                ' FullName keeps the entry's sub-path. Combining it and resolving it exposes ".."
                ' segments before the check runs.
                Dim cDest As String = Path.GetFullPath(Path.Combine(sFolder, oEntry.FullName))
                ' The first entry that escapes the folder stops extraction. Entries extracted
                ' before it stay on disk.
                If Not IsPathInFolder(sFolder, cDest) Then Throw New IOException("Il file " & sZipFile & " contiene percorsi esterni alla cartella di importazione")
                ' The parent directories are created for each entry. For a directory entry such as
                ' "sub/", this creates "sub" itself.
                Directory.CreateDirectory(Path.GetDirectoryName(cDest))
                ' Directory entries have an empty Name and produce no file. File entries overwrite
                ' any existing file.
                If Not String.IsNullOrEmpty(oEntry.Name) Then oEntry.ExtractToFile(cDest, True)
            Next
        End Using
    End Sub

#End Region


End Class
