' Confirms the document being entered on this form and then prepares the form for the next one.
' ConfermaDocumento first checks that rows exist and optionally shows a specific-document dialog.
' It can reorder rows, then runs a pre-check procedure whose message type decides whether to
' continue. It posts the document with every header value held in GM, shows any posting error,
' offers printing and resets the header through ImpostaValoriDefault. ConfermaDocumentoNormale and
' ConfermaDocumentoPantheon wrap it, locking the header buttons while it runs and choosing the
' focused control from its result. Every database call uses m_PlusCe.Connection and
' m_PlusCe.ExecuteNonQuery, keyed by the DocId field in GM and by m_HostId.
Imports System.Data.SqlClient
Imports GoMaskCE.GoMaskCE

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs the whole confirmation for the document whose id is in the GM field DocId. It returns
    ''' True whenever the user must stay on the current document: no rows, a No answer, a blocking
    ''' pre-check or a posting error. It returns False only after posting, the print choice and the
    ''' header reset have all run. Callers use the result only to pick which control gets focus.
    ''' </summary>
    Private Function ConfermaDocumento() As Boolean

        Dim RstDocSpe As SqlDataReader
        Dim DocSpe As fpDocSpe
        Dim SpeTrovato As Boolean
        Dim TpMessaggio As String
        Dim DesMessaggio As String
        Dim MsgErrore As String


        ' A DocId of 0 means no row has been saved for this document yet, so there is nothing to
        ' confirm; returning True leaves the form as it is.
        If GM.Value("DocId") = 0 Then
            m_PlusCe.MsgBoxErr("Nessuna riga inserita", "No row inserted", MsgBoxStyle.OkOnly)
            Return True
        End If


        '... visualizzo appunto il documento specifico per il documento

        If m_RstApp.VisErrDocSpe Then

            ' The procedure is used only to learn whether a specific-document row exists for this
            ' DocId and the reference row id in DocRifIdRiga. The reader is closed right after the
            ' first Read, and SpeTrovato starts False so that no row means no dialog.
            SpeTrovato = False
            Using Sql = New SqlCommand("sp_WinCeDocSpe_Key", m_PlusCe.Connection)
                With Sql
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = GM.Value("DocId")
                    .Parameters.Add("@DocSpeId", SqlDbType.Int)
                    .Parameters("@DocSpeId").Direction = ParameterDirection.Input
                    .Parameters("@DocSpeId").Value = GM.Value("DocRifIdRiga")
                    m_PlusCe.ExecuteNonQuery(Sql)
                End With
                RstDocSpe = Sql.ExecuteReader
                SpeTrovato = RstDocSpe.Read
                RstDocSpe.Close()
            End Using

            If SpeTrovato Then
                ' ShowDialog is modal, so the question below is asked only after the user closes
                ' this form; DocId and DocSpeId are set after LoadForm and before the form is
                ' shown.
                DocSpe = New fpDocSpe
                With DocSpe
                    .LoadForm(m_PlusCe)
                    .DocId = GM.Value("DocId")
                    .DocSpeId = GM.Value("DocRifIdRiga")
                    .ShowDialog()
                End With
                DocSpe = Nothing

                'verifico se ha messo qualche errore
                If m_PlusCe.MsgBoxErr("Ci sono alcuni errore nel prelievo - Proseguo comunque ?", _
                                      "There are some errors in the picking - Do I go on ?", _
                                      MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                    ' No is also the default button, so a plain confirm here abandons the
                    ' confirmation before any reordering, pre-check or posting runs.
                    Return True
                End If
            End If

        End If

        'riordino righe secondo il codice del magazzino
        If m_SelMulOrdRag Then
            ' Reordering runs only when m_SelMulOrdRag is set, and it comes before the pre-check
            ' and posting so both later procedures see the rows in their new order.
            Using Sql = New SqlCommand("sp_Doc_OrdinaRighe", m_PlusCe.Connection)
                With Sql
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = GM.Value("DocId")
                    .Parameters.Add("@TpOrdina", SqlDbType.Char, 1)
                    .Parameters("@TpOrdina").Direction = ParameterDirection.Input
                    .Parameters("@TpOrdina").Value = "2"  'ordino per magazzino
                    m_PlusCe.ExecuteNonQuery(Sql)
                End With
            End Using
        End If

        '... gestisco la pre conferma dei dati inseriti
        TpMessaggio = ""
        DesMessaggio = ""

        ' The pre-check posts nothing; it returns a message type of up to 15 characters and a text
        ' of up to 300 through output parameters, and those two values alone decide whether
        ' posting may go on.
        Using Sql = New SqlCommand("sp_WinCeDoc_PreConferma", m_PlusCe.Connection)
            With Sql
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId
                .Parameters.Add("@DocId", SqlDbType.Int)
                .Parameters("@DocId").Direction = ParameterDirection.Input
                .Parameters("@DocId").Value = GM.Value("DocId")
                .Parameters.Add("@TpMessaggio", SqlDbType.VarChar, 15)
                .Parameters("@TpMessaggio").Direction = ParameterDirection.Output
                .Parameters.Add("@DesMessaggio", SqlDbType.VarChar, 300)
                .Parameters("@DesMessaggio").Direction = ParameterDirection.Output
                m_PlusCe.ExecuteNonQuery(Sql)
                TpMessaggio = .Parameters("@TpMessaggio").Value
                DesMessaggio = .Parameters("@DesMessaggio").Value
            End With
        End Using

        ' An empty text means no objection, whatever the type. With text present, S asks with Yes
        ' as default, N asks with No as default, and B shows the text and stops. Any other type
        ' falls through and posting proceeds without a prompt.
        If Not String.IsNullOrEmpty(DesMessaggio) Then
            Select Case TpMessaggio
                Case "S"
                    'chiedo se continuare ?
                    If (m_PlusCe.MsgBoxErr(DesMessaggio & " - Proseguo ?", _
                                           DesMessaggio & " - Do I go on ?", _
                                           MsgBoxStyle.YesNo) = MsgBoxResult.No) Then
                        Return True
                    End If
                Case "N"
                    'chiedo se continuare ?
                    If (m_PlusCe.MsgBoxErr(DesMessaggio & " - Procedo ?", _
                                           DesMessaggio & " - Do I go on ?", _
                                           MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                        Return True
                    End If
                Case "B"
                    m_PlusCe.MsgBoxErr(DesMessaggio, DesMessaggio, MsgBoxStyle.Information)
                    Return True
            End Select
        End If

        '... eseguo il documento
        MsgErrore = ""


        ' Posting sends every header value held in GM together with m_HostId and m_AppId.
        ' CommandTimeout 0 removes the time limit on this call, so a long posting is not cut off.
        ' Parameter sizes bound what the procedure receives; for example, OraPartenza is
        ' VarChar(5), which fits the H:mm text written by ImpostaValoriDefault.
        Using CommandSql = New SqlCommand("sp_WinCeDoc_Conferma", m_PlusCe.Connection)
            With CommandSql
                .CommandType = CommandType.StoredProcedure
                .CommandTimeout = 0
                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId
                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId
                .Parameters.Add("@DocId", SqlDbType.Int)
                .Parameters("@DocId").Direction = ParameterDirection.Input
                .Parameters("@DocId").Value = GM.Value("DocId")
                .Parameters.Add("@DocRifId", SqlDbType.Int)
                .Parameters("@DocRifId").Direction = ParameterDirection.Input
                .Parameters("@DocRifId").Value = GM.Value("DocRifId")
                .Parameters.Add("@CommessaId", SqlDbType.Int)
                .Parameters("@CommessaId").Direction = ParameterDirection.Input
                .Parameters("@CommessaId").Value = GM.Value("CommessaId")
                .Parameters.Add("@JDepPri", SqlDbType.VarChar, 4)
                .Parameters("@JDepPri").Direction = ParameterDirection.Input
                .Parameters("@JDepPri").Value = GM.Value("JDepPri")
                .Parameters.Add("@JDepSec", SqlDbType.VarChar, 4)
                .Parameters("@JDepSec").Direction = ParameterDirection.Input
                .Parameters("@JDepSec").Value = GM.Value("JDepSec")
                .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                .Parameters("@TpConto").Value = GM.Value("TpConto")
                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                ' JConto and JContoDest go through m_PlusCe.Int32Parse before being sent as Int;
                ' the other integer fields are passed as GM returns them.
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JConto"))
                .Parameters.Add("@TpContoDest", SqlDbType.Char, 1)
                .Parameters("@TpContoDest").Direction = ParameterDirection.Input
                .Parameters("@TpContoDest").Value = GM.Value("TpContoDest")
                .Parameters.Add("@JContoDest", SqlDbType.Int)
                .Parameters("@JContoDest").Direction = ParameterDirection.Input
                .Parameters("@JContoDest").Value = m_PlusCe.Int32Parse(GM.Value("JContoDest"))
                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Input
                .Parameters("@JRecapito").Value = GM.Value("JRecapito")
                .Parameters.Add("@RagSocRec", SqlDbType.VarChar, 50)
                .Parameters("@RagSocRec").Direction = ParameterDirection.Input
                .Parameters("@RagSocRec").Value = GM.Value("RagSocRec")
                .Parameters.Add("@IndirizzoRec", SqlDbType.VarChar, 50)
                .Parameters("@IndirizzoRec").Direction = ParameterDirection.Input
                .Parameters("@IndirizzoRec").Value = GM.Value("IndirizzoRec")
                .Parameters.Add("@CapRec", SqlDbType.VarChar, 10)
                .Parameters("@CapRec").Direction = ParameterDirection.Input
                .Parameters("@CapRec").Value = GM.Value("CapRec")
                .Parameters.Add("@CittaRec", SqlDbType.VarChar, 50)
                .Parameters("@CittaRec").Direction = ParameterDirection.Input
                .Parameters("@CittaRec").Value = GM.Value("CittaRec")
                .Parameters.Add("@ProvinciaRec", SqlDbType.VarChar, 2)
                .Parameters("@ProvinciaRec").Direction = ParameterDirection.Input
                .Parameters("@ProvinciaRec").Value = GM.Value("ProvinciaRec")
                .Parameters.Add("@JListino", SqlDbType.VarChar, 4)
                .Parameters("@JListino").Direction = ParameterDirection.Input
                .Parameters("@JListino").Value = GM.Value("JListino")
                .Parameters.Add("@JAgente", SqlDbType.Int)
                .Parameters("@JAgente").Direction = ParameterDirection.Input
                .Parameters("@JAgente").Value = GM.Value("JAgente")
                .Parameters.Add("@JIva", SqlDbType.VarChar, 4)
                .Parameters("@JIva").Direction = ParameterDirection.Input
                .Parameters("@JIva").Value = GM.Value("JIva")
                .Parameters.Add("@JCompilatore", SqlDbType.VarChar, 4)
                .Parameters("@JCompilatore").Direction = ParameterDirection.Input
                .Parameters("@JCompilatore").Value = GM.Value("JCompilatore")
                .Parameters.Add("@JPreparatore", SqlDbType.VarChar, 4)
                .Parameters("@JPreparatore").Direction = ParameterDirection.Input
                .Parameters("@JPreparatore").Value = GM.Value("JPreparatore")
                .Parameters.Add("@JPagamento", SqlDbType.VarChar, 6)
                .Parameters("@JPagamento").Direction = ParameterDirection.Input
                .Parameters("@JPagamento").Value = GM.Value("JPagamento")
                .Parameters.Add("@JBanca", SqlDbType.Int)
                .Parameters("@JBanca").Direction = ParameterDirection.Input
                .Parameters("@JBanca").Value = GM.Value("JBanca")
                .Parameters.Add("@JVettore", SqlDbType.Int)
                .Parameters("@JVettore").Direction = ParameterDirection.Input
                .Parameters("@JVettore").Value = GM.Value("JVettore")
                .Parameters.Add("@JSpedizione", SqlDbType.VarChar, 3)
                .Parameters("@JSpedizione").Direction = ParameterDirection.Input
                .Parameters("@JSpedizione").Value = GM.Value("JSpedizione")
                .Parameters.Add("@JPorto", SqlDbType.VarChar, 3)
                .Parameters("@JPorto").Direction = ParameterDirection.Input
                .Parameters("@JPorto").Value = GM.Value("JPorto")
                .Parameters.Add("@JImballo", SqlDbType.VarChar, 3)
                .Parameters("@JImballo").Direction = ParameterDirection.Input
                .Parameters("@JImballo").Value = GM.Value("JImballo")
                .Parameters.Add("@Colli", SqlDbType.Int)
                .Parameters("@Colli").Direction = ParameterDirection.Input
                .Parameters("@Colli").Value = GM.Value("Colli")
                ' Both weights are sent as decimal(18,5), that is up to 13 digits before the point
                ' and 5 after it.
                .Parameters.Add("@PesoLordo", SqlDbType.Decimal)
                .Parameters("@PesoLordo").Direction = ParameterDirection.Input
                .Parameters("@PesoLordo").Precision = 18
                .Parameters("@PesoLordo").Scale = 5
                .Parameters("@PesoLordo").Value = GM.Value("PesoLordo")
                .Parameters.Add("@PesoNetto", SqlDbType.Decimal)
                .Parameters("@PesoNetto").Direction = ParameterDirection.Input
                .Parameters("@PesoNetto").Precision = 18
                .Parameters("@PesoNetto").Scale = 5
                .Parameters("@PesoNetto").Value = GM.Value("PesoNetto")
                .Parameters.Add("@DPartenza", SqlDbType.Int)
                .Parameters("@DPartenza").Direction = ParameterDirection.Input
                .Parameters("@DPartenza").Value = GM.Value("DPartenza")
                .Parameters.Add("@OraPartenza", SqlDbType.VarChar, 5)
                .Parameters("@OraPartenza").Direction = ParameterDirection.Input
                .Parameters("@OraPartenza").Value = GM.Value("OraPartenza")
                .Parameters.Add("@Note", SqlDbType.VarChar, 50)
                .Parameters("@Note").Direction = ParameterDirection.Input
                .Parameters("@Note").Value = GM.Value("Note")
                .Parameters.Add("@MsgErrore", SqlDbType.VarChar, 1000)
                .Parameters("@MsgErrore").Direction = ParameterDirection.Output
                m_PlusCe.ExecuteNonQuery(CommandSql)
                ' ToString on a DBNull output gives an empty string, so a procedure that leaves
                ' @MsgErrore unset counts as success. Trim makes a text of only spaces count as
                ' success too.
                MsgErrore = .Parameters("@MsgErrore").Value.ToString.Trim
            End With
        End Using

        ' The error is shown and the method returns True, so the user stays on the unposted
        ' document without printing or a header reset.
        If Not String.IsNullOrEmpty(MsgErrore) Then
            MsgBox(MsgErrore, MsgBoxStyle.Critical, m_PlusCe.TitleApp)
            Return True
        End If

        '... gestisco l'eventuale stampa
        Select Case m_RstApp.TpStampa
            Case "S"c
                If m_PlusCe.MsgBoxStd("Stampa documento ?", "Print document ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    m_PlusCe.StampaDocumento(m_AppId, "D", GM.Value("DocId"))
                End If
            Case "N"c
                If m_PlusCe.MsgBoxStd("Stampa documento ?", "Print document ?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                    m_PlusCe.StampaDocumento(m_AppId, "D", GM.Value("DocId"))
                End If
            Case "I"c
                m_PlusCe.StampaDocumento(m_AppId, "D", GM.Value("DocId"))
        End Select

        ' The reset runs only after a successful posting and after printing, because
        ' StampaDocumento above still needs the DocId that the reset sets back to 0.
        ImpostaValoriDefault()
        Return False

    End Function

    ''' <summary>
    ''' Both header buttons are disabled so the command cannot be started again while the
    ''' confirmation runs, then re-enabled on either outcome. True puts focus on Ca, staying on the
    ''' unposted document. False puts it on DDoc, the date field of the freshly reset header.
    ''' </summary>
    Private Sub ConfermaDocumentoNormale()

        GM.Enabled("CmdTesOk") = False
        GM.Enabled("CmdTesCancel") = False

        If (ConfermaDocumento()) Then
            GM.Enabled("CmdTesOk") = True
            GM.Enabled("CmdTesCancel") = True
            GM.Focus("Ca")
        Else
            GM.Enabled("CmdTesOk") = True
            GM.Enabled("CmdTesCancel") = True
            GM.Focus("DDoc")
        End If

    End Sub

    ''' <summary>
    ''' Same flow and focus rules as ConfermaDocumentoNormale, with a wait message form kept on
    ''' screen for the whole confirmation.
    ''' </summary>
    Private Sub ConfermaDocumentoPantheon()

        Dim MsgForm As fpMsgFrm

        GM.Enabled("CmdTesOk") = False
        GM.Enabled("CmdTesCancel") = False
     
        ' The wait form is shown modeless at 30,30, 30 pixels shorter and 60 narrower than this
        ' form. Refresh paints it at once, because ConfermaDocumento then runs on the same thread
        ' and would hold back its drawing. It is closed in both branches before the buttons come
        ' back.
        MsgForm = New fpMsgFrm

        With MsgForm
            .Location = New Drawing.Point(30, 30)
            .Height = Me.Height - 30
            .Width = Me.Width - 60
            .MsgForm = "I'm writing data to Pantheon software" & vbCrLf & "PLEASE WAIT"
            .Show()
            .Refresh()
        End With

        If (ConfermaDocumento()) Then
            MsgForm.Close()
            GM.Enabled("CmdTesOk") = True
            GM.Enabled("CmdTesCancel") = True
            GM.Focus("Ca")
        Else
            MsgForm.Close()
            GM.Enabled("CmdTesOk") = True
            GM.Enabled("CmdTesCancel") = True
            GM.Focus("DDoc")
        End If


    End Sub

    '=========================================================================
    ' setta i valori di default messi nella testata
    '=========================================================================
    Private Sub ImpostaValoriDefault()

        ' The mask goes back to insert state and the caption is set to the menu description before
        ' the controls are reset, so the next document starts as a new insert.
        GM.ProcState = GoMaskCE.GoMaskCE.eProcState.Insert

        Text = m_RstApp.DesMenu

        ' Data kept for m_HostId is deleted before ControlsReset clears the fields.
        CancellaResiduo()

        GM.ControlsReset()

        With GM
            ' Now.Year * 10000 + 101 gives an integer in yyyymmdd form for the first of January of
            ' the current year. DocId 0 marks that no document exists yet, the case
            ' ConfermaDocumento checks first.
            .Value("DRicerca") = Now.Year * 10000 + 101
            .Value("DocId") = 0
            .Value("Anno") = Now.Year
            .Value("TpDoc", False) = m_RstApp.TpDoc
            .Value("JSeqDoc", False) = m_RstApp.JSeqDoc
            .Value("DDoc", False) = m_PlusCe.DateNow
            .Value("AnnoRif", False) = Now.Year
            .Value("TpDocRif", False) = m_RstApp.TpDocRif
            .Value("JSeqDocRif", False) = m_RstApp.JSeqDocRif
            .Value("AnnoCommessa", False) = Now.Year
            .Value("JSeqCommessa", False) = m_RstApp.JSeqCommessa
            .Value("JValuta", False) = m_PlusCe.JValuta
            .Value("AnnoRifRiga") = Now.Year
            .Value("JSeqDocRifRiga") = m_RstApp.JSeqDocRif
        End With
        
        ' Optional fields are filled only when the application record asks for them through the
        ' flags PrDDdt, PrJCompilatore and PrJPreparatore, a non-zero JAgente or non-blank codes;
        ' otherwise they keep what ControlsReset left.
        If m_RstApp.PrDDdt Then GM.Value("DDdt") = m_PlusCe.DateNow
        If m_RstApp.JAgente <> 0 Then GM.Value("JAgente") = m_RstApp.JAgente
        If m_RstApp.PrJCompilatore Then GM.Value("JCompilatore") = m_PlusCe.JUtilizzatore
        If m_RstApp.PrJPreparatore Then GM.Value("JPreparatore") = m_PlusCe.JUtilizzatore
        If Not m_RstApp.JSpedizione = "" Then GM.Value("JSpedizione") = m_RstApp.JSpedizione
        If Not m_RstApp.JPorto = "" Then GM.Value("JPorto") = m_RstApp.JPorto
        If Not m_RstApp.JImballo = "" Then GM.Value("JImballo") = m_RstApp.JImballo

        '... solo per ddt e fatture allego l'ora partenza e la data di partenza
        If m_PlusCe.DataOraDocAcc And _
           (m_RstApp.TpDoc = "DDT" Or m_RstApp.TpDoc = "FTA") _
        Then
            ' Departure date and time are set only when DataOraDocAcc is on and the type is DDT or
            ' FTA. H:mm gives a 24-hour time with no leading zero on the hour, so a quarter past
            ' nine becomes 9:15 and the text never exceeds five characters.
            GM.Value("DPartenza") = m_PlusCe.DateNow
            GM.Value("OraPartenza") = Format(DateTime.Now, "H:mm")
        End If

        'leggo la prima sequenza del tipo documento così mi prendo le variabili, 
        If m_PlusCe.GetDataSequenze(m_RstApp.TpDoc, m_RstApp.JSeqDoc, m_RstSeq) Then Exit Sub

        ' From here on, each lookup that returns True ends the reset early, skipping the remaining
        ' lookups, the grid refresh and the SearchTableControls calls; the sequence read just
        ' above does the same. JCauMaga is written before GetCauMaga runs.
        GM.Value("JCauMaga") = m_RstApp.JCauMaga
        If GetCauMaga() Then Exit Sub

        ' Account lookups run only when the type is not N and a code is present, so type N or a
        ' blank code leaves the account unresolved without any message.
        If (GM.Value("TpConto") <> "N") And Not (GM.Value("JConto").ToString.Trim = "") Then
            If GetConto(False, True) Then Exit Sub
        End If

        If (GM.Value("TpContoDest") <> "N") And Not (GM.Value("JContoDest").ToString.Trim = "") Then
            If GetContoDest() Then Exit Sub
        End If

        ' A JRecapito of 0 in the application record skips both the assignment and the lookup.
        If m_RstApp.JRecapito <> 0 Then
            GM.Value("JRecapito") = m_RstApp.JRecapito
            If GetRecapito() Then Exit Sub
        End If

        If Not m_RstApp.JIva = "" Then GM.Value("JIva") = m_RstApp.JIva
        ' The rows grid is refreshed on DocId, now 0, only when it is enabled; the three
        ' SearchTableControls calls then run on Tes, Rig and Tra in that order.
        If IsGrdRigheEnabled() Then GM.GridRefresh("DocId")
        GM.SearchTableControls("Tes")
        GM.SearchTableControls("Rig")
        GM.SearchTableControls("Tra")

    End Sub

    ''' <summary>
    ''' Deletes, through sp_WinCeDocRes_Del, the data stored under m_HostId, the same key the
    ''' pre-check and posting procedures receive. ImpostaValoriDefault calls it on every header
    ''' reset.
    ''' </summary>
    Private Sub CancellaResiduo()

        Using sqlCmd = New SqlCommand("sp_WinCeDocRes_Del", m_PlusCe.Connection)
            With sqlCmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId
                m_PlusCe.ExecuteNonQuery(sqlCmd)
            End With
        End Using

    End Sub

End Class
