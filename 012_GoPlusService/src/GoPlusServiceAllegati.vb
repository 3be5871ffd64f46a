Imports System.Data.SqlClient
Imports System.IO

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Imports the files waiting in the auto-import folder of attachment type TpAll: each file not
    ''' in use is handed to sp_DocAll_InsAuto, which links it to the document its name gives and
    ''' returns that DocId; a linked file moves to the Importati subfolder (its Url), a file no
    ''' document claims stays for a later pass.
    ''' </summary>
    Private Sub ImportAllegatoSync(ByRef Azienda As GoAzienda, ByVal TpAll As String, ByVal PathImport As String)
        If Not Directory.Exists(PathImport) Then Exit Sub
        Dim PathImportati As String = Path.Combine(PathImport, "Importati")
        For Each FileImport As String In Directory.GetFiles(PathImport)
            If FileInUse(FileImport) Then Continue For
            Dim FileDest As String = Path.Combine(PathImportati, Path.GetFileName(FileImport))
            Dim DocId As Integer = 0
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cm As New SqlCommand("sp_DocAll_InsAuto", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandTimeout = Azienda.CommandTimeout
                    With cm.Parameters
                        .Add("TpAll", SqlDbType.VarChar, 6).Value = TpAll
                        .Add("NomeFile", SqlDbType.VarChar, 100).Value = Path.GetFileName(FileImport)
                        .Add("Url", SqlDbType.VarChar, 300).Value = FileDest
                        .Add("DocId", SqlDbType.Int).Direction = ParameterDirection.Output
                    End With
                    cm.ExecuteNonQuery()
                    If Not IsDBNull(cm.Parameters("DocId").Value) Then DocId = cm.Parameters("DocId").Value
                End Using
            End Using
            If DocId = 0 Then
                If m_Debug Then EventLog.WriteEntry("ImportAllegatoSync (" & Azienda.NomeDb & ") - Nessun documento per " & FileImport)
                Continue For
            End If
            Directory.CreateDirectory(PathImportati)
            If File.Exists(FileDest) Then File.Delete(FileDest)
            File.Move(FileImport, FileDest)
        Next
    End Sub

    ''' <summary>
    ''' Sets the forced-import flag of attachment type TpAll (False once a forced pass begins, so
    ''' the type goes back to its interval).
    ''' </summary>
    Private Sub ImportAllegatoSyncForzaImpAutoUpdate(ByRef Azienda As GoAzienda, ByVal TpAll As String, ByVal ForzaImpAuto As Boolean)
        Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
            cn.Open()
            Using cm As New SqlCommand("UPDATE TipiAllegati SET ForzaImpAuto = @ForzaImpAuto WHERE JTab = @JTab", cn)
                cm.CommandTimeout = Azienda.CommandTimeout
                cm.Parameters.Add("@ForzaImpAuto", SqlDbType.Bit).Value = ForzaImpAuto
                cm.Parameters.Add("@JTab", SqlDbType.VarChar, 6).Value = TpAll
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
