Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports X = DocumentFormat.OpenXml.Spreadsheet
Imports GoExcel

' GoExcel's Workbook writes an .xlsx and reads one back; the file is checked with
' the OpenXml SDK itself, as another reader sees it.
Public Class WorkbookTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test writes its own report.xlsx in a
    ''' fresh folder.
    ''' </summary>
    Private ReadOnly m_File As String = Path.Combine(NewTempDir(), "report.xlsx")

    ''' <summary>
    ''' Finds the sheet by exact name, follows its relationship id to the worksheet part, and keys
    ''' its cells by reference such as "B2". First throws on an unknown name.
    ''' </summary>
    Private Shared Function XmlCells(Document As SpreadsheetDocument, SheetName As String) As Dictionary(Of String, X.Cell)
        Dim Sheet = Document.WorkbookPart.Workbook.Descendants(Of X.Sheet)().First(Function(s) s.Name = SheetName)
        Dim Part = CType(Document.WorkbookPart.GetPartById(Sheet.Id), WorksheetPart)
        Return Part.Worksheet.Descendants(Of X.Cell)().ToDictionary(Function(c) c.CellReference.Value)
    End Function

    <Fact>
    Public Sub CreateWritesFormattedCellsAndColumns()
        Dim Book As New Workbook
        Book.Create()
        Dim Sheet As Worksheet = Book.Worksheets.Item(1)
        Sheet.Name = "Report"
        With Sheet.Cells(1, "A")
            .Value = "Articolo lungo"
            .Font.Bold = True
            ' Red is taken from the low byte, so &HFF is written as fill "FF0000".
            .Interior.Color = &HFF
        End With
        With Sheet.Cells(2, 2)
            .Value = 1234.5
            .NumberFormat = "#,##0.00"
            ' The assertion below reads this value back as right alignment.
            .HorizontalAlignment = -4152
        End With
        ' Only column A gets a width, which is checked below as a single column entry of width 16
        ' for the 14-character text.
        Sheet.Columns("A").Autofit()
        Book.SaveAs(m_File)

        Using Document = SpreadsheetDocument.Open(m_File, False)
            Dim Cells = XmlCells(Document, "Report")
            Dim Styles = Document.WorkbookPart.WorkbookStylesPart.Stylesheet
            Dim Formats = Styles.CellFormats.Elements(Of X.CellFormat)().ToList()

            Assert.Equal("Articolo lungo", Cells("A1").InnerText)
            ' StyleIndex points into CellFormats, whose FontId and FillId in turn point into the
            ' Fonts and Fills lists.
            Dim A1 = Formats(CInt(Cells("A1").StyleIndex.Value))
            Assert.True(Styles.Fonts.Elements(Of X.Font)()(CInt(A1.FontId.Value)).Bold.Val.Value)
            Assert.Equal("FF0000", Styles.Fills.Elements(Of X.Fill)()(CInt(A1.FillId.Value)).PatternFill.ForegroundColor.Rgb.Value)

            ' The value is stored with an invariant point, whatever the number format shows.
            Assert.Equal("1234.5", Cells("B2").CellValue.Text)
            Dim B2 = Formats(CInt(Cells("B2").StyleIndex.Value))
            ' The custom format is found by the id the cell format carries and must be registered
            ' exactly once.
            Assert.Equal("#,##0.00", Styles.NumberingFormats.Elements(Of X.NumberingFormat)().Single(Function(f) f.NumberFormatId.Value = B2.NumberFormatId.Value).FormatCode.Value)
            Assert.Equal(X.HorizontalAlignmentValues.Right, B2.Alignment.Horizontal.Value)

            Dim Column = Document.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of X.Column)().Single()
            Assert.Equal(1UI, Column.Min.Value)
            Assert.Equal(16.0, Column.Width.Value)
        End Using
    End Sub

    <Fact>
    Public Sub OpenReachesSheetsByNumberAndNameAndReadsValues()
        ' Written as Excel writes it: strings in the shared string table.
        Using Document = SpreadsheetDocument.Create(m_File, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
            ' The file is built with the SDK the way Excel stores it: A1 holds index 0 into the
            ' shared string table, C1 holds a plain number, and each sheet is linked by its
            ' relationship id with SheetId 1 and 2.
            Dim Wbp = Document.AddWorkbookPart()
            Wbp.Workbook = New X.Workbook(New X.Sheets())
            Wbp.AddNewPart(Of SharedStringTablePart)().SharedStringTable = New X.SharedStringTable(New X.SharedStringItem(New X.Text("Cliente")))
            For Each Name In {"Primo", "Dati"}
                Dim Part = Wbp.AddNewPart(Of WorksheetPart)()
                Part.Worksheet = New X.Worksheet(New X.SheetData(New X.Row(
                    New X.Cell With {.CellReference = "A1", .DataType = X.CellValues.SharedString, .CellValue = New X.CellValue("0")},
                    New X.Cell With {.CellReference = "C1", .CellValue = New X.CellValue("42.5")}) With {.RowIndex = 1UI}))
                Wbp.Workbook.Sheets.Append(New X.Sheet With {.Id = Wbp.GetIdOfPart(Part), .SheetId = Wbp.Workbook.Sheets.Count + 1, .Name = Name})
            Next
        End Using

        ' Open returns the workbook itself, so it can follow New directly.
        Dim Book As Workbook = New Workbook().Open(m_File)

        Assert.Equal(2, Book.Worksheets.Count)
        ' Sheets are numbered from 1 and found by name without regard to case, and both lookups
        ' give the very same object.
        Assert.Same(Book.Worksheets.Item(2), Book.Worksheets.Item("dati"))
        Assert.Equal("Dati", Book.Worksheets.Item(2).Name)
        ' A1 comes back as the shared text rather than its index "0", and C1 as the number 42.5.
        Assert.Equal("Cliente", Book.Worksheets.Item("Dati").Cells(1, "A").Value)
        Assert.Equal(42.5, Book.Worksheets.Item("Dati").Cells(1, 3).Value)
        Book.Close()
    End Sub

    <Fact>
    Public Sub ColumnLettersAndNumbersNameTheSameCell()
        Dim Book As New Workbook
        Book.Create(m_File)
        Dim Sheet As Worksheet = Book.Worksheets.Item(1)
        ' Column letters count in base 26 with no zero: AB is 1*26+2 = 28 and ZZ is 26*26+26 =
        ' 702, so 703 is AAA. The same position always gives the same object.
        Assert.Same(Sheet.Cells(3, "AB"), Sheet.Cells(3, 28))
        Assert.Same(Sheet.Columns("ZZ"), Sheet.Columns(702))
        Sheet.Cells(3, 28).Value = 1
        Sheet.Cells(1, 703).Value = 2
        ' Close(True) writes the file to the path given to Create.
        Book.Close(True)

        Using Document = SpreadsheetDocument.Open(m_File, False)
            ' Only cells that were given a value are written.
            Assert.Equal({"AAA1", "AB3"}, XmlCells(Document, "Sheet1").Keys.OrderBy(Function(k) k).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SheetNameNotFoundGivesTheFirstSheet()
        Dim Book As New Workbook
        Book.Create(m_File)
        Dim Second As New Worksheet With {.Name = "Totali"}
        Book.Worksheets.AddWorksheet(Second)

        ' Added sheets are found by name without regard to case. An unknown name gives the first
        ' sheet, which is "Sheet1" after Create.
        Assert.Same(Second, Book.Worksheets.Item("totali"))
        Assert.Equal("Sheet1", Book.Worksheets.Item("Mancante").Name)
        Book.Close(True)
    End Sub

    <Fact>
    Public Sub EqualFormatsShareOneStyle()
        Dim Book As New Workbook
        Book.Create(m_File)
        Dim Sheet As Worksheet = Book.Worksheets.Item(1)
        For Each Cell In {Sheet.Cells(1, 1), Sheet.Cells(1, 2), Sheet.Cells(2, 1)}
            Cell.Value = "x"
            Cell.Font.Name = "Arial"
        Next
        ' Font names are compared without regard to case, so B1 keeps A1's style while the italic
        ' A2 needs a new one.
        Sheet.Cells(1, 2).Font.Name = "ARIAL"
        Sheet.Cells(2, 1).Font.Italic = True
        Book.Close(True)

        Using Document = SpreadsheetDocument.Open(m_File, False)
            Dim Cells = XmlCells(Document, "Sheet1")
            Assert.Equal(Cells("A1").StyleIndex.Value, Cells("B1").StyleIndex.Value)
            Assert.NotEqual(Cells("A1").StyleIndex.Value, Cells("A2").StyleIndex.Value)
            ' There are three formats in all, so the equal pair added one entry, not two.
            Assert.Equal(3, Document.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Elements(Of X.CellFormat)().Count())
        End Using
    End Sub

    <Fact>
    Public Sub OnlyAnEditableOpenWritesChanges()
        Dim Book As New Workbook
        Book.Create(m_File)
        Book.Worksheets.Item(1).Cells(1, 1).Value = "vecchio"
        Book.Close(True)

        ' Opened without IsEditable, Close(True) writes nothing, so "ignorato" is lost and the
        ' editable open still reads "vecchio".
        Book = New Workbook().Open(m_File)
        Book.Worksheets.Item(1).Cells(1, 1).Value = "ignorato"
        Book.Close(True)
        Book = New Workbook().Open(m_File, IsEditable:=True)
        Assert.Equal("vecchio", Book.Worksheets.Item(1).Cells(1, 1).Value)
        Book.Worksheets.Item(1).Cells(1, 1).Value = "nuovo"
        Book.Close(True)

        Assert.Equal("nuovo", New Workbook().Open(m_File).Worksheets.Item(1).Cells(1, 1).Value)
    End Sub

    <Fact>
    Public Sub OpenOfAMissingFileShowsTheErrorAndGivesNothing()
        Dim Boxes As New MessageBoxes
        Dim Book As Workbook = Nothing
        ' The error goes to a message box, captured here by MessageBoxes, and Open gives Nothing
        ' instead of throwing.
        Boxes.Run(Sub() Book = New Workbook().Open(Path.Combine(NewTempDir(), "manca.xlsx")))

        Assert.Null(Book)
        Assert.StartsWith("Error module Open Workbook GoExcel: ", Boxes.Texts.Single())
    End Sub

End Class
