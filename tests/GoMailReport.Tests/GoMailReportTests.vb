Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

' The report library as 011/012 call it, on queries against the SQL Server stand-in.
Public Class GoMailReportTests
    Implements IClassFixture(Of SqlStandIn)

    ''' <summary>
    ''' One fixture instance serves the whole class, so each test uses its own database name
    ''' (AZHTML, AZXLS and so on) and the tables of one test never meet another's.
    ''' </summary>
    Private ReadOnly m_Sql As SqlStandIn
    Private WithEvents m_Report As GoMailReport

    ''' <summary>
    ''' xUnit runs each test on a new instance, so every test starts with an empty report. it-IT
    ''' gives "," for decimals, "." for thousands and dd/MM/yyyy dates in the expected texts.
    ''' </summary>
    Public Sub New(Sql As SqlStandIn)
        m_Sql = Sql
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        m_Report = New GoMailReport()
        m_Report.ConnectionString = Sql.ConnectionString
    End Sub

    ''' <summary>
    ''' Raised for each query row. CssClass is ByRef, so setting it replaces the row's "reportrow"
    ''' class, here for rows in NR.
    ''' </summary>
    Private Sub HighlightPieces(ByRef Reader As SqlDataReader, ByRef CssClass As String) Handles m_Report.ReportHtmlRowQuery
        If Reader("Um").ToString = "NR" Then CssClass = "evidenza"
    End Sub

    <Fact>
    Public Sub HtmlReportFromAQueryTakesDecimalsPerRowAndTheRowClass()
        ' Decimali is filled but not created here, so it must already exist in the databases the
        ' fixture hands out. Its rows give group Q 3 decimals for KG and 0 for NR.
        m_Sql.Execute("AZHTML", "CREATE TABLE Righe (Riga INTEGER, Ca TEXT, Qt REAL, Um TEXT, DDoc INTEGER);" & vbLf &
                      "INSERT INTO Righe VALUES (1, 'VITE M6', 1234.5, 'KG', 20261215), (2, 'DADO M6', 12, 'NR', 20261216);" & vbLf &
                      "INSERT INTO Decimali VALUES ('Q', 'KG', 3), ('Q', 'NR', 0);")
        m_Report.DataBaseName = "AZHTML"
        m_Report.TableColumnAdd(New GoMailReportColumn("Ca", "Articolo", "40%"))
        ' "Q:Um" takes the decimals from Decimali for group Q and the row's Um: 1234.5 in KG shows
        ' as "1.234,500", and 12 in NR as "12".
        m_Report.TableColumnAdd(New GoMailReportColumn("Qt", "Quantità", "30%", GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True))
        ' DDoc holds yyyymmdd as an integer, so 20261215 shows as "15/12/2026".
        m_Report.TableColumnAdd(New GoMailReportColumn("DDoc", "Data", "30%", GoMailReportColumn.eVarType.VarDate))
        m_Report.CssClassAdd(".evidenza {color: #ff0000;}")
        m_Report.Query = "SELECT Ca, Qt, Um, DDoc FROM Righe ORDER BY Riga"

        m_Report.ReportHtmlExecuteQuery()

        Assert.Equal(2, m_Report.QueryHtmlRowsCount)
        ' Numeric columns get class reportcolnum and the others reportcoltxt. The table and the
        ' page are closed right after the last row.
        Assert.Contains("<tr class=""reportrow""><td width=""40%"" class=""reportcoltxt"">VITE M6</td><td width=""30%"" class=""reportcolnum"">1.234,500</td><td width=""30%"" class=""reportcoltxt"">15/12/2026</td></tr>" &
                        "<tr class=""evidenza""><td width=""40%"" class=""reportcoltxt"">DADO M6</td><td width=""30%"" class=""reportcolnum"">12</td><td width=""30%"" class=""reportcoltxt"">16/12/2026</td></tr></table></body></html>", m_Report.HtmlText)
    End Sub

    <Fact>
    Public Sub HtmlReportRowByRowWithTheCaptionBlock()
        ' Title becomes the h1 and Message an h3, with its line break turned into "<br>". The
        ' caption block sits between them and the report table.
        m_Report.Title = "Fatture inviate"
        m_Report.Message = "Esito dell'invio" & vbCrLf & "del giorno"
        ' The caption block is opened, filled and ended before ReportHtmlStart opens the report
        ' table. Its caption and value cells take 20% and 80%.
        m_Report.MessageHtmlStart("Riepilogo")
        m_Report.MessageHtmlRow("Azienda", "AZ01")
        m_Report.MessageHtmlEnd()
        m_Report.TableColumnAdd(New GoMailReportColumn("YFat", "Fattura", "20%"))
        m_Report.TableColumnAdd(New GoMailReportColumn("DFat", "Data", "20%", GoMailReportColumn.eVarType.VarDate, EmptyIfNull:=True))
        m_Report.TableColumnAdd(New GoMailReportColumn("Ora", "Ora", "20%", GoMailReportColumn.eVarType.VarTimeLong))
        m_Report.TableColumnAdd(New GoMailReportColumn("TotFattura", "Totale", "20%", GoMailReportColumn.eVarType.VarNumeric, "2", True))
        m_Report.TableColumnAdd(New GoMailReportColumn("Pagata", "Pagata", "20%", GoMailReportColumn.eVarType.VarBool))

        m_Report.ReportHtmlStart()
        m_Report.ReportHtmlRowValue("YFat", "F/12")
        ' With EmptyIfNull a zero date gives an empty cell instead of a 1900 date.
        m_Report.ReportHtmlRowValue("DFat", 0)
        ' 93005 packs hours, minutes and seconds into one number and shows as " 9:30:05", with the
        ' hour padded by a space.
        m_Report.ReportHtmlRowValue("Ora", 93005)
        ' Two decimals give "1.500,00".
        m_Report.ReportHtmlRowValue("TotFattura", 1500)
        m_Report.ReportHtmlRowValue("Pagata", True)
        ' The values set since the last row are written as one row with the class given here, and
        ' the count below counts it.
        m_Report.ReportHtmlRow("reportrowerr")
        m_Report.ReportHtmlEnd()

        Assert.Equal(1, m_Report.QueryHtmlRowsCount)
        Assert.Contains("<body><h1>Fatture inviate</h1><h3>Esito dell'invio<br>del giorno</h3><h3>Riepilogo</h3><br><table class=""message"" cellpadding=""2"" cellspacing=""0"">" &
                        "<tr class=""messagerow""><td width=""20%"" class=""messagecolcap"">Azienda</td><td width=""80%"" class=""messagecolval"">AZ01</td></tr></table><br><table class=""report""", m_Report.HtmlText)
        Assert.EndsWith("<tr class=""reportrowerr""><td width=""20%"" class=""reportcoltxt"">F/12</td><td width=""20%"" class=""reportcoltxt""></td><td width=""20%"" class=""reportcoltxt""> 9:30:05</td>" &
                        "<td width=""20%"" class=""reportcolnum"">1.500,00</td><td width=""20%"" class=""reportcoltxt"">S</td></tr></table></body></html>", m_Report.HtmlText)
    End Sub

    <Fact>
    Public Sub ExcelReportWithSheetsFormulasAndTotals()
        m_Sql.Execute("AZXLS", "CREATE TABLE Vendite (Gruppo TEXT, Ca TEXT, Importo REAL);" & vbLf &
                      "INSERT INTO Vendite VALUES ('A', 'VITE', 30), ('A', 'DADO', 10), ('B', 'RONDELLA', 60);")
        Dim FileName As String = Path.Combine(NewTempDir(), "Vendite.xlsx")
        m_Report.DataBaseName = "AZXLS"
        m_Report.TableColumnAdd(New GoMailReportColumn("Gruppo", "Gruppo", "10"))
        m_Report.TableColumnAdd(New GoMailReportColumn("Ca", "Articolo", "20"))
        ' CellSum puts a SUM over the rows just written into each total row.
        m_Report.TableColumnAdd(New GoMailReportColumn("Importo", "Importo", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, CellSum:=True))
        ' In a formula, [Importo] names the same row's Importo cell and [TS.Importo] names the one
        ' in the sheet total row. That row is written last, yet D2 already points at C7.
        m_Report.TableColumnAdd(New GoMailReportColumn("Quota", "% Totale", "", GoMailReportColumn.eVarType.VarNumeric, 2, CellFormula:="IFERROR([Importo]/[TS.Importo]*100,0)"))

        m_Report.ReportExcelOpen(FileName)
        m_Report.ReportExcelCreateSheet(1, "Gruppi")
        For Each Gruppo As String In {"A", "B"}
            ' Set before each query, so each group's total row is labelled with its own group. A
            ' span of 1 merges the label over one more column, as in A4:B4.
            m_Report.TableColumnCellSumText("Gruppo") = "TOTALE " & Gruppo
            m_Report.TableColumnCellSumTextSpan("Gruppo") = 1
            m_Report.Query = "SELECT Gruppo, Ca, Importo FROM Vendite WHERE Gruppo = '" & Gruppo & "' ORDER BY Importo DESC"
            ' Each query writes its rows under the previous ones on the same sheet and closes them
            ' with a total row: group A fills rows 2-3 with its total in 4, and group B fills row
            ' 5 with its total in 6.
            m_Report.ReportExcelExecuteQuery()
        Next
        m_Report.TableColumnCellSumText("Gruppo") = "TOTALE"
        ' The sheet total adds the group totals rather than the data rows, so C7 is =C4+C6.
        m_Report.ReportExcelTotal(GoMailReport.eExcelTotalStyle.TotalSheet)
        ' Changed before the second sheet: [TN.Importo] names that sheet's own total row, C5 on
        ' "Tutto", and the formula no longer has IFERROR.
        m_Report.TableColumnCellFormula("Quota") = "[Importo]/[TN.Importo]*100"
        m_Report.ReportExcelCreateSheet(2, "Tutto")
        m_Report.Query = "SELECT Gruppo, Ca, Importo FROM Vendite ORDER BY Importo DESC"
        m_Report.ReportExcelExecuteQuery()
        m_Report.ReportExcelClose()

        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Open(FileName, False)
            Dim Sheets = Doc.WorkbookPart.Workbook.Descendants(Of Sheet).ToList()
            Assert.Equal({"Gruppi", "Tutto"}, Sheets.Select(Function(s) s.Name.Value))
            Dim Texts = Function(Index As Integer, Refs As String()) As IEnumerable(Of String)
                            Dim Part As WorksheetPart = Doc.WorkbookPart.GetPartById(Sheets(Index).Id)
                            ' Formula cells show as "=" plus their formula, and all other cells as
                            ' their stored value.
                            Dim Cells = Part.Worksheet.Descendants(Of Cell).ToDictionary(Function(c) c.CellReference.Value, Function(c) If(c.CellFormula IsNot Nothing, "=" & c.CellFormula.Text, c.CellValue.Text))
                            Return Refs.Select(Function(r) r & ":" & Cells(r))
                        End Function
            Assert.Equal({"A1:Gruppo", "B1:Articolo", "C1:Importo", "D1:% Totale", "B2:VITE", "C2:30", "D2:=IFERROR(C2/C7*100,0)",
                          "A4:TOTALE A", "C4:=SUM(C2:C3)", "D4:=IFERROR(C4/C7*100,0)", "B5:RONDELLA", "C6:=SUM(C5:C5)",
                          "A7:TOTALE", "C7:=C4+C6", "D7:=IFERROR(C7/C7*100,0)"},
                         Texts(0, {"A1", "B1", "C1", "D1", "B2", "C2", "D2", "A4", "C4", "D4", "B5", "C6", "A7", "C7", "D7"}))
            Dim Sheet1 As WorksheetPart = Doc.WorkbookPart.GetPartById(Sheets(0).Id)
            ' On "Gruppi" both group totals and the sheet total merge their label over A and B,
            ' since the span is still 1.
            Assert.Equal({"A4:B4", "A6:B6", "A7:B7"}, Sheet1.Worksheet.Descendants(Of MergeCell).Select(Function(m) m.Reference.Value))
            ' On "Tutto" the rows are sorted by Importo: RONDELLA 60 is in row 2, and the total in
            ' row 5 keeps the label "TOTALE" set earlier.
            Assert.Equal({"B2:RONDELLA", "D2:=C2/C5*100", "A5:TOTALE", "C5:=SUM(C2:C4)", "D5:=C5/C5*100"}, Texts(1, {"B2", "D2", "A5", "C5", "D5"}))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelReportCountsItsRowsAndWritesShortTimesAndBooleansAsValidCells()
        m_Sql.Execute("AZBOOL", "CREATE TABLE Consegne (YDoc TEXT, Ora INTEGER, Urgente INTEGER);" & vbLf & "INSERT INTO Consegne VALUES ('OC/7', 930, 1), ('OC/8', 1415, 0);")
        Dim FileName As String = Path.Combine(NewTempDir(), "Consegne.xlsx")
        m_Report.DataBaseName = "AZBOOL"
        m_Report.TableColumnAdd(New GoMailReportColumn("YDoc", "Ordine", "10"))
        ' 930 and 1415 are hhmm values, written as the text cells " 9:30" and "14:15". Booleans
        ' become boolean cells 1 and 0.
        m_Report.TableColumnAdd(New GoMailReportColumn("Ora", "Ora", "", GoMailReportColumn.eVarType.VarTimeShort))
        m_Report.TableColumnAdd(New GoMailReportColumn("Urgente", "Urgente", "", GoMailReportColumn.eVarType.VarBool))
        m_Report.Query = "SELECT YDoc, Ora, Urgente FROM Consegne ORDER BY YDoc"

        m_Report.ReportExcelOpen(FileName)
        m_Report.ReportExcelCreateSheet()
        m_Report.ReportExcelExecuteQuery()
        m_Report.ReportExcelClose()

        ' Only the data rows are counted, not the caption row.
        Assert.Equal(2, m_Report.QueryExcelRowsCount)
        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Open(FileName, False)
            ' Skips the caption row and the YDoc column.
            Dim Cells = Doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of Row).Skip(1).SelectMany(Function(r) r.Elements(Of Cell).Skip(1))
            Assert.Equal({"B2:str: 9:30", "C2:b:1", "B3:str:14:15", "C3:b:0"}, Cells.Select(Function(c) c.CellReference.Value & ":" & c.DataType.InnerText & ":" & c.CellValue.Text))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutDataBaseNameDecimalsComeFromTheDatabaseOfTheConnectionString()
        m_Sql.Execute("AZCAT", "CREATE TABLE Righe (Qt REAL, Um TEXT);" & vbLf & "INSERT INTO Righe VALUES (2.5, 'KG');" & vbLf & "INSERT INTO Decimali VALUES ('Q', 'KG', 3);")
        ' With DataBaseName left empty, Decimali is read from the Database in the connection
        ' string, so 2.5 in KG shows with 3 decimals.
        m_Report.ConnectionString = m_Sql.ConnectionString & "Database=AZCAT;"
        m_Report.TableColumnAdd(New GoMailReportColumn("Qt", "Quantità", "100%", GoMailReportColumn.eVarType.VarNumeric, "Q:Um"))
        m_Report.Query = "SELECT Qt, Um FROM Righe"

        m_Report.ReportHtmlExecuteQuery()

        Assert.Contains(">2,500</td>", m_Report.HtmlText)
    End Sub

    <Fact>
    Public Sub ExcelTotalOnTheFirstRowSitsAboveTheDataUnderTheHeaderGroups()
        m_Sql.Execute("AZTOP", "CREATE TABLE Fatturato (RagSoc TEXT, Importo REAL);" & vbLf & "INSERT INTO Fatturato VALUES ('ROSSI', 20), ('BIANCHI', 5);")
        Dim FileName As String = Path.Combine(NewTempDir(), "Fatturato.xlsx")
        m_Report.DataBaseName = "AZTOP"
        ' With ReportTotalFirstRow the total row comes before the data, under the group header and
        ' caption rows.
        m_Report.ReportTotalFirstRow = True
        m_Report.TableColumnAdd(New GoMailReportColumn("RagSoc", "Ragione sociale", "40", CellSumText:="TOTALE"))
        m_Report.TableColumnAdd(New GoMailReportColumn("Importo", "Importo", "", GoMailReportColumn.eVarType.VarNumeric, 2, CellSum:=True))
        ' The group header spans two columns, so row 1 holds CLIENTE plus an empty cell, merged as
        ' A1:B1.
        m_Report.TableColumnHeaderAdd(New GoMailReportColumnHeader("CLIENTE", 2))
        m_Report.Query = "SELECT RagSoc, Importo FROM Fatturato ORDER BY Importo DESC"

        m_Report.ReportExcelOpen(FileName)
        m_Report.ReportExcelCreateSheet()
        m_Report.ReportExcelExecuteQuery()
        m_Report.ReportExcelClose()

        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Open(FileName, False)
            Dim Sheet As Worksheet = Doc.WorkbookPart.WorksheetParts.First().Worksheet
            ' The total on row 3 sums data rows 4-5 below it, and its label comes from the
            ' column's CellSumText.
            Assert.Equal({"CLIENTE|", "Ragione sociale|Importo", "TOTALE|=SUM(B4:B5)", "ROSSI|20", "BIANCHI|5"},
                         Sheet.Descendants(Of Row).Select(Function(r) String.Join("|", r.Elements(Of Cell).Select(Function(c) If(c.CellFormula IsNot Nothing, "=" & c.CellFormula.Text, c.CellValue.Text)))))
            Assert.Equal("A1:B1", Sheet.Descendants(Of MergeCell).Single().Reference.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelReportThroughTheAdoTemplate()
        m_Sql.Execute("AZADO", "CREATE TABLE Ordini (YDoc TEXT, DDoc INTEGER, Qt REAL, Urgente INTEGER);" & vbLf &
                      "INSERT INTO Ordini VALUES ('OC/7', 20261215, 12.5, 1), ('OC/8', 20270102, 3, 0);")
        Dim Dir As String = NewTempDir()
        Dim Template As String = Path.Combine(Dir, "OrdiniTemplate.xlsx")
        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Create(Template, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
            ' The template is made with the SDK: one sheet, linked through relationship id "rId9",
            ' whose first row holds the captions Ordine, Data consegna, Quantità and Urgente as
            ' shared strings.
            Doc.AddWorkbookPart().Workbook = New Workbook(New Sheets(New Sheet() With {.Name = "Sheet1", .SheetId = 1UI, .Id = "rId9"}))
            Doc.WorkbookPart.AddNewPart(Of SharedStringTablePart)().SharedStringTable = New SharedStringTable(New SharedStringItem(New Text("Ordine")), New SharedStringItem(New Text("Data consegna")), New SharedStringItem(New Text("Quantità")), New SharedStringItem(New Text("Urgente")))
            Doc.WorkbookPart.AddNewPart(Of WorksheetPart)("rId9").Worksheet = New Worksheet(New SheetData(New Row(
                {"A", "B", "C", "D"}.Select(Function(c, i) New Cell(New CellValue(i.ToString)) With {.CellReference = c & "1", .DataType = CellValues.SharedString})) With {.RowIndex = 1UI}))
        End Using
        m_Report.DataBaseName = "AZADO"
        ' An ACE OLEDB connection string with HDR=YES, so the first sheet row is read as the
        ' column names.
        m_Report.ConnectionStringExcelAdoDb = "Provider=Microsoft.ACE.OLEDB.12.0;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
        ' FieldNameExcel names the template caption that each query field is written under.
        m_Report.TableColumnAdd(New GoMailReportColumn("YDoc", "Ordine", "", FieldNameExcel:="Ordine"))
        m_Report.TableColumnAdd(New GoMailReportColumn("DDoc", "Data", "", GoMailReportColumn.eVarType.VarDate, FieldNameExcel:="Data consegna"))
        m_Report.TableColumnAdd(New GoMailReportColumn("Qt", "Quantità", "", GoMailReportColumn.eVarType.VarNumeric, FieldNameExcel:="Quantità"))
        m_Report.TableColumnAdd(New GoMailReportColumn("Urgente", "Urgente", "", GoMailReportColumn.eVarType.VarBool, FieldNameExcel:="Urgente"))
        m_Report.Query = "SELECT YDoc, DDoc, Qt, Urgente FROM Ordini ORDER BY YDoc"

        ' The report is written to Ordini.xlsx, starting from the template.
        m_Report.ReportExcelAdoDbExecuteQuery(Path.Combine(Dir, "Ordini.xlsx"), Template)

        Assert.Equal(2, m_Report.QueryExcelAdoDbRowsCount)
        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Open(Path.Combine(Dir, "Ordini.xlsx"), False)
            Dim Rows = Doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of Row).Skip(1).Select(Function(r) String.Join("|", r.Elements(Of Cell).Select(Function(c) c.CellReference.Value & "=" & c.InnerText)))
            ' Dates are written as dd/MM/yyyy text, the number with an invariant point, true as
            ' "X" and false as an empty cell.
            Assert.Equal({"A2=OC/7|B2=15/12/2026|C2=12.5|D2=X", "A3=OC/8|B3=02/01/2027|C3=3|D3="}, Rows)
        End Using
        Using Doc As SpreadsheetDocument = SpreadsheetDocument.Open(Template, False)
            ' The template itself keeps only its caption row.
            Assert.Single(Doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of Row))
        End Using
    End Sub

    <Fact>
    Public Sub DateTimeWeekAndNumberTextsFollowTheirRules()
        ' GoData dates are yyyymmdd integers, and 0 gives 1 January 1900.
        Assert.Equal("05/03/2026", m_Report.GoDataToText(20260305))
        Assert.Equal(New Date(1900, 1, 1), m_Report.GoDataToDate(0))
        Assert.Equal(20261215, m_Report.DateToGoData(New Date(2026, 12, 15)))
        Assert.Equal(" 9:30", m_Report.GoTimeShortToText(930))
        Assert.Equal("14:30:05", m_Report.GoTimeLongToText(143005))
        ' A week is year*10000 + week, so 20190007 is week 7 of 2019.
        Assert.Equal("2019/7", m_Report.GoDataWeekToText(20190007))
        Assert.Equal("1.234,50", m_Report.NumberToText(1234.5D, 2, True))
        ' At 0 decimals 1234.5 rounds up to 1235, not to the even 1234.
        Assert.Equal("1235", m_Report.NumberToText(1234.5D, 0, False))
    End Sub
End Class
