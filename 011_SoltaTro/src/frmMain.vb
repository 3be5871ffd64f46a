' A Windows form that collects a company code, a database name and an invoice date range, then
' passes them to GoPlusServiceFatSdi.RigeneraFatturePdfTx once the user confirms. On load it reads
' the program directory and the connection string from a shared parameters key, creating empty
' values when they are absent. It also removes any provider entries from the connection string.
' The form's own fields are stored under a separate key through GetValueReg and SetValueReg, and
' each edit is written back as it happens. The m_LoadEvent flag stops the change handlers from
' saving while Load is still filling the controls.
Imports GoMailReport.GoAziendaTableAdapters

Public Class FrmMain

    Private m_TitoloApp As String
    Private m_LoadEvent As Boolean
    Private m_DirProgrammi As String
    Private m_ConnectionString As String

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        m_DirProgrammi = ""
        m_ConnectionString = ""
        m_TitoloApp = "Rigenerazione fatture PDF"
        ' This must be True before the controls are filled below, or their change handlers would
        ' write the values just read straight back to the registry.
        m_LoadEvent = True

        ' With SetDefault True, an empty value is created only when none exists, so stored values
        ' survive.
        SetValueReg("CodAzienda", "", True)
        SetValueReg("NomeDb", "", True)

        ' Passing Nothing as the default makes a missing value detectable, and a missing value
        ' leaves m_DirProgrammi empty.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", Nothing) IsNot Nothing Then
            m_DirProgrammi = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", ""))
        Else
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", "")
        End If

        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing) IsNot Nothing Then
            ' Blank parts and parts containing PROVIDER in any case are dropped, and each kept
            ' part gets a trailing semicolon, e.g. "Provider=X;Data Source=S;;Initial Catalog=D"
            ' becomes "Data Source=S;Initial Catalog=D;".
            Dim arrConnectionString As String() = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing).ToString().Split(";"c)
            For i As Integer = 0 To UBound(arrConnectionString)
                'rimuovo dalla connessione il provider
                If arrConnectionString(i).Trim <> "" And Not arrConnectionString(i).ToUpper.Contains("PROVIDER") Then
                    m_ConnectionString &= arrConnectionString(i).Trim & ";"
                End If
            Next
        Else
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", "")
        End If

        txtCodAzienda.Text = GetValueReg("CodAzienda")
        txtNomeDb.Text = GetValueReg("NomeDb")
        ' The dates are restored from the picker Text saved by the ValueChanged handlers.
        dtpDFatIni.Text = GetValueReg("DFatIni")
        dtpDFatFin.Text = GetValueReg("DFatFin")
        ' This is cleared only after every control is set, so later user edits are saved.
        m_LoadEvent = False
    End Sub

    Private Sub btnRigenera_Click(sender As Object, e As EventArgs) Handles btnRigenera.Click

        Dim CodAzienda As String = txtCodAzienda.Text
        Dim NomeDb As String = txtNomeDb.Text
        ' Uses the picker date value: year*10000 + month*100 + day gives an
        ' integer such as 20190307, which sorts in the same order as the dates.
        Dim IntDFatIni As Integer = (dtpDFatIni.Value.Year * 10000) + (dtpDFatIni.Value.Month * 100) + dtpDFatIni.Value.Day
        Dim IntDFatFin As Integer = (dtpDFatFin.Value.Year * 10000) + (dtpDFatFin.Value.Month * 100) + dtpDFatFin.Value.Day
        Dim SOAP As GoPlusServiceFatSdi
        ' The object is built from the current form values and the values read at load, before the
        ' user confirms.
        Dim objAzienda As New GoAzienda(CodAzienda, "", "", "", "", NomeDb, m_DirProgrammi, m_ConnectionString, 0, False)

        ' DefaultButton2 makes No the default, so pressing Enter cancels.
        If MsgBox("Rigenerazione fatture PDF (" & CodAzienda & "-" & NomeDb & ") ?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, m_TitoloApp) = MsgBoxResult.No Then
            Exit Sub
        End If

        SOAP = New GoPlusServiceFatSdi(objAzienda, m_DirProgrammi, False, Nothing)

        ' This call runs directly on the UI thread, so the completion message appears only after
        ' it returns.
        SOAP.RigeneraFatturePdfTx(IntDFatIni, IntDFatFin)

        MsgBox("Rigenerazione fatture PDF terminata", MsgBoxStyle.Information, m_TitoloApp)
    End Sub

    ''' <summary>
    ''' End stops the whole application at once rather than closing the form normally.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        End
    End Sub

    Private Sub txtCodAzienda_TextChanged(sender As Object, e As EventArgs) Handles txtCodAzienda.TextChanged
        If Not m_LoadEvent Then SetValueReg("CodAzienda", txtCodAzienda.Text)
    End Sub
    Private Sub txtNomeDb_TextChanged(sender As Object, e As EventArgs) Handles txtNomeDb.TextChanged
        If Not m_LoadEvent Then SetValueReg("NomeDb", txtNomeDb.Text)
    End Sub

    Private Function GetValueReg(ValueName As String) As String
        ' The empty default makes a missing value come back as an empty string.
        Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\SoltaTro", ValueName, "").ToString
    End Function

    Private Sub SetValueReg(ValueName As String, Value As String, Optional SetDefault As Boolean = False)
        ' Without SetDefault the value is always written, and with it the value is written only
        ' when it is absent.
        If Not SetDefault Or My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\SoltaTro", ValueName, Nothing) Is Nothing Then
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\SoltaTro", ValueName, Value)
        End If
    End Sub


    Private Sub dtpDFatIni_ValueChanged(sender As Object, e As EventArgs) Handles dtpDFatIni.ValueChanged
        If Not m_LoadEvent Then SetValueReg("DFatIni", dtpDFatIni.Text)
    End Sub

    Private Sub dtpDFatFin_ValueChanged(sender As Object, e As EventArgs) Handles dtpDFatFin.ValueChanged
        If Not m_LoadEvent Then SetValueReg("DFatFin", dtpDFatFin.Text)
    End Sub
End Class
