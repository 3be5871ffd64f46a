' Imports fixed-width EDI order files into customer order documents for one company database and
' mails a report for each order. The single method reads the input folder and mail settings from a
' key procedure. It splits each file in that folder into orders at BGM lines, parses the header
' segments by column position, and resolves the customer and delivery point through a lookup
' procedure. Resolved orders are written as a header, then one row per LIN line, then confirmed
' and reported with a price check; unresolved orders produce an error mail instead. Each file is
' finally moved to a Processed or Discarded subfolder, depending on whether any of its orders
' failed.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Math
Imports GoMailReport
Imports DocumentsSpool
Imports GoPlusDogane.GoPlusService_SOAP_Web_Service
Imports GoPlusDogane.Functions
Imports GoPlusDogane.KeyFunctions
Imports GoPlusDogane.MessageFunctions
Imports GoPlusDogane.DocFileReturnFunctions

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Every connection opened here uses the company's ConnectionStringAzienda and CommandTimeout.
    ''' The call does nothing when no folder path is configured. It reads no file at all while any
    ''' file in the folder has .PARTIAL in its name. Any exception ends the call and is written to
    ''' the event log; the current file and all later files stay in the input folder.
    ''' </summary>
    Private Sub WebEdiOrdiniClienti(ByRef Azienda As GoAzienda)
        ' Prefix of every event log entry written here, followed by the company database name.
        Const C_ON_START_NAME As String = "WebEdiOrdiniClienti"
        Dim myLine As String
        Dim myEdiStatus As Integer
        Try
            ' Start and OK entries are written only in debug mode; the error entry in the Catch is
            ' always written.
            If m_Debug Then
                EventLog.WriteEntry(C_ON_START_NAME & " (" & Azienda.NomeDb & ") - Start")
            End If

            Dim myDate As Integer
            ' Computed once, so every order document created in this call gets the same document
            ' date, even if the run crosses midnight.
            myDate = DateToGoData(Now)

            ' -----------------------------------------------------------
            ' Init key Edi da StarAlfa x Doc OCL
            ' -----------------------------------------------------------
            Dim myPathFilesOcl, myMailTo, myMailObj As String
            ' These stay empty when the key procedure returns no row, and an empty path ends the
            ' call below.
            myPathFilesOcl = ""
            myMailTo = ""
            myMailObj = ""
            myLine = ""

            Using SqlConnectionStarAlfa As New SqlConnection(Azienda.ConnectionStringAzienda)
                SqlConnectionStarAlfa.Open()

                ' Only the first row returned by sp_ParamEdi_Key is read. Its OCL columns give the
                ' input folder, the mail recipients and the mail subject, which are used for both
                ' success and error mails.
                Using SqlCommandKey As New SqlCommand("sp_ParamEdi_Key", SqlConnectionStarAlfa)
                    Dim SqlReaderKey As SqlDataReader
                    SqlCommandKey.CommandType = System.Data.CommandType.StoredProcedure
                    SqlCommandKey.CommandTimeout = Azienda.CommandTimeout

                    SqlReaderKey = SqlCommandKey.ExecuteReader
                    If SqlReaderKey.Read Then
                        myPathFilesOcl = SqlReaderKey("PathFilesOcl").ToString.Trim
                        myMailTo = SqlReaderKey("MailToOcl").ToString.Trim
                        myMailObj = SqlReaderKey("MailObjOcl").ToString.Trim
                    End If
                    SqlReaderKey.Close()
                End Using
            End Using

            ' A company with no configured folder skips EDI order import entirely.
            If myPathFilesOcl = "" Then
                Exit Sub
            End If

            Dim myPathProcessed, myPathDiscarded As String
            ' Both subfolders live inside the input folder and are created up front, so the final
            ' copy into them never hits a missing directory. GetFiles lists only files, so the
            ' subfolders are never read as input.
            myPathProcessed = Path.Combine(myPathFilesOcl, "Processed")
            myPathDiscarded = Path.Combine(myPathFilesOcl, "Discarded")

            If Not Directory.Exists(myPathProcessed) Then
                Directory.CreateDirectory(myPathProcessed)
            End If

            If Not Directory.Exists(myPathDiscarded) Then
                Directory.CreateDirectory(myPathDiscarded)
            End If

            Dim dirPath As DirectoryInfo = New DirectoryInfo(myPathFilesOcl)

            ' First full scan. A single file whose name contains .PARTIAL, in any letter case,
            ' stops the whole call before any file is read, so no file is imported while it is
            ' present.
            For Each f In dirPath.GetFiles("*.*")
                If f.Name.ToUpper.Contains(".PARTIAL") Then
                    Exit Sub
                End If
            Next

            ' The second GetFiles call lists the folder again, so it includes any file that
            ' arrived after the .PARTIAL check.
            For Each f In dirPath.GetFiles("*.*")

                ' CompareMethod.Text compares without regard to case, so Thumbs.db is skipped
                ' whatever its letter case.
                If StrComp(f.Name, "THUMBS.DB", CompareMethod.Text) <> 0 Then

                    Dim myFileName As String
                    Dim myFileProcessed As String
                    Dim myFileDiscarded As String

                    ' The source path and both destinations share the file name, so the final move
                    ' replaces any earlier file of that name in the destination.
                    myFileName = Path.Combine(myPathFilesOcl, f.Name)
                    myFileProcessed = Path.Combine(myPathProcessed, f.Name)
                    myFileDiscarded = Path.Combine(myPathDiscarded, f.Name)

                    ' A VB Collection is 1-based: index 1 is the first line, and Remove(1) shifts
                    ' the remaining lines down by one.
                    Dim myFileLines As New Collection
                    Dim myFileLine As String

                    ' ------------------------------------------------------------------------------------------------------------------------------
                    ' Build header / detail collection
                    ' ------------------------------------------------------------------------------------------------------------------------------
                    myFileLines.Clear()

                    ' The whole file is loaded and the reader closed before parsing, so the file
                    ' can be copied and deleted at the end without an open handle.
                    Dim SrIn As New StreamReader(myFileName)
                    While Not SrIn.EndOfStream
                        myFileLines.Add(SrIn.ReadLine)
                    End While
                    SrIn.Close()

                    ' Files with fewer than three lines are neither imported nor moved, so they
                    ' stay in the folder and are read again on every later call.
                    If myFileLines.Count >= 3 Then

                        Dim myFileHasError As Boolean
                        myFileHasError = False

                        ' Each outer pass cuts one order off the front of the line list. The first
                        ' line is always taken because the new order is still empty, so every pass
                        ' shrinks the list and the loop ends once all lines are consumed.
                        While myFileLines.Count
                            ' A fresh collection on every pass, so lines of one order never carry
                            ' into the next.
                            Dim myOrdLines As New Collection

                            While myFileLines.Count
                                myFileLine = myFileLines(1)

                                ' A BGM line starts a new order only once the current order has
                                ' lines. Lines before the first BGM therefore belong to the first
                                ' order. A line shorter than three characters never starts an
                                ' order.
                                If myOrdLines.Count > 0 And Strings.Left(myFileLine, 3) = "BGM" Then
                                    ' Salvo la nuova testa riga
                                    Exit While
                                End If

                                ' Moving each line from the file list to the order list leaves the
                                ' BGM line that stopped the inner loop at index 1, where it starts
                                ' the next order.
                                myOrdLines.Add(myFileLines(1))
                                myFileLines.Remove(1)
                            End While

                            ' ------------------------------------------------------------------------------------------------------------------------------
                            ' Normalize header
                            ' ------------------------------------------------------------------------------------------------------------------------------
                            Dim myHdIdMittente1 As String = ""
                            Dim myHdIdMittente2 As String = ""
                            ' After the header insert this holds the DocId of the new order, which
                            ' the row inserts, the confirmation and both queries use.
                            Dim myHdJEdiStatus As Integer = 0
                            ' The account type is fixed to C for both the customer lookup and the
                            ' header insert.
                            Dim myHdJTpConto As String = "C"
                            ' Still zero after the lookup means no customer was found for this
                            ' sender and delivery point.
                            Dim myHdJContoMitt As Integer = 0
                            Dim myHdJRecapitoDest As Integer = 0
                            Dim myHdRifOrd As String = ""
                            Dim myHdDocDate As Integer = 0
                            Dim myHdCodPuntoVendita As String = ""
                            Dim myHdQCodCons As String = ""
                            Dim myHdIdClienteMitt As String = ""
                            Dim myHdIdPuntoVenditaMitt As String = ""
                            Dim myHdDesPuntoVenditaMitt As String = ""
                            Dim myHdAddressNAD As String = ""
                            Dim myHdCapNAD As String = ""
                            Dim myHdCittaNAD As String = ""
                            Dim myHdDeliveryDate As Integer = 0
                            Dim myHdNote As String = ""

                            ' Header fields are taken from every line of the order, and when a
                            ' segment repeats, the last one wins. LIN, FTL and unknown tags are
                            ' ignored in this pass.
                            For RowId = 1 To myOrdLines.Count
                                myFileLine = myOrdLines(RowId)
                                Select Case Strings.Left(myFileLine, 3)
                                    Case "BGM"  ' Mittente
                                        ' Columns are zero-based: sender id at 3 for 35
                                        ' characters, sender qualifier at 38 for 4, customer order
                                        ' reference at 115 for 35, and an 8-digit date at 150. A
                                        ' BGM line shorter than 158 characters, or a non-numeric
                                        ' date, throws and ends the call.
                                        myHdIdMittente1 = myFileLine.Substring(3, 35).Trim
                                        myHdIdMittente2 = myFileLine.Substring(38, 4).Trim
                                        myHdRifOrd = myFileLine.Substring(115, 35).Trim
                                        myHdDocDate = Convert.ToInt32(myFileLine.Substring(150, 8))

                                    Case "NAB"  ' Dati Mittente
                                        ' Each NAB field is read only when the line reaches that
                                        ' field's end, so a short NAB line leaves the later fields
                                        ' empty instead of throwing. These values appear only in
                                        ' the error mail.
                                        If myFileLine.Length >= 93 Then myHdIdClienteMitt = myFileLine.Substring(23, 70).Trim
                                        If myFileLine.Length >= 163 Then myHdIdPuntoVenditaMitt = myFileLine.Substring(93, 70).Trim
                                        If myFileLine.Length >= 198 Then myHdDesPuntoVenditaMitt = myFileLine.Substring(163, 35).Trim

                                    Case "NAD"  ' Dati Destinatario (PV)
                                        ' Code and qualifier are read without a length check, so a
                                        ' NAD line needs at least 23 characters. They feed the
                                        ' customer lookup, while the guarded address, postcode and
                                        ' city appear only in the success mail.
                                        myHdCodPuntoVendita = myFileLine.Substring(3, 17).Trim
                                        myHdQCodCons = myFileLine.Substring(20, 3).Trim
                                        If myFileLine.Length >= 93 Then myHdAddressNAD = myFileLine.Substring(23, 70).Trim
                                        If myFileLine.Length >= 163 Then myHdCapNAD = myFileLine.Substring(93, 70).Trim
                                        If myFileLine.Length >= 198 Then myHdCittaNAD = myFileLine.Substring(163, 35).Trim

                                    Case "DTM"  ' Data consegna
                                        ' The delivery date is eight digits from column 3 and is
                                        ' passed as DConsegna. It stays zero when the order has no
                                        ' DTM line.
                                        myHdDeliveryDate = Convert.ToInt32(myFileLine.Substring(3, 8))

                                    Case "FTX"  ' Note
                                        ' The note text starts at column 6, so the three
                                        ' characters after the tag are dropped; an FTX line
                                        ' shorter than 6 characters throws.
                                        myHdNote = myFileLine.Substring(6, myFileLine.Length - 6).Trim

                                End Select
                            Next

                            ' ---------------------------------------------------------------------------------
                            ' Get cliente
                            ' ---------------------------------------------------------------------------------
                            Using SqlConnectionCliFor As New SqlConnection(Azienda.ConnectionStringAzienda)
                                SqlConnectionCliFor.Open()

                                ' sp_CliFor_GetWebEdi maps the sender id pair, plus the delivery
                                ' point code with its qualifier, to a customer account and a
                                ' delivery address. Both come back through the output parameters
                                ' JConto and JRecapito.
                                Using SqlCommand_sp_CliFor_GetWebEdi As New SqlCommand("sp_CliFor_GetWebEdi", SqlConnectionCliFor)
                                    SqlCommand_sp_CliFor_GetWebEdi.CommandType = CommandType.StoredProcedure
                                    SqlCommand_sp_CliFor_GetWebEdi.CommandTimeout = Azienda.CommandTimeout

                                    With SqlCommand_sp_CliFor_GetWebEdi
                                        .Parameters.Add("TpConto", SqlDbType.Char, 1)
                                        .Parameters("TpConto").Direction = ParameterDirection.Input
                                        .Parameters("TpConto").Value = myHdJTpConto
                                        .Parameters.Add("BgmMitt1", SqlDbType.VarChar, 35)
                                        .Parameters("BgmMitt1").Direction = ParameterDirection.Input
                                        .Parameters("BgmMitt1").Value = myHdIdMittente1
                                        .Parameters.Add("BgmMitt2", SqlDbType.VarChar, 4)
                                        .Parameters("BgmMitt2").Direction = ParameterDirection.Input
                                        .Parameters("BgmMitt2").Value = myHdIdMittente2
                                        .Parameters.Add("CodCons", SqlDbType.VarChar, 17)
                                        .Parameters("CodCons").Direction = ParameterDirection.Input
                                        .Parameters("CodCons").Value = myHdCodPuntoVendita
                                        .Parameters.Add("QCodCons", SqlDbType.VarChar, 3)
                                        .Parameters("QCodCons").Direction = ParameterDirection.Input
                                        .Parameters("QCodCons").Value = myHdQCodCons
                                        .Parameters.Add("JConto", SqlDbType.Int)
                                        .Parameters("JConto").Direction = ParameterDirection.Output
                                        .Parameters.Add("JRecapito", SqlDbType.Int)
                                        .Parameters("JRecapito").Direction = ParameterDirection.Output
                                        .ExecuteNonQuery()
                                        ' Output values are available only after ExecuteNonQuery,
                                        ' so they are read here and then used as the account and
                                        ' address of the order header.
                                        myHdJContoMitt = .Parameters("JConto").Value
                                        myHdJRecapitoDest = .Parameters("JRecapito").Value
                                    End With
                                End Using
                            End Using

                            ' A failed lookup marks the whole file for Discarded but skips only
                            ' this order. Later orders in the same file are still imported, and
                            ' orders already imported stay in the database.
                            If myHdJContoMitt = 0 Then
                                myFileHasError = True
                                ' The error mail carries only the message rows; its report section
                                ' is opened and closed without any columns or query.
                                Dim mySendMail As New GoMailReport.GoMailReport
                                With mySendMail
                                    .Title = myMailObj

                                    .MessageHtmlStart("ORDINE CLIENTE NON PROCESSATO")
                                    .MessageHtmlRow("File", myFileName)
                                    .MessageHtmlRow("Id Mittente", myHdIdMittente1 & " - " & myHdIdMittente2)
                                    .MessageHtmlRow("Mittente", myHdIdClienteMitt & " - " & myHdIdPuntoVenditaMitt & " - " & myHdDesPuntoVenditaMitt)
                                    .MessageHtmlRow("Cod.punto vendita", myHdCodPuntoVendita & " - " & myHdQCodCons)
                                    .MessageHtmlRow("N.ordine", myHdRifOrd)
                                    .MessageHtmlEnd()

                                    .ReportHtmlStart()

                                    .ReportHtmlEnd()

                                End With

                                ' Goes to the same recipients and uses the same subject as the
                                ' success mails.
                                MailSend(Azienda, "", "", myMailTo, "", "", myMailObj, mySendMail.HtmlText, "", "", 0)

                            Else

                                ' ---------------------------------------------------------------------------------
                                ' Handle header
                                ' ---------------------------------------------------------------------------------
                                Using SqlConnectionStarAlfaTestaCmd As New SqlConnection(Azienda.ConnectionStringAzienda)
                                    SqlConnectionStarAlfaTestaCmd.Open()

                                    ' Creates the OCL header with today's date, the resolved
                                    ' account and address, the customer order reference and date,
                                    ' the delivery date and the note. The new DocId comes back as
                                    ' an output parameter.
                                    Using SqlCommand_sp_Doc_Edi_InsOclTes As New SqlCommand("sp_Doc_Edi_InsOclTes", SqlConnectionStarAlfaTestaCmd)
                                        SqlCommand_sp_Doc_Edi_InsOclTes.CommandType = CommandType.StoredProcedure
                                        SqlCommand_sp_Doc_Edi_InsOclTes.CommandTimeout = Azienda.CommandTimeout

                                        With SqlCommand_sp_Doc_Edi_InsOclTes
                                            .Parameters.Add("TpDoc", SqlDbType.Char, 3)
                                            .Parameters("TpDoc").Direction = ParameterDirection.Input
                                            .Parameters("TpDoc").Value = "OCL"
                                            .Parameters.Add("DDoc", SqlDbType.Int)
                                            .Parameters("DDoc").Direction = ParameterDirection.Input
                                            .Parameters("DDoc").Value = myDate
                                            .Parameters.Add("TpConto", SqlDbType.Char, 1)
                                            .Parameters("TpConto").Direction = ParameterDirection.Input
                                            .Parameters("TpConto").Value = myHdJTpConto
                                            .Parameters.Add("JConto", SqlDbType.Int)
                                            .Parameters("JConto").Direction = ParameterDirection.Input
                                            .Parameters("JConto").Value = myHdJContoMitt
                                            .Parameters.Add("JRecapito", SqlDbType.Int)
                                            .Parameters("JRecapito").Direction = ParameterDirection.Input
                                            .Parameters("JRecapito").Value = myHdJRecapitoDest
                                            .Parameters.Add("RifOrd", SqlDbType.VarChar, 30)
                                            .Parameters("RifOrd").Direction = ParameterDirection.Input
                                            .Parameters("RifOrd").Value = myHdRifOrd
                                            .Parameters.Add("DRifOrd", SqlDbType.Int)
                                            .Parameters("DRifOrd").Direction = ParameterDirection.Input
                                            .Parameters("DRifOrd").Value = myHdDocDate
                                            .Parameters.Add("DConsegna", SqlDbType.Int)
                                            .Parameters("DConsegna").Direction = ParameterDirection.Input
                                            .Parameters("DConsegna").Value = myHdDeliveryDate
                                            .Parameters.Add("Note", SqlDbType.VarChar, 210)
                                            .Parameters("Note").Direction = ParameterDirection.Input
                                            .Parameters("Note").Value = myHdNote
                                            .Parameters.Add("DocId", SqlDbType.Int)
                                            .Parameters("DocId").Direction = ParameterDirection.Output

                                            .ExecuteNonQuery()

                                            ' Every row insert below and the confirmation refer to
                                            ' this DocId, so the header must be created before any
                                            ' row.
                                            myHdJEdiStatus = .Parameters("DocId").Value
                                        End With
                                    End Using
                                End Using

                                ' ---------------------------------------------------------------------------------
                                ' Handle detail
                                ' ---------------------------------------------------------------------------------
                                Dim DocRigDescriptiva As String = ""
                                ' Second pass over the same order lines, inserting one row per LIN
                                ' line in file order.
                                For RowId = 1 To myOrdLines.Count
                                    myFileLine = myOrdLines(RowId)
                                    Select Case Strings.Left(myFileLine, 3)
                                        Case "FTL"  ' Note
                                            ' The FTL text runs from column 3 to the end of the
                                            ' line.
                                            DocRigDescriptiva = myFileLine.Substring(3, myFileLine.Length - 3).Trim

                                        ' Fields sit at fixed zero-based columns, so a LIN line
                                        ' needs at least 244 characters; a shorter one throws
                                        ' after the header and earlier rows were already written.
                                        ' Each amount joins 12 integer digits and 3 decimals with
                                        ' a dot and reads the result with Val: 000000000012 and
                                        ' 500 give 000000000012.500, that is 12.5. Val stops at
                                        ' the first character it can't read, so a non-numeric
                                        ' field yields 0 or a partial number rather than an error.
                                        ' Columns 223 to 225 are not read.
                                        Case "LIN"
                                            ' 9/35 Codice EAN CU
                                            Dim RigCaEanCU As String = myFileLine.Substring(9, 35).Trim
                                            ' 47/35 Codice EAN TU
                                            Dim RigCaEanTU As String = myFileLine.Substring(47, 35).Trim
                                            ' 117/35 Codice distributore
                                            Dim RigCaExt As String = myFileLine.Substring(117, 35).Trim

                                            ' Qt 190/12
                                            Dim RigQt As Decimal = Val(myFileLine.Substring(190, 12) + "." + myFileLine.Substring(202, 3))
                                            ' Um
                                            Dim RigUmQt As String = myFileLine.Substring(205, 3).Trim

                                            ' Prezzo 208/12
                                            Dim RigPzNOrd As Decimal = Val(myFileLine.Substring(208, 12) + "." + myFileLine.Substring(220, 3))
                                            ' Um
                                            Dim RigUmPz As String = myFileLine.Substring(226, 3).Trim

                                            ' Netto 229/12
                                            Dim RigDtNet As Decimal = Val(myFileLine.Substring(229, 12) + "." + myFileLine.Substring(241, 3))

                                            ' -----------------------------------------------------------------------------------------------------
                                            ' Insert riga
                                            ' -----------------------------------------------------------------------------------------------------
                                            Using SqlConnectionStarAlfaTestaCmd As New SqlConnection(Azienda.ConnectionStringAzienda)
                                                ' A separate connection is opened and closed for
                                                ' each LIN line.
                                                SqlConnectionStarAlfaTestaCmd.Open()

                                                ' Only EDI data is sent: the consumer and trade unit
                                                ' EAN codes, the customer's own code, units, the
                                                ' three amounts and the FTL note. No article id is
                                                ' resolved in this code.
                                                Using SqlCommand_sp_Doc_Edi_InsOclRig As New SqlCommand("sp_Doc_Edi_InsOclRig", SqlConnectionStarAlfaTestaCmd)
                                                    SqlCommand_sp_Doc_Edi_InsOclRig.CommandType = CommandType.StoredProcedure
                                                    SqlCommand_sp_Doc_Edi_InsOclRig.CommandTimeout = Azienda.CommandTimeout

                                                    With SqlCommand_sp_Doc_Edi_InsOclRig
                                                        .Parameters.Add("DocId", SqlDbType.Int)
                                                        .Parameters("DocId").Direction = ParameterDirection.Input
                                                        .Parameters("DocId").Value = myHdJEdiStatus
                                                        .Parameters.Add("CodEanCU", SqlDbType.VarChar, 35)
                                                        .Parameters("CodEanCU").Direction = ParameterDirection.Input
                                                        .Parameters("CodEanCU").Value = RigCaEanCU
                                                        .Parameters.Add("CodEanTU", SqlDbType.VarChar, 35)
                                                        .Parameters("CodEanTU").Direction = ParameterDirection.Input
                                                        .Parameters("CodEanTU").Value = RigCaEanTU
                                                        .Parameters.Add("CodDisTU", SqlDbType.VarChar, 35)
                                                        .Parameters("CodDisTU").Direction = ParameterDirection.Input
                                                        .Parameters("CodDisTU").Value = RigCaExt
                                                        .Parameters.Add("UmQtEdi", SqlDbType.VarChar, 3)
                                                        .Parameters("UmQtEdi").Direction = ParameterDirection.Input
                                                        .Parameters("UmQtEdi").Value = RigUmQt
                                                        .Parameters.Add("UmPzEdi", SqlDbType.VarChar, 3)
                                                        .Parameters("UmPzEdi").Direction = ParameterDirection.Input
                                                        .Parameters("UmPzEdi").Value = RigUmPz

                                                        .Parameters.Add("QtEdi", SqlDbType.Decimal)
                                                        .Parameters("QtEdi").Direction = ParameterDirection.Input
                                                        ' Scale 5 holds the three decimals parsed above
                                                        ' without rounding.
                                                        .Parameters("QtEdi").Precision = 18
                                                        .Parameters("QtEdi").Scale = 5
                                                        .Parameters("QtEdi").Value = RigQt
                                                        .Parameters.Add("PzEdi", SqlDbType.Decimal)
                                                        .Parameters("PzEdi").Direction = ParameterDirection.Input
                                                        .Parameters("PzEdi").Precision = 18
                                                        .Parameters("PzEdi").Scale = 5
                                                        .Parameters("PzEdi").Value = RigPzNOrd
                                                        .Parameters.Add("CtEdi", SqlDbType.Decimal)
                                                        .Parameters("CtEdi").Direction = ParameterDirection.Input
                                                        .Parameters("CtEdi").Precision = 18
                                                        .Parameters("CtEdi").Scale = 5
                                                        .Parameters("CtEdi").Value = RigDtNet

                                                        .Parameters.Add("Note", SqlDbType.VarChar, 140)
                                                        .Parameters("Note").Direction = ParameterDirection.Input
                                                        .Parameters("Note").Value = DocRigDescriptiva

                                                        .Parameters.Add("RigaId", SqlDbType.Int)
                                                        .Parameters("RigaId").Direction = ParameterDirection.Output

                                                        .ExecuteNonQuery()

                                                        myEdiStatus = .Parameters("RigaId").Value
                                                    End With
                                                End Using
                                            End Using

                                            DocRigDescriptiva = ""

                                    End Select
                                Next

                                ' Filled by the header query below for the success mail; they stay
                                ' empty if that query returns no row.
                                Dim myDesDoc As String = ""
                                Dim myRagSocCli As String = ""
                                Dim myCittaCli As String = ""
                                Dim myRagSocPV As String = ""
                                Dim myCittaPV As String = ""

                                ' -----------------------------------------------------------------------------------------------------
                                ' Confirm order
                                ' -----------------------------------------------------------------------------------------------------
                                Using SqlConnectionStarAlfaTestaCmd1 As New SqlConnection(Azienda.ConnectionStringAzienda)
                                    SqlConnectionStarAlfaTestaCmd1.Open()

                                    ' Runs only after every row is in, with an empty HostId, and
                                    ' before both read-back queries.
                                    Using SqlCommand_sp_Doc_Conferma As New SqlCommand("sp_Doc_Conferma", SqlConnectionStarAlfaTestaCmd1)
                                        SqlCommand_sp_Doc_Conferma.CommandType = CommandType.StoredProcedure
                                        SqlCommand_sp_Doc_Conferma.CommandTimeout = Azienda.CommandTimeout

                                        With SqlCommand_sp_Doc_Conferma
                                            .Parameters.Add("HostId", SqlDbType.Char, 12)
                                            .Parameters("HostId").Direction = ParameterDirection.Input
                                            .Parameters("HostId").Value = ""
                                            .Parameters.Add("DocId", SqlDbType.Int)
                                            .Parameters("DocId").Direction = ParameterDirection.Input
                                            .Parameters("DocId").Value = myHdJEdiStatus

                                            .ExecuteNonQuery()
                                        End With
                                    End Using

                                    ' ---------------------------------------------------------------------------------
                                    ' Read order header
                                    ' ---------------------------------------------------------------------------------
                                    myLine = ""
                                    ' Joins the header to the customer and, optionally, to the
                                    ' delivery address. The LEFT JOIN with ISNULL yields an empty
                                    ' name and city when the address has no Recapiti row. The
                                    ' DocId enters the text as an integer converted to string.
                                    myLine += "Select    DocTes.Anno,"
                                    myLine += vbCrLf + "          DocTes.JSeqDoc,"
                                    myLine += vbCrLf + "          DocTes.YDoc,"
                                    myLine += vbCrLf + "          CliFor.RagSoc               As RagSocCli,"
                                    myLine += vbCrLf + "          CliFor.Citta                As CittaCli,"
                                    myLine += vbCrLf + "          ISNULL(Recapiti.RagSoc, '') AS RagSocRec,"
                                    myLine += vbCrLf + "          ISNULL(Recapiti.Citta,  '') AS CittaRec"
                                    myLine += vbCrLf + "FROM      DocTes"
                                    myLine += vbCrLf + "INNER     JOIN CliFor"
                                    myLine += vbCrLf + "ON        CliFor.TpConto = DocTes.TpConto"
                                    myLine += vbCrLf + "AND       CliFor.JConto  = DocTes.JConto"
                                    myLine += vbCrLf + "LEFT      JOIN Recapiti"
                                    myLine += vbCrLf + "ON        Recapiti.TpConto   = DocTes.TpConto"
                                    myLine += vbCrLf + "AND       Recapiti.JConto    = DocTes.JConto"
                                    myLine += vbCrLf + "AND       Recapiti.JRecapito = DocTes.JRecapito"
                                    myLine += vbCrLf + "WHERE     DocTes.DocId = " + myHdJEdiStatus.ToString

                                    ' Runs on the connection opened for the confirmation, which
                                    ' the enclosing Using still holds open.
                                    Using SqlCommand1 As New SqlCommand(myLine, SqlConnectionStarAlfaTestaCmd1)
                                        Dim SqlReader1 As SqlDataReader

                                        SqlCommand1.CommandType = CommandType.Text
                                        SqlCommand1.CommandTimeout = Azienda.CommandTimeout

                                        SqlReader1 = SqlCommand1.ExecuteReader
                                        If SqlReader1.Read Then
                                            ' The document number shown in the mail is its three
                                            ' parts joined with slashes.
                                            myDesDoc = SqlReader1("Anno").ToString + "/" + SqlReader1("JSeqDoc").ToString + "/" + SqlReader1("YDoc").ToString
                                            myRagSocCli = SqlReader1("RagSocCli").ToString.Trim
                                            myCittaCli = SqlReader1("CittaCli").ToString.Trim
                                            myRagSocPV = SqlReader1("RagSocRec").ToString.Trim
                                            myCittaPV = SqlReader1("CittaRec").ToString.Trim
                                        End If
                                        SqlReader1.Close()
                                    End Using
                                End Using

                                ' ---------------------------------------------------------------------------------
                                ' Preview
                                ' ---------------------------------------------------------------------------------
                                myLine = ""
                                ' This text is not run here. It becomes the Query of the report
                                ' object, which reads one table row per order row.
                                myLine += "SELECT    DocTes.JValuta,"
                                myLine += vbCrLf + "          ISNULL(Articoli.Ca, '') AS Ca,"
                                myLine += vbCrLf + "          DocRig.CaExt,"
                                myLine += vbCrLf + "          DocRig.DesArt,"
                                myLine += vbCrLf + "          DocRig.Um,"
                                ' Qt1 turns pieces into cartons, rounding up: 25 pieces with
                                ' QtCartone 12 give 25/12 + .49999 = 2.58332, rounded to 3, while
                                ' 24 pieces give 2.49999, rounded to 2. With no carton size (null
                                ' or 0), Qt1 equals the piece count.
                                myLine += vbCrLf + "          CASE WHEN ISNULL(Articoli.QtCartone, 0) <> 0 THEN ROUND(DocRig.Qt / Articoli.QtCartone + .49999, 0) ELSE DocRig.Qt END AS Qt1,"
                                myLine += vbCrLf + "          DocRig.Qt AS Qt2,"
                                myLine += vbCrLf + "          DocRig.PzNetto,"
                                ' The EDI price is read back from the row's Matricola column as
                                ' decimal(18,5) and compared with the net price.
                                myLine += vbCrLf + "          CONVERT(decimal(18,5), DocRig.Matricola) AS PzEdi,"
                                ' A row is flagged when the net price differs from the EDI price
                                ' by more than 0.005 either way. With an EDI price of 1.25, a net
                                ' price of 1.26 (above 1.255) is flagged, but 1.254 is not.
                                myLine += vbCrLf + "          CASE WHEN DocRig.PzNetto < CONVERT(decimal(18,5), Matricola)-0.005 OR"
                                myLine += vbCrLf + "                    DocRig.PzNetto > CONVERT(decimal(18,5), Matricola)+0.005 THEN 'PREZZO DIVERSO' ELSE '' END AS ErrPrezzo,"
                                myLine += vbCrLf + "          DocRig.Note"
                                myLine += vbCrLf + "FROM      DocRig"
                                myLine += vbCrLf + "INNER     JOIN DocTes"
                                myLine += vbCrLf + "ON        DocTes.DocId = DocRig.DocId"
                                myLine += vbCrLf + "LEFT      JOIN Articoli"
                                myLine += vbCrLf + "ON        Articoli.CaId = DocRig.CaId"
                                myLine += vbCrLf + "WHERE     DocRig.DocId = " + myHdJEdiStatus.ToString

                                ' Unlike the error mail, this report gets a connection string and
                                ' database name, which it needs to run its query.
                                Dim SendMailReport As New GoMailReport.GoMailReport
                                With SendMailReport
                                    .ConnectionString = m_ConnectionString
                                    .DataBaseName = Azienda.NomeDb
                                    .Title = myMailObj

                                    .MessageHtmlStart("")

                                    .MessageHtmlRow("File", myFileName)
                                    .MessageHtmlRow("N.ordine", myDesDoc)
                                    .MessageHtmlRow("N.ordine cliente", myHdRifOrd)
                                    .MessageHtmlRow("Id mittente", myHdIdMittente1 & " - " & myHdIdMittente2)
                                    .MessageHtmlRow("Cliente", myHdJContoMitt.ToString & " - " & myRagSocCli & " - " & myCittaCli)
                                    .MessageHtmlRow("Cod. punto vendita", myHdCodPuntoVendita & " - " & myHdQCodCons)
                                    ' The address resolved by the lookup and the address from the
                                    ' file's NAD line are shown side by side.
                                    .MessageHtmlRow("Destinazione PLUS", myHdJRecapitoDest.ToString & " - " & myRagSocPV & " - " & myCittaPV)
                                    .MessageHtmlRow("Destinazione NAD", myHdAddressNAD & " - " & myHdCapNAD & " - " & myHdCittaNAD)
                                    .MessageHtmlRow("Note", myHdNote)

                                    .MessageHtmlEnd()

                                    ' The column widths below add up to 100 percent:
                                    ' 10+10+20+10+10+10+10+5+15.
                                    .TableWidth = "1200px"

                                    ' Ca varchar(35), CaExt varchar(35), DesArt As String, Um As String As String,
                                    ' Qt1 As Decimal, Qt2 As Decimal As Decimal,
                                    ' PzNetto, PzEdi, ErrPrezzo, Note
                                    ' --------------------------------------------------------------------------------------

                                    .TableColumnAdd(New GoMailReportColumn("Ca", "Codice articolo", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                                    .TableColumnAdd(New GoMailReportColumn("CaExt", "Codice articolo cliente", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                                    .TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

                                    ' The format strings name the Um and JValuta columns, which
                                    ' the query selects without giving them a column of their own.
                                    .TableColumnAdd(New GoMailReportColumn("Qt1", "Cartoni", "10%", GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))
                                    .TableColumnAdd(New GoMailReportColumn("Qt2", "Pezzi", "10%", GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))

                                    .TableColumnAdd(New GoMailReportColumn("PzNetto", "Prezzo", "10%", GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                                    .TableColumnAdd(New GoMailReportColumn("PzEdi", "Prezzo EDI", "10%", GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))

                                    ' This column has no heading and shows the PREZZO DIVERSO flag
                                    ' from the query.
                                    .TableColumnAdd(New GoMailReportColumn("ErrPrezzo", "", "5%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

                                    .TableColumnAdd(New GoMailReportColumn("Note", "Note", "15%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

                                    ' The preview text built above, limited to this DocId.
                                    .Query = myLine

                                    .ReportHtmlExecuteQuery()

                                End With

                                ' One success mail per imported order, so a file with several
                                ' orders sends several mails.
                                MailSend(Azienda, "", "", myMailTo, "", "", myMailObj, SendMailReport.HtmlText, "", "", 0)

                            End If

100:
                        End While

                        ' The file is moved once, after all its orders. Any failed lookup sends
                        ' the whole file to Discarded, even when some of its orders were imported.
                        ' Copy followed by delete acts as a move that replaces an existing file of
                        ' the same name.
                        If myFileHasError Then
                            If File.Exists(myFileDiscarded) Then File.Delete(myFileDiscarded)
                            File.Copy(myFileName, myFileDiscarded)
                            If File.Exists(myFileName) Then File.Delete(myFileName)
                        Else
                            If File.Exists(myFileProcessed) Then File.Delete(myFileProcessed)
                            File.Copy(myFileName, myFileProcessed)
                            If File.Exists(myFileName) Then File.Delete(myFileName)
                        End If

                    End If

                End If

200:
            Next
            ' Reached only when every file was handled without an exception.
            If m_Debug Then
                EventLog.WriteEntry(C_ON_START_NAME & " (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            ' Only the message is logged. The file being processed and all files not yet reached
            ' stay in the input folder and are read again on the next call.
            EventLog.WriteEntry(C_ON_START_NAME & " (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

End Class
