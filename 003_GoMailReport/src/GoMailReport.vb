' Turns the result of a SQL Server query into a report in three forms: an HTML page built up in a
' string, a spreadsheet written with the Open XML SDK, and rows added through ADO to a copy of a
' template workbook. Callers register GoMailReportColumn objects keyed by name, optional group
' headers, colors and the query, then run one output path from start to end. The spreadsheet path
' calls ReportExcelOpen, then per sheet ReportExcelCreateSheet, ReportExcelExecuteQuery and
' optional ReportExcelTotal, then ReportExcelClose. Between these calls it shares row and cell
' counters, the current worksheet, and per-column cell letters and sum ranges kept on the column
' objects.
Imports System.Data.SqlClient
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Globalization

Public Class GoMailReport
    Private m_Title As String
    Private m_Message As String
    Private m_MessageHtml As String
    ''' <summary>
    ''' Free text written as the width of the report and message tables in the generated CSS; the
    ''' constructor sets 1000px, so any CSS length works here.
    ''' </summary>
    Private m_TableWidth As String
    Private m_HtmlText As String
    Private m_ConnectionString As String
    Private m_ConnectionStringExcelAdoDb As String
    ''' <summary>
    ''' Seconds applied as CommandTimeout to every report query, 2700 by default, which is 45
    ''' minutes; being a Short it can hold at most 32767.
    ''' </summary>
    Private m_CommandTimeout As Short
    Private m_DataBaseName As String
    Private m_Query As String
    ''' <summary>
    ''' Each of the three row counters is reset at the start of its own query method and raised once
    ''' per record read; the HTML counter is raised inside ReportHtmlRow, so rows written by hand
    ''' also count.
    ''' </summary>
    Private m_QueryHtmlRowsCount As Integer
    Private m_QueryExcelRowsCount As Integer
    Private m_QueryExcelAdoDbRowsCount As Integer
    Private m_MessageCaptionWidth As String
    Private m_MessageValueWidth As String
    Private m_MessageBackColor As String
    Private m_MessageForeColor As String
    Private m_TableTitleBackColor As String
    Private m_TableTitleForeColor As String
    Private m_TableRowBackColor As String
    ''' <summary>
    ''' Snapshot of the row colors as set by the constructor. XlsCreateStyleSheet compares the
    ''' current row colors with these, and when the caller has not changed them the spreadsheet row
    ''' styles use the plain font and empty fill rather than the HTML row colors.
    ''' </summary>
    Private m_TableRowBackColorDefault As String
    Private m_TableRowForeColor As String
    Private m_TableRowForeColorDefault As String
    Private m_TableTotalBackColor As String
    Private m_TableTotalForeColor As String
    Private m_TableTotalSheetBackColor As String
    Private m_TableTotalSheetForeColor As String
    ''' <summary>
    ''' Taken from the current culture when the object is built, not when a report runs;
    ''' GoDataToText and the time helpers join their parts with these.
    ''' </summary>
    Private m_DateSeparator As String
    Private m_TimeSeparator As String
    ''' <summary>
    ''' When True the spreadsheet total is written into an empty row reserved above the data,
    ''' instead of a new row appended below it.
    ''' </summary>
    Private m_ReportTotalFirstRow As Boolean
    ''' <summary>
    ''' Columns keyed by their Name. The 1-based position in this collection is both the HTML column
    ''' order and the order of cells in each spreadsheet data row, so the first column lands in A,
    ''' the second in B, and so on.
    ''' </summary>
    Private m_Columns As New Collection
    Private m_ColumnsHeader As New Collection
    Private m_CssClasses As New Collection
    ''' <summary>
    ''' Fixed en-US culture used only to turn rounded numbers into cell values, so the decimal point
    ''' is always a dot whatever the machine culture; 1234.5 becomes "1234.5".
    ''' </summary>
    Private m_CultureInfo As New CultureInfo("en-US")
    ' Report in formato EXCEL OpenXml
    Private m_XlsDoc As SpreadsheetDocument = Nothing
    ''' <summary>
    ''' These parts exist only between ReportExcelOpen and ReportExcelClose; each
    ''' ReportExcelCreateSheet replaces the worksheet, sheet data, columns and sheet fields with
    ''' those of the new sheet.
    ''' </summary>
    Private m_XlsWorkbookPart As WorkbookPart = Nothing
    Private m_XlsWorksheetPart As WorksheetPart = Nothing
    Private m_XlsSheetData As SheetData = Nothing
    Private m_XlsWorksheet As Worksheet = Nothing
    Private m_XlsSheets As Sheets = Nothing
    Private m_XlsSheet As Sheet = Nothing
    Private m_XlsColumns As Columns
    ''' <summary>
    ''' 1-based number of the last row created on the current sheet, zero right after a sheet is
    ''' created; every cell reference is built from it, so a row must exist before its cells are
    ''' made.
    ''' </summary>
    Private m_XlsRowIndex As UInt32 = 0
    ''' <summary>
    ''' Number of cells already placed in the current row; XlsCreateCell raises it first and turns
    ''' it into the column letter of the new cell.
    ''' </summary>
    Private m_XlsCellIndex As Integer = 0
    ''' <summary>
    ''' Empty row reserved by ReportExcelExecuteQuery when total-first mode is on; ReportExcelTotal
    ''' fills it later.
    ''' </summary>
    Private m_XlsTotalRow As Row = Nothing

    ''' <summary>
    ''' Chooses which style group XlsCreateCell applies and whether it writes a value or a total;
    ''' TotalNull marks a data cell.
    ''' </summary>
    Public Enum eExcelTotalStyle
        TotalNull = 0
        TotalNormal = 1
        TotalSheet = 2
    End Enum

    ''' <summary>
    ''' Each value is the position of a CellFormat as appended in XlsCreateStyleSheet: 0 default, 1
    ''' title, 2 to 12 data rows, 13 to 23 totals, 24 to 34 sheet totals. Within each group of
    ''' eleven the order follows eExcelCellStyleNumber, so changing the order here or there moves
    ''' every cell to the wrong style.
    ''' </summary>
    Public Enum eExcelCellStyle
        StyleNull = 0
        StyleTitle = 1
        StyleRowText = 2
        StyleRowNumber0 = 3
        StyleRowNumber2 = 4
        StyleRowNumber5 = 5
        StyleRowNumber0Group = 6
        StyleRowNumber2Group = 7
        StyleRowNumber5Group = 8
        StyleRowDate = 9
        StyleRowTimeShort = 10
        StyleRowTimeLong = 11
        StyleRowBoolean = 12
        StyleTotalText = 13
        StyleTotalNumber0 = 14
        StyleTotalNumber2 = 15
        StyleTotalNumber5 = 16
        StyleTotalNumber0Group = 17
        StyleTotalNumber2Group = 18
        StyleTotalNumber5Group = 19
        StyleTotalDate = 20
        StyleTotalTimeShort = 21
        StyleTotalTimeLong = 22
        StyleTotalBoolean = 23
        StyleTotalSheetText = 24
        StyleTotalSheetNumber0 = 25
        StyleTotalSheetNumber2 = 26
        StyleTotalSheetNumber5 = 27
        StyleTotalSheetNumber0Group = 28
        StyleTotalSheetNumber2Group = 29
        StyleTotalSheetNumber5Group = 30
        StyleTotalSheetDate = 31
        StyleTotalSheetTimeShort = 32
        StyleTotalSheetTimeLong = 33
        StyleTotalSheetBoolean = 34
    End Enum

    ''' <summary>
    ''' Positions in the Fonts list built by XlsCreateStyleSheet, in append order.
    ''' </summary>
    Public Enum eExcelCellStyleFont
        FontNull = 0
        FontTitle = 1
        FontRow = 2
        FontTotal = 3
        FontTotalSheet = 4
    End Enum

    ''' <summary>
    ''' Positions in the Borders list; data rows use position 0, which has no lines.
    ''' </summary>
    Public Enum eExcelCellStyleBorder
        BorderNull = 0
        BorderTitle = 1
        BorderTotal = 2
        BorderTotalSheet = 3
    End Enum

    ''' <summary>
    ''' Positions in the Fills list; the first two entries are the none and gray125 patterns that
    ''' open the list, so custom fills start at 2.
    ''' </summary>
    Public Enum eExcelCellStyleFill
        FillNull = 0
        FillGray125 = 1
        FillTitle = 2
        FillRow = 3
        FillTotal = 4
        FillTotalSheet = 5
    End Enum

    ''' <summary>
    ''' Offsets added to base 165 to form the custom number format ids 165 to 175, above the range
    ''' used by built-in formats; the same offsets pick the format of each CellFormat.
    ''' </summary>
    Public Enum eExcelCellStyleNumber
        FormatText = 0
        FormatNumber0 = 1
        FormatNumber2 = 2
        FormatNumber5 = 3
        FormatNumber0Group = 4
        FormatNumber2Group = 5
        FormatNumber5Group = 6
        FormatDate = 7
        FormatTimeShort = 8
        FormatTimeLong = 9
        FormatBoolean = 10
    End Enum

    Public Property Title As String
        Get
            Return m_Title
        End Get
        Set(value As String)
            m_Title = value
        End Set
    End Property

    Public Property Message As String
        Get
            Return m_Message
        End Get
        Set(value As String)
            m_Message = value
        End Set
    End Property

    Public Property TableWidth As String
        Get
            Return m_TableWidth
        End Get
        Set(value As String)
            m_TableWidth = value
        End Set
    End Property

    Public Property MessageCaptionWidth As String
        Get
            Return m_MessageCaptionWidth
        End Get
        Set(value As String)
            m_MessageCaptionWidth = value
        End Set
    End Property

    Public Property MessageValueWidth As String
        Get
            Return m_MessageValueWidth
        End Get
        Set(value As String)
            m_MessageValueWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Only holds a full page after ReportHtmlEnd; ReportHtmlStart clears it.
    ''' </summary>
    ReadOnly Property HtmlText As String
        Get
            Return m_HtmlText
        End Get
    End Property

    WriteOnly Property TableTitleBackColor As String
        Set(value As String)
            m_TableTitleBackColor = value
        End Set
    End Property

    WriteOnly Property TableTitleForeColor As String
        Set(value As String)
            m_TableTitleForeColor = value
        End Set
    End Property

    WriteOnly Property TableTotalBackColor As String
        Set(value As String)
            m_TableTotalBackColor = value
        End Set
    End Property

    WriteOnly Property TableTotalForeColor As String
        Set(value As String)
            m_TableTotalForeColor = value
        End Set
    End Property

    WriteOnly Property TableRowBackColor As String
        Set(value As String)
            m_TableRowBackColor = value
        End Set
    End Property

    WriteOnly Property TableRowForeColor As String
        Set(value As String)
            m_TableRowForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Used as a prefix by GetConnectionString, which appends the database clause straight after
    ''' it.
    ''' </summary>
    WriteOnly Property ConnectionString As String
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property

    WriteOnly Property ConnectionStringExcelAdoDb As String
        Set(value As String)
            m_ConnectionStringExcelAdoDb = value
        End Set
    End Property

    WriteOnly Property DataBaseName As String
        Set(value As String)
            m_DataBaseName = value
        End Set
    End Property

    WriteOnly Property Query As String
        Set(value As String)
            m_Query = value
        End Set
    End Property

    ReadOnly Property QueryHtmlRowsCount As Integer
        Get
            Return m_QueryHtmlRowsCount
        End Get
    End Property

    ReadOnly Property QueryExcelRowsCount As Integer
        Get
            Return m_QueryExcelRowsCount
        End Get
    End Property

    ReadOnly Property QueryExcelAdoDbRowsCount As Integer
        Get
            Return m_QueryExcelAdoDbRowsCount
        End Get
    End Property

    ''' <summary>
    ''' Read by ReportExcelExecuteQuery, which reserves the row, and by ReportExcelTotal, which
    ''' fills it; change it only between whole query and total runs.
    ''' </summary>
    WriteOnly Property ReportTotalFirstRow As Boolean
        Set(value As Boolean)
            m_ReportTotalFirstRow = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer, so report("AMOUNT") = "Amount" sets a column title; Collection.Item throws
    ''' when no column has that key, as do the other named setters below.
    ''' </summary>
    Default WriteOnly Property TableColumnTitle(Name As String) As String
        Set(value As String)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).Title = value
        End Set
    End Property

    WriteOnly Property TableColumnNumberDecimals(Name As String) As Integer
        Set(value As Integer)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).NumberDecimals = value
        End Set
    End Property

    WriteOnly Property TableColumnNumberGroup(Name As String) As Boolean
        Set(value As Boolean)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).NumberGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the value that ReportHtmlRow prints for the column, for rows written by hand rather
    ''' than from the query.
    ''' </summary>
    WriteOnly Property TableColumnValue(Name As String) As Object
        Set(value As Object)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).Value = value
        End Set
    End Property

    WriteOnly Property TableColumnCellFormula(Name As String) As String
        Set(value As String)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).CellFormula = value
        End Set
    End Property

    WriteOnly Property TableColumnCellSumText(Name As String) As String
        Set(value As String)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).CellSumText = value
        End Set
    End Property

    ''' <summary>
    ''' Count of extra cells merged to the right of the column's total cell; ReportExcelTotal skips
    ''' that many columns after it.
    ''' </summary>
    WriteOnly Property TableColumnCellSumTextSpan(Name As String) As Short
        Set(value As Short)
            DirectCast(m_Columns.Item(Name), GoMailReportColumn).CellSumTextSpan = value
        End Set
    End Property

    ReadOnly Property TableColumn(Name As String) As GoMailReportColumn
        Get
            Return DirectCast(m_Columns.Item(Name), GoMailReportColumn)
        End Get
    End Property

    ''' <summary>
    ''' Group headers are written in insertion order above the column titles, each spanning its
    ''' ColSpan columns in HTML and taking ColSpan cells in the spreadsheet.
    ''' </summary>
    Sub TableColumnHeaderAdd(Value As GoMailReportColumnHeader)
        m_ColumnsHeader.Add(Value)
    End Sub

    Sub TableColumnAdd(Value As GoMailReportColumn)
        ' The column Name becomes the key, so Collection raises an error on a second column with
        ' the same name. Columns added after ReportHtmlStart or ReportExcelCreateSheet miss the
        ' header row already written.
        m_Columns.Add(Value, Value.Name)
    End Sub

    ''' <summary>
    ''' Each string is pasted as-is inside the page style element, after the built-in rules; a class
    ''' defined here can be named as the CssClass of ReportHtmlRow or set by the ReportHtmlRowQuery
    ''' handler.
    ''' </summary>
    Sub CssClassAdd(Value As String)
        m_CssClasses.Add(Value)
    End Sub

    Sub New()
        m_Title = ""
        m_Message = ""
        m_MessageHtml = ""
        m_TableWidth = "1000px"
        m_HtmlText = ""
        m_ConnectionString = ""
        m_ConnectionStringExcelAdoDb = ""
        ' 2700 seconds; see the field.
        m_CommandTimeout = 2700
        m_DataBaseName = ""
        m_Query = ""
        m_QueryHtmlRowsCount = 0
        m_QueryExcelRowsCount = 0
        m_QueryExcelAdoDbRowsCount = 0
        ' Colori predefiniti
        m_MessageCaptionWidth = "20%"
        m_MessageValueWidth = "80%"
        m_MessageBackColor = "#f0f8ff"
        m_MessageForeColor = "#000000"
        m_TableTitleBackColor = "#5b9bd5"
        m_TableTitleForeColor = "#ffffff"
        m_TableRowBackColor = "#e1e1e1"
        ' Default snapshots must follow the color assignments they copy, or the spreadsheet check
        ' for unchanged row colors compares against the wrong value.
        m_TableRowBackColorDefault = m_TableRowBackColor
        m_TableRowForeColor = "#000000"
        m_TableRowForeColorDefault = m_TableRowForeColor
        m_TableTotalBackColor = "#ff8c00"
        m_TableTotalForeColor = "#ffffff"

        m_TableTotalSheetBackColor = "#ff0000"
        m_TableTotalSheetForeColor = "#ffffff"
        ' Separators come from the culture current at construction, so a report built under one
        ' culture keeps its separators even if the thread culture changes later.
        m_DateSeparator = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        m_TimeSeparator = CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        m_ReportTotalFirstRow = False
    End Sub

    ''' <summary>
    ''' Starts a caption/value table kept apart from the page; it must be finished with
    ''' MessageHtmlEnd before ReportHtmlStart, which copies it into the body. Calling this again
    ''' discards an earlier table.
    ''' </summary>
    Sub MessageHtmlStart(Title As String)
        m_MessageHtml = ""
        If Title <> "" Then
            m_MessageHtml &= "<h3>" & Title & "</h3><br>"
        End If
        m_MessageHtml &= "<table class=""message"" cellpadding=""2"" cellspacing=""0"">"
    End Sub

    Sub MessageHtmlRow(Caption As String, Value As String)
        m_MessageHtml &= "<tr class=""messagerow"">"
        ' Widths are read from the properties at each call, so rows of one table can have
        ' different widths if the properties change between rows.
        m_MessageHtml &= "<td width=""" & MessageCaptionWidth & """ class=""messagecolcap"">" & Caption & "</td>"
        m_MessageHtml &= "<td width=""" & MessageValueWidth & """ class=""messagecolval"">" & Value & "</td>"
        m_MessageHtml &= "</tr>"
    End Sub

    Sub MessageHtmlEnd()
        m_MessageHtml &= "</table><br>"
    End Sub

    ''' <summary>
    ''' Clears HtmlText and writes head, CSS, title, message and the header rows of the table.
    ''' Colors and widths are read now, so setting them after this call has no effect on the page.
    ''' With no columns it stops after the message, leaving no table open, and ReportHtmlEnd then
    ''' writes no closing table tag.
    ''' </summary>
    Sub ReportHtmlStart()
        m_HtmlText = ""
        ' Aggiunge CSS stile della tabella
        m_HtmlText &= "<html xmlns=""http://www.w3.org/1999/xhtml"">"
        m_HtmlText &= "<head>"
        If m_Title <> "" Then
            m_HtmlText &= "<title>" & m_Title & "</title>"
        End If
        m_HtmlText &= "<style type=""text/css"">"
        m_HtmlText &= "body {"
        m_HtmlText &= "   font-family: arial,verdana,sans-serif;"
        m_HtmlText &= "   margin: 0px;"
        m_HtmlText &= "}"
        m_HtmlText &= "h1 {font-size: 18px; font-weight: bold;}"
        m_HtmlText &= "h2 {font-size: 16px; font-weight: normal;}"
        m_HtmlText &= "h3 {font-size: 14px; font-weight: normal;}"
        ' Tabella
        m_HtmlText &= ".report {"
        ' TableWidth is used both for the report table and the message table below.
        m_HtmlText &= "   width: " & TableWidth & ";"
        m_HtmlText &= "}"
        ' Titolo
        m_HtmlText &= ".reporttitle {"
        m_HtmlText &= "   font-size: 12px;"
        m_HtmlText &= "   font-weight: normal;"
        m_HtmlText &= "   color: " & m_TableTitleForeColor & ";"
        m_HtmlText &= "   background-color: " & m_TableTitleBackColor & ";"
        m_HtmlText &= "   height: 18px;"
        m_HtmlText &= "}"
        m_HtmlText &= ".reporttitlecol {"
        m_HtmlText &= "   border: 1px solid #fff;"
        m_HtmlText &= "   text-align: center;"
        m_HtmlText &= "}"
        ' Riga
        m_HtmlText &= ".reportrow {"
        m_HtmlText &= "   font-size: 12px;"
        m_HtmlText &= "   font-weight: normal;"
        m_HtmlText &= "   color: " & m_TableRowForeColor & ";"
        m_HtmlText &= "   background-color: " & m_TableRowBackColor & ";"
        m_HtmlText &= "   height: 18px;"
        m_HtmlText &= "}"
        m_HtmlText &= ".reportcoltxt {"
        m_HtmlText &= "   border: 1px solid #fff;"
        m_HtmlText &= "   text-align: left;"
        m_HtmlText &= "}"
        m_HtmlText &= ".reportcolnum {"
        m_HtmlText &= "   border: 1px solid #fff;"
        m_HtmlText &= "   text-align: right;"
        m_HtmlText &= "}"
        ' Messaggio
        m_HtmlText &= ".message {"
        m_HtmlText &= "   width: " & TableWidth & ";"
        m_HtmlText &= "}"
        m_HtmlText &= ".messagerow {"
        m_HtmlText &= "   font-size: 12px;"
        m_HtmlText &= "   color: " & m_MessageForeColor & ";"
        m_HtmlText &= "   background-color: " & m_MessageBackColor & ";"
        m_HtmlText &= "   height: 16px;"
        m_HtmlText &= "   text-align: left;"
        m_HtmlText &= "}"
        m_HtmlText &= ".messagecolcap {"
        m_HtmlText &= "   font-size: 12px;"
        m_HtmlText &= "   font-weight: normal;"
        m_HtmlText &= "   border: 1px solid #fff;"
        m_HtmlText &= "   text-align: left;"
        m_HtmlText &= "}"
        m_HtmlText &= ".messagecolval {"
        m_HtmlText &= "   font-size: 12px;"
        m_HtmlText &= "   font-weight: normal;"
        m_HtmlText &= "   border: 1px solid #fff;"
        m_HtmlText &= "   text-align: left;"
        m_HtmlText &= "}"
        ' Altri fogli di stile CSS
        For I As Integer = 1 To m_CssClasses.Count
            m_HtmlText &= m_CssClasses.Item(I).ToString
        Next
        m_HtmlText &= "</style>"
        m_HtmlText &= "</head>"
        ' Corpo del report
        m_HtmlText &= "<body>"
        ' Titolo
        If m_Title <> "" Then
            m_HtmlText &= "<h1>" & m_Title & "</h1>"
        End If
        ' Messaggio
        If m_Message <> "" Then
            ' Line breaks in the plain message become br tags; the text is placed in the page
            ' without any other change.
            m_HtmlText &= "<h3>" & m_Message.Replace(vbCrLf, "<br>") & "</h3>"
        End If
        ' Empty unless MessageHtmlStart was called; it is placed after the plain message.
        If m_MessageHtml <> "" Then
            m_HtmlText &= m_MessageHtml
        End If
        ' Dettaglio
        If m_Columns.Count = 0 Then Exit Sub
        m_HtmlText &= "<table class=""report"" cellpadding=""2"" cellspacing=""0"">"
        ' Optional group header row; each header cell spans ColSpan columns of the title row that
        ' follows.
        If m_ColumnsHeader.Count <> 0 Then
            m_HtmlText &= "<tr class=""reporttitle"">"
            For I As Integer = 1 To m_ColumnsHeader.Count
                Dim ColumnHeader As GoMailReportColumnHeader
                ColumnHeader = m_ColumnsHeader.Item(I)
                m_HtmlText &= "<th class=""reporttitlecol"" colspan=""" & ColumnHeader.ColSpan.ToString & """>" & ColumnHeader.Title & "</th>"
                ColumnHeader = Nothing
            Next
            m_HtmlText &= "</tr>"
        End If
        m_HtmlText &= "<tr class=""reporttitle"">"
        For I As Integer = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            ' A column without Width gets no width attribute and the browser sizes it.
            If String.IsNullOrEmpty(Column.Width) Then
                m_HtmlText &= "<th class=""reporttitlecol"">" & Column.Title & "</th>"
            Else
                m_HtmlText &= "<th class=""reporttitlecol"" width=""" & Column.Width & """>" & Column.Title & "</th>"
            End If
            Column = Nothing
        Next
        m_HtmlText &= "</tr>"
    End Sub

    ''' <summary>
    ''' Same as TableColumnValue: fill each column this way, then call ReportHtmlRow to write the
    ''' row.
    ''' </summary>
    Sub ReportHtmlRowValue(Name As String, Value As Object)
        DirectCast(m_Columns.Item(Name), GoMailReportColumn).Value = Value
    End Sub

    ''' <summary>
    ''' Evento generato prima di inserire una riga del report
    ''' </summary>
    ''' <param name="Reader"></param>
    ''' <param name="CssClass"></param>
    Public Event ReportHtmlRowQuery(ByRef Reader As SqlDataReader, ByRef CssClass As String)

    ''' <summary>
    ''' Writes one table row from the current Value of every column, in collection order. An empty
    ''' CssClass gives the built-in reportrow class, otherwise the named class, which must be
    ''' defined by CssClassAdd to have any look.
    ''' </summary>
    Sub ReportHtmlRow(Optional CssClass As String = "")
        m_QueryHtmlRowsCount += 1
        If CssClass <> "" Then
            m_HtmlText &= "<tr class=""" & CssClass & """>"
        Else
            m_HtmlText &= "<tr class=""reportrow"">"
        End If
        For I As Integer = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            Select Case Column.VarType
                Case GoMailReportColumn.eVarType.VarNumeric
                    ' With EmptyIfNull set a zero shows as an empty cell rather than 0 or 0.00;
                    ' the same rule applies to the date, time and week cases below.
                    If Column.EmptyIfNull And Column.Value = 0 Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcolnum""></td>"
                    Else
                        ' Example: 1234.5 with NumberDecimals 2 and NumberGroup True uses
                        ' "#,##0.00" and prints 1,234.50 where the culture groups with commas.
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcolnum"">" & NumberToText(Convert.ToDecimal(Column.Value), Column.NumberDecimals, Column.NumberGroup) & "</td>"
                    End If
                Case GoMailReportColumn.eVarType.VarDate
                    If Column.EmptyIfNull And Column.Value = 0 Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt""></td>"
                    Else
                        ' The yyyyMMdd integer is shown as day, month, year joined by the date
                        ' separator.
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">" & GoDataToText(Convert.ToInt32(Column.Value)) & "</td>"
                    End If
                Case GoMailReportColumn.eVarType.VarTimeShort
                    If Column.EmptyIfNull And Column.Value = 0 Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt""></td>"
                    Else
                        ' Times are packed integers such as 930 for 9:30; see GoTimeShortToText.
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">" & GoTimeShortToText(Convert.ToInt32(Column.Value)) & "</td>"
                    End If
                Case GoMailReportColumn.eVarType.VarTimeLong
                    If Column.EmptyIfNull And Column.Value = 0 Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt""></td>"
                    Else
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">" & GoTimeLongToText(Convert.ToInt32(Column.Value)) & "</td>"
                    End If
                Case GoMailReportColumn.eVarType.VarWeek
                    If Column.EmptyIfNull And Column.Value = 0 Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt""></td>"
                    Else
                        ' Week values pack the year in the digits above the last four; see
                        ' GoDataWeekToText.
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">" & GoDataWeekToText(Convert.ToInt32(Column.Value)) & "</td>"
                    End If
                Case GoMailReportColumn.eVarType.VarBool
                    ' True shows S, anything else a non-breaking space so the cell keeps its
                    ' border.
                    If Column.Value Then
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">S</td>"
                    Else
                        m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">&nbsp</td>"
                    End If
                Case Else
                    ' Any other type prints Value.ToString; a database NULL arrives as DBNull,
                    ' whose text is empty.
                    m_HtmlText &= "<td width=""" & Column.Width & """ class=""reportcoltxt"">" & Column.Value.ToString & "</td>"
            End Select
            Column = Nothing
        Next
        ' Each row ends here; ReportHtmlEnd closes the table after the last one.
        m_HtmlText &= "</tr>"
    End Sub

    ''' <summary>
    ''' Closes the table only when ReportHtmlStart opened one, which it does only when columns
    ''' exist.
    ''' </summary>
    Sub ReportHtmlEnd()
        If m_Columns.Count <> 0 Then
            m_HtmlText &= "</table>"
        End If
        m_HtmlText &= "</body>"
        m_HtmlText &= "</html>"
    End Sub

    ''' <summary>
    ''' Runs the whole HTML path: reset counter, head and header rows, one table row per record,
    ''' closing tags. The result is read from HtmlText afterwards.
    ''' </summary>
    Sub ReportHtmlExecuteQuery()
        m_QueryHtmlRowsCount = 0
        ReportHtmlStart()
        Using SqlConn As New SqlConnection(GetConnectionString)
            SqlConn.Open()
            Using SqlCmd As SqlCommand = New SqlCommand(m_Query, SqlConn)
                SqlCmd.CommandType = CommandType.Text
                SqlCmd.CommandTimeout = m_CommandTimeout
                ' Controllo query
                Dim SqlDb As SqlDataReader
                SqlDb = SqlCmd.ExecuteReader
                Do While SqlDb.Read
                    For I As Integer = 1 To m_Columns.Count
                        Dim Column As GoMailReportColumn
                        Column = m_Columns.Item(I)
                        ' Each column reads its own field by FieldName, so the query must return
                        ' every FieldName, whatever its position.
                        Column.Value = SqlDb.Item(Column.FieldName)
                        ' A non-numeric NumberDecimalsText is read as type character, one skipped
                        ' character, then a field name: "V:CURR" sends "V" and the value of field
                        ' CURR to GetDecimali. That costs one database call per such column for
                        ' every record.
                        If Column.NumberDecimalsText <> "" And Not IsNumeric(Column.NumberDecimalsText) Then
                            Column.NumberDecimals = GetDecimali(Column.NumberDecimalsText.Substring(0, 1), SqlDb.Item(Column.NumberDecimalsText.Substring(2)))
                        End If
                        Column = Nothing
                    Next
                    Dim CssClass As String = ""
                    ' The handler runs after the column values are loaded and before the row is
                    ' written; it can read further fields from the reader and set CssClass to
                    ' style this one row, while an empty result keeps reportrow.
                    RaiseEvent ReportHtmlRowQuery(SqlDb, CssClass)
                    ReportHtmlRow(CssClass)
                Loop
                SqlDb.Close()
            End Using
        End Using
        ' The table and page are closed after the reader and connection are released.
        ReportHtmlEnd()
    End Sub

    ''' <summary>
    ''' Creates the package with a workbook, a stylesheet and an empty sheet list; an existing file
    ''' of the same name is deleted first. Colors are read now by XlsCreateStyleSheet, so set them
    ''' before this call.
    ''' </summary>
    Sub ReportExcelOpen(FileName As String)
        ' Elimina il file se è già presente
        If File.Exists(FileName) Then
            File.Delete(FileName)
        End If
        m_XlsDoc = SpreadsheetDocument.Create(FileName, SpreadsheetDocumentType.Workbook)
        ' Crea le parti del documento
        m_XlsWorkbookPart = m_XlsDoc.AddWorkbookPart()
        m_XlsWorkbookPart.Workbook = New Workbook()
        Dim StylesPart As WorkbookStylesPart = m_XlsWorkbookPart.AddNewPart(Of WorkbookStylesPart)()
        StylesPart.Stylesheet = XlsCreateStyleSheet()
        StylesPart.Stylesheet.Save()
        ' Every ReportExcelCreateSheet appends its sheet entry to this list.
        m_XlsSheets = m_XlsWorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
    End Sub

    ''' <summary>
    ''' Saves the workbook and disposes the document, which writes the package to the file; without
    ''' this call the file is not completed.
    ''' </summary>
    Sub ReportExcelClose()
        m_XlsWorkbookPart.Workbook.Save()
        m_XlsDoc.Dispose()
    End Sub

    ''' <summary>
    ''' Adds one worksheet and writes its header rows. SheetId is written as given and the name
    ''' falls back to Sheet1, so the caller provides distinct values when making several sheets. It
    ''' resets the row counter, so rows of the new sheet start at 1.
    ''' </summary>
    Sub ReportExcelCreateSheet(Optional SheetId As Short = 1, Optional SheetName As String = "")
        Dim XlsRow As Row = Nothing
        m_XlsWorksheetPart = m_XlsWorkbookPart.AddNewPart(Of WorksheetPart)()
        '  Crea proprietà della colonne
        m_XlsColumns = New Columns()
        ' Column N of the sheet gets the width of column N of the collection. Width is converted
        ' to Double in the current culture, so here it must be a plain number such as 20; empty
        ' gives 14.
        For I As Short = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            m_XlsColumns.Append(New OpenXmlElement() {
                New DocumentFormat.OpenXml.Spreadsheet.Column() With {
                    .Min = CType(I, UInt32Value),
                    .Max = CType(I, UInt32Value),
                    .Width = Convert.ToDouble(IIf(String.IsNullOrEmpty(Column.Width), "14", Column.Width)),
                    .CustomWidth = True
                }
            })
        Next
        ' Crea l'oggetto sheet data e l'oggetto worksheet
        m_XlsSheetData = New SheetData()
        ' Columns is placed before SheetData because the worksheet schema requires that order.
        m_XlsWorksheet = New Worksheet(New OpenXmlElement() {m_XlsColumns, m_XlsSheetData})
        m_XlsWorksheetPart.Worksheet = m_XlsWorksheet
        ' Aggiunge il nuovo foglio alla collezione
        m_XlsSheet = New Sheet() With {
            .Id = m_XlsWorkbookPart.GetIdOfPart(m_XlsWorksheetPart),
            .SheetId = CType(SheetId, UInt32Value)
        }
        If String.IsNullOrEmpty(SheetName) Then
            m_XlsSheet.Name = "Sheet1"
        Else
            m_XlsSheet.Name = SheetName
        End If
        m_XlsSheets.Append(New OpenXmlElement() {m_XlsSheet})
        m_XlsRowIndex = 0
        m_XlsCellIndex = 0
        ' Dropping the reserved total row keeps a new sheet from writing its total into a row of
        ' the previous one.
        m_XlsTotalRow = Nothing
        ' Colonne del report
        If m_ColumnsHeader.Count <> 0 Then
            ' Group header row: the title cell, then ColSpan - 1 empty title cells, merged from
            ' the first to the last. With ColSpan 3 in column A this gives A1, B1, C1 and the
            ' merge A1:C1; with ColSpan 1 no empty cell is made, so no merge.
            XlsRow = XlsCreateRow()
            For I As Integer = 1 To m_ColumnsHeader.Count
                Dim Cell As Cell = Nothing
                Dim CellNext As Cell = Nothing
                Dim ColumnHeader As GoMailReportColumnHeader
                ColumnHeader = m_ColumnsHeader.Item(I)
                Cell = XlsCreateCell(-1, ColumnHeader.Title)
                XlsRow.Append(New OpenXmlElement() {Cell})
                ' Crea delle celle vuote
                For J As Short = 1 To ColumnHeader.ColSpan - 1
                    CellNext = XlsCreateCell(-1, "")
                    XlsRow.Append(New OpenXmlElement() {CellNext})
                Next
                ColumnHeader = Nothing
                ' Aggiunge celle accorpate
                If Cell IsNot Nothing And CellNext IsNot Nothing Then
                    XlsCreateMergeCells(Cell, CellNext)
                End If
            Next
        End If
        ' Column title row, always written, one cell per column with the title style.
        XlsRow = XlsCreateRow()
        For I As Integer = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            XlsRow.Append(New OpenXmlElement() {XlsCreateCell(-1, Column.Title)})
            Column = Nothing
        Next
        ' The list of normal total cells is per sheet; a sheet total sums only the totals of its
        ' own sheet.
        For Each ColumnItem As GoMailReportColumn In m_Columns
            ColumnItem.CellFormulaSumSheet = ""
        Next
    End Sub

    ''' <summary>
    ''' Appends one row per record below the rows already on the sheet. It can run several times on
    ''' one sheet, each run with its own total, because the sum range of every column is cleared
    ''' first, so each SUM covers only the rows of its own run.
    ''' </summary>
    Sub ReportExcelExecuteQuery()
        Dim XlsRowCurrent As Row = Nothing
        m_XlsCellIndex = 0
        For Each ColumnItem As GoMailReportColumn In m_Columns
            ColumnItem.CellSumName1 = ""
            ColumnItem.CellSumName2 = ""
        Next
        m_QueryExcelRowsCount = 0
        ' In total-first mode each run reserves its own row above its data, which ReportExcelTotal
        ' later fills.
        If m_ReportTotalFirstRow Then m_XlsTotalRow = XlsCreateRow()
        ' Set only while records are read, so a query with no rows writes no total even when
        ' columns ask for one.
        Dim IsTotal As Boolean = False
        Using SqlConn As New SqlConnection(GetConnectionString)
            SqlConn.Open()
            Using SqlCmd As SqlCommand = New SqlCommand(m_Query, SqlConn)
                SqlCmd.CommandType = CommandType.Text
                SqlCmd.CommandTimeout = m_CommandTimeout
                ' Controllo query
                Dim SqlDb As SqlDataReader
                SqlDb = SqlCmd.ExecuteReader
                Do While SqlDb.Read
                    m_QueryExcelRowsCount += 1
                    XlsRowCurrent = XlsCreateRow()
                    For I As Integer = 1 To m_Columns.Count
                        Dim Column As GoMailReportColumn
                        Column = m_Columns.Item(I)
                        If Column.CellSum Then
                            IsTotal = True
                        End If
                        ' A formula column takes no field from the query; XlsCreateCell gives it
                        ' an empty formula that the loop below fills.
                        If Not String.IsNullOrEmpty(Column.CellFormula) Then
                            ' Formula
                            Column.Value = ""
                        Else
                            Column.Value = SqlDb.Item(Column.FieldName)
                            If Column.NumberDecimalsText <> "" And Not IsNumeric(Column.NumberDecimalsText) Then
                                Column.NumberDecimals = GetDecimali(Column.NumberDecimalsText.Substring(0, 1), SqlDb.Item(Column.NumberDecimalsText.Substring(2)))
                            End If
                        End If
                        ' Creating the cell also records the column letter in CellName and, for
                        ' sum columns, moves the end of the sum range to this cell.
                        XlsRowCurrent.Append(New OpenXmlElement() {XlsCreateCell(I, Column.Value)})
                        Column = Nothing
                    Next
                    ' Aggiorna le formule
                    For I As Integer = 1 To m_Columns.Count
                        Dim Column As GoMailReportColumn
                        Column = m_Columns.Item(I)
                        If Not String.IsNullOrEmpty(Column.CellFormula) Then
                            Dim CellName As String
                            Dim CellFormula As String
                            CellName = Column.CellName & m_XlsRowIndex.ToString
                            CellFormula = Column.CellFormula
                            For J As Short = 1 To m_Columns.Count
                                ' Names are matched without regard to case, and the whole formula
                                ' is upper-cased on each pass, text inside it included.
                                CellFormula = CellFormula.ToUpper.Replace("[" & DirectCast(m_Columns.Item(J), GoMailReportColumn).Name.ToUpper & "]", DirectCast(m_Columns.Item(J), GoMailReportColumn).CellName & m_XlsRowIndex.ToString)
                            Next
                            ' The cell is found by its reference in the current row, and its empty
                            ' formula element receives the text.
                            XlsRowCurrent.Elements(Of Cell).Where(Function(c) String.Compare(c.CellReference.Value, CellName, True) = 0).FirstOrDefault.Elements(Of CellFormula).FirstOrDefault.Text = CellFormula
                        End If
                        Column = Nothing
                    Next
                Loop
                SqlDb.Close()
                ' Totali
                If IsTotal Then ReportExcelTotal()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes a total row in the given style. A normal total puts SUM over the current range into
    ''' each summing column and adds that cell to the column's sheet list; a sheet total adds up
    ''' that list, for example "D12+D20". Call normal totals after each run and one sheet total at
    ''' the end.
    ''' </summary>
    Sub ReportExcelTotal(Optional TotalStyle As eExcelTotalStyle = eExcelTotalStyle.TotalNormal)
        Dim XlsRowIndex As UInt32 = 0
        Dim XlsRowCurrent As Row = Nothing
        Dim XlsCellNew As Cell = Nothing
        ' In total-first mode the row index is moved to the reserved row so references and
        ' formulas point at it, then restored at the end so later rows keep numbering after the
        ' data.
        If m_ReportTotalFirstRow Then
            XlsRowIndex = m_XlsRowIndex
            XlsRowCurrent = m_XlsTotalRow
            m_XlsRowIndex = XlsRowCurrent.RowIndex
            m_XlsCellIndex = 0
        Else
            XlsRowCurrent = XlsCreateRow()
        End If
        Dim I As Integer = 0
        ' The index is advanced by hand so that a merged total text can skip the columns it
        ' covers.
        Do Until I = m_Columns.Count
            Dim Column As GoMailReportColumn
            I += 1
            Column = m_Columns.Item(I)
            If Column.CellSumTextSpan Then
                Dim XlsCellText As Cell = Nothing
                Dim XlsCellNext As Cell = Nothing
                XlsCellText = XlsCreateCell(I, "", TotalStyle)
                XlsRowCurrent.Append(New OpenXmlElement() {XlsCellText})
                For J As Short = 1 To Column.CellSumTextSpan
                    XlsCellNext = XlsCreateCell(-1, "", TotalStyle)
                    XlsRowCurrent.Append(New OpenXmlElement() {XlsCellNext})
                Next
                XlsCreateMergeCells(XlsCellText, XlsCellNext)
                I += Column.CellSumTextSpan
            Else
                XlsRowCurrent.Append(New OpenXmlElement() {XlsCreateCell(I, "", TotalStyle)})
            End If
            Column = Nothing
        Loop
        ' Aggiorna le formule
        For I = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            Dim CellName As String
            CellName = Column.CellName & m_XlsRowIndex.ToString
            If Not String.IsNullOrEmpty(Column.CellFormula) Then
                Dim CellFormula As String
                CellFormula = Column.CellFormula
                For J As Short = 1 To m_Columns.Count
                    CellFormula = CellFormula.ToUpper.Replace("[" & DirectCast(m_Columns.Item(J), GoMailReportColumn).Name.ToUpper & "]", DirectCast(m_Columns.Item(J), GoMailReportColumn).CellName & m_XlsRowIndex.ToString)
                Next
                XlsCellNew = XlsRowCurrent.Elements(Of Cell).Where(Function(c) String.Compare(c.CellReference.Value, CellName, True) = 0).FirstOrDefault
                XlsCellNew.Elements(Of CellFormula).FirstOrDefault.Text = CellFormula
            ElseIf Column.CellSum Then
                XlsCellNew = XlsRowCurrent.Elements(Of Cell).Where(Function(c) String.Compare(c.CellReference.Value, CellName, True) = 0).FirstOrDefault
                If TotalStyle = eExcelTotalStyle.TotalSheet Then
                    XlsCellNew.Elements(Of CellFormula).FirstOrDefault.Text = Column.CellFormulaSumSheet
                Else
                    ' Example: a range from D3 to D10 gives SUM(D3:D10); if this total lands in
                    ' D11, the sheet list becomes D11, and after a second total in D20 it reads
                    ' D11+D20.
                    XlsCellNew.Elements(Of CellFormula).FirstOrDefault.Text = "SUM(" & Column.CellSumName1 & ":" & Column.CellSumName2 & ")"
                    Column.CellFormulaSumSheet &= IIf(String.IsNullOrEmpty(Column.CellFormulaSumSheet), "", "+") & CellName
                End If
            End If
            Column = Nothing
        Next
        For I = 1 To m_Columns.Count
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(I)
            Dim CellName As String = Column.CellName & m_XlsRowIndex.ToString
            ' Any formula on the sheet can point at this total cell with [TN.NAME] for a normal
            ' total or [TS.NAME] for a sheet total. For example, the row formula
            ' "[AMOUNT]/[TN.AMOUNT]" becomes "D5/D20". Each placeholder is used up by the first
            ' total of its kind written with or after the formula, this total row's own formulas
            ' included. A formula that gets a match is
            ' upper-cased as a whole. The scan runs over every cell once per column, so the cost
            ' grows with rows times columns.
            For Each XlsRow1 As Row In m_XlsSheetData.Elements(Of Row)()
                For Each XlsCell1 As Cell In XlsRow1.Elements(Of Cell)()
                    If XlsCell1.CellFormula IsNot Nothing Then
                        Dim ColumnName As String
                        ColumnName = IIf(TotalStyle = eExcelTotalStyle.TotalSheet, "[TS.", "[TN.") & Column.Name.ToUpper & "]"
                        Dim Formula As String = XlsCell1.CellFormula.Text.ToUpper
                        If Formula.IndexOf(ColumnName) <> -1 Then
                            Formula = Formula.Replace(ColumnName, CellName)
                            XlsCell1.CellFormula.Text = Formula
                        End If
                    End If
                Next
            Next
            Column = Nothing
        Next
        ' Puts back the index of the last data row saved above.
        If m_ReportTotalFirstRow Then
            m_XlsRowIndex = XlsRowIndex
        End If
    End Sub

    ''' <summary>
    ''' Adds a row to the current sheet data, raises the row index and restarts cell counting, so
    ''' cells made next get this row number and start at column A.
    ''' </summary>
    Private Function XlsCreateRow() As Row
        Dim XlsRow As New Row()
        m_XlsRowIndex += 1
        m_XlsCellIndex = 0
        XlsRow.RowIndex = m_XlsRowIndex
        m_XlsSheetData.AppendChild(XlsRow)
        Return XlsRow
    End Function

    ''' <summary>
    ''' Makes the next cell of the current row. ColumnIndex -1 makes a title-style text cell holding
    ''' Value; otherwise it is the 1-based column position, and TotalStyle decides between a data
    ''' cell and a total cell.
    ''' </summary>
    Private Function XlsCreateCell(ColumnIndex As Short, Value As Object, Optional TotalStyle As eExcelTotalStyle = eExcelTotalStyle.TotalNull) As Cell
        Dim XlsCell As New Cell()

        m_XlsCellIndex += 1
        ' The letter comes from the count of cells placed in the row, not from ColumnIndex: the
        ' third cell of row 4 is C4.
        XlsCell.CellReference = XlsGetCellName(m_XlsCellIndex) & m_XlsRowIndex.ToString
        If ColumnIndex = -1 Then
            XlsCell.DataType = CellValues.[String]
            XlsCell.StyleIndex = eExcelCellStyle.StyleTitle
            XlsCell.CellValue = New CellValue(Value.ToString)
        Else
            Dim Column As GoMailReportColumn
            Column = m_Columns.Item(ColumnIndex)
            ' Saved so formulas and totals can later find this column's cells by letter.
            Column.CellName = XlsGetCellName(m_XlsCellIndex)
            ' Only data cells extend the sum range: the first one fixes its start, each later one
            ' moves its end.
            If TotalStyle = eExcelTotalStyle.TotalNull And Column.CellSum Then
                If String.IsNullOrEmpty(Column.CellSumName1) Then
                    Column.CellSumName1 = XlsCell.CellReference
                End If
                Column.CellSumName2 = XlsCell.CellReference
            End If
            ' Aggiunge la cella
            Dim CurrentValue As String = ""
            Select Case Column.VarType
                Case GoMailReportColumn.eVarType.VarNumeric
                    ' Decimals pick the style group: 0 uses the integer format, 1 or 2 the
                    ' two-decimal one, anything higher the five-decimal one, so a value with one
                    ' decimal shows two places.
                    If Column.NumberDecimals = 0 Then
                        XlsCell.DataType = CellValues.[Number]
                        If TotalStyle = eExcelTotalStyle.TotalNormal Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalNumber0Group, eExcelCellStyle.StyleTotalNumber0))
                        ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalSheetNumber0Group, eExcelCellStyle.StyleTotalSheetNumber0))
                        Else
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleRowNumber0Group, eExcelCellStyle.StyleRowNumber0))
                        End If
                        ' Totals and formula cells get 0 now; their formula, text or blank is
                        ' chosen further down.
                        If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                            CurrentValue = "0"
                        Else
                            ' Math.Round rounds halves to the even neighbor by default, so 2.5
                            ' becomes 2 and 3.5 becomes 4.
                            CurrentValue = Convert.ToString(System.Math.Round(Value, 0), m_CultureInfo)
                        End If
                    ElseIf Column.NumberDecimals <= 2 Then
                        XlsCell.DataType = CellValues.[Number]
                        If TotalStyle = eExcelTotalStyle.TotalNormal Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalNumber2Group, eExcelCellStyle.StyleTotalNumber2))
                        ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalSheetNumber2Group, eExcelCellStyle.StyleTotalSheetNumber2))
                        Else
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleRowNumber2Group, eExcelCellStyle.StyleRowNumber2))
                        End If
                        If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                            CurrentValue = "0"
                        Else
                            CurrentValue = Convert.ToString(System.Math.Round(Value, 2), m_CultureInfo)
                        End If
                    Else
                        XlsCell.DataType = CellValues.[Number]
                        If TotalStyle = eExcelTotalStyle.TotalNormal Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalNumber5Group, eExcelCellStyle.StyleTotalNumber5))
                        ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleTotalSheetNumber5Group, eExcelCellStyle.StyleTotalSheetNumber5))
                        Else
                            XlsCell.StyleIndex = Convert.ToUInt32(IIf(Column.NumberGroup, eExcelCellStyle.StyleRowNumber5Group, eExcelCellStyle.StyleRowNumber5))
                        End If
                        If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                            CurrentValue = "0"
                        Else
                            CurrentValue = Convert.ToString(System.Math.Round(Value, 5), m_CultureInfo)
                        End If
                    End If
                Case GoMailReportColumn.eVarType.VarDate
                    XlsCell.DataType = CellValues.Date
                    If TotalStyle = eExcelTotalStyle.TotalNormal Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalDate
                    ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetDate
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleRowDate
                    End If
                    If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                        CurrentValue = "0"
                    Else
                        ' The packed integer becomes a Date through GoDataToDate and is stored in
                        ' its string form.
                        CurrentValue = GoDataToDate(Value)
                    End If
                Case GoMailReportColumn.eVarType.VarTimeShort
                    ' Times are stored as text built by the helper, not as spreadsheet time
                    ' values.
                    XlsCell.DataType = CellValues.[String]
                    If TotalStyle = eExcelTotalStyle.TotalNormal Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalTimeShort
                    ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetTimeShort
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleRowTimeShort
                    End If
                    If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                        CurrentValue = "0"
                    Else
                        CurrentValue = GoTimeShortToText(Value)
                    End If
                Case GoMailReportColumn.eVarType.VarTimeLong
                    XlsCell.DataType = CellValues.[String]
                    If TotalStyle = eExcelTotalStyle.TotalNormal Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalTimeLong
                    ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetTimeLong
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleRowTimeLong
                    End If
                    If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                        CurrentValue = "0"
                    Else
                        CurrentValue = GoTimeLongToText(Value)
                    End If
                Case GoMailReportColumn.eVarType.VarBool
                    XlsCell.DataType = CellValues.[Boolean]
                    If TotalStyle = eExcelTotalStyle.TotalNormal Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalBoolean
                    ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetBoolean
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleRowBoolean
                    End If
                    If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                        CurrentValue = "0"
                    Else
                        ' Booleans are stored as 1 or 0.
                        CurrentValue = IIf(Value, "1", "0")
                    End If
                ' Text and every other type, week values included, are written as the text of the
                ' raw value.
                Case Else
                    XlsCell.DataType = CellValues.[String]
                    If TotalStyle = eExcelTotalStyle.TotalNormal Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalText
                    ElseIf TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetText
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleRowText
                    End If
                    If TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Or Not String.IsNullOrEmpty(Column.CellFormula) Then
                        CurrentValue = ""
                    Else
                        CurrentValue = Value.ToString
                    End If
            End Select
            ' Formula columns get an empty formula, filled in after the row or the total is
            ' complete.
            If Not String.IsNullOrEmpty(Column.CellFormula) Then
                XlsCell.Append(New OpenXmlElement() {New CellFormula})
            ElseIf TotalStyle = eExcelTotalStyle.TotalNormal Or TotalStyle = eExcelTotalStyle.TotalSheet Then
                ' On total rows a column with CellSumText shows that text in the total style,
                ' whatever its type.
                If Not String.IsNullOrEmpty(Column.CellSumText) Then
                    ' Testo totale
                    XlsCell.DataType = CellValues.[String]
                    XlsCell.CellValue = New CellValue(Column.CellSumText)
                    If TotalStyle = eExcelTotalStyle.TotalSheet Then
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalSheetText
                    Else
                        XlsCell.StyleIndex = eExcelCellStyle.StyleTotalText
                    End If
                ElseIf Column.CellSum Then
                    ' Cella formula totale
                    XlsCell.Append(New OpenXmlElement() {New CellFormula()})
                Else
                    ' Cella importo vuoto
                    Select Case Column.VarType
                        Case GoMailReportColumn.eVarType.VarNumeric, GoMailReportColumn.eVarType.VarDate, GoMailReportColumn.eVarType.VarTimeShort, GoMailReportColumn.eVarType.VarTimeLong
                            ' Totals of non-summing columns have CurrentValue 0, so with
                            ' EmptyIfNull the cell is blank, otherwise it shows 0.
                            If Column.EmptyIfNull And Convert.ToDouble(CurrentValue) = 0 Then
                                XlsCell.DataType = CellValues.[String]
                                XlsCell.CellValue = New CellValue("")
                            Else
                                XlsCell.CellValue = New CellValue(CurrentValue)
                            End If
                        Case Else
                            XlsCell.CellValue = New CellValue(CurrentValue)
                    End Select
                End If

            Else
                ' Data rows write CurrentValue as is; the EmptyIfNull blanking above applies only
                ' to total rows.
                XlsCell.CellValue = New CellValue(CurrentValue)
            End If
        End If
        Return XlsCell
    End Function

    ''' <summary>
    ''' Merges the range from the first cell to the second on the current worksheet. A single
    ''' MergeCells element per worksheet is created on first use and reused; it is placed after
    ''' SheetData, where the worksheet schema expects it.
    ''' </summary>
    Private Sub XlsCreateMergeCells(ByRef XlsCell1 As Cell, ByRef XlsCell2 As Cell)
        ' Aggiunge la proprietà MergeCells
        Dim XlsMergeCells As MergeCells
        If m_XlsWorksheet.Elements(Of MergeCells)().Count() > 0 Then
            XlsMergeCells = m_XlsWorksheet.Elements(Of MergeCells)().First()
        Else
            XlsMergeCells = New MergeCells()
            ' Inserimento di MergeCells dopo CustomSheetView
            If m_XlsWorksheet.Elements(Of CustomSheetView)().Count() > 0 Then
                m_XlsWorksheet.InsertAfter(XlsMergeCells, m_XlsWorksheet.Elements(Of CustomSheetView)().First())
            Else
                m_XlsWorksheet.InsertAfter(XlsMergeCells, m_XlsWorksheet.Elements(Of SheetData)().First())
            End If
        End If
        ' Crea le celle accorpate
        Dim XlsMergeCell As New MergeCell()
        ' The reference is the two cell references joined by a colon, for example A1:C1.
        XlsMergeCell.Reference = XlsCell1.CellReference.ToString & ":" & XlsCell2.CellReference.ToString
        XlsMergeCells.Append(New OpenXmlElement() {XlsMergeCell})
    End Sub

    ''' <summary>
    ''' Turns a 1-based column number into its letters: 1 gives A, 26 gives Z, 27 gives AA. Zero or
    ''' less gives an empty string.
    ''' </summary>
    Private Function XlsGetCellName(CellIndex As Integer) As String
        Dim CellName As String = ""
        Dim CellIndex1 As Integer = CellIndex
        Dim ModuleAlphabet As Integer = 0

        Do While CellIndex1 > 0
            ModuleAlphabet = (CellIndex1 - 1) Mod 26
            CellName = Convert.ToChar(65 + ModuleAlphabet).ToString & CellName
            ' The division yields a Double that is rounded when stored in the Integer; the
            ' quotient is always a whole number plus 1/26, so rounding lands on the whole number.
            ' For 28: B, then 27/26 rounds to 1, giving A, so AB.
            CellIndex1 = (CellIndex1 - ModuleAlphabet) / 26
        Loop
        Return CellName
    End Function

    ''' <summary>
    ''' Builds fonts, fills, borders, number formats and cell formats in the exact order the style
    ''' enums assume. Colors are read from the fields now, with the leading # removed.
    ''' </summary>
    Private Function XlsCreateStyleSheet() As Stylesheet
        Dim FontId, FillId, BorderId, NumberFormatId As UInteger
        Dim StylesheetXls = New Stylesheet()
        Dim Fonts1 As Fonts = New Fonts()
        Dim Fills1 As Fills = New Fills()
        Dim Borders1 As Borders = New Borders()
        Dim NumberingFormats1 As NumberingFormats = New NumberingFormats()
        Dim CellFormats1 As CellFormats = New CellFormats()

        ' Imposta i numeri di formattazione partendo da una base personalizzata
        NumberFormatId = 165
        ' Imposta Fonts
        Fonts1.Append(New OpenXmlElement() {
            New Font(New OpenXmlElement() {
                New FontSize() With {
                    .Val = 10
                }
            })
        })
        ' Imposta Fonts per titolo testo
        Fonts1.Append(New OpenXmlElement() {
            New Font(New OpenXmlElement() {
                New FontSize() With {
                    .Val = 10
                },
                New Color() With {
                   .Rgb = m_TableTitleForeColor.Replace("#", "")
               }
            })
        })
        ' Imposta Fonts per riga
        Fonts1.Append(New OpenXmlElement() {
            New Font(New OpenXmlElement() {
                New FontSize() With {
                    .Val = 10
                },
                New Color() With {
                   .Rgb = m_TableRowForeColor.Replace("#", "")
               }
            })
        })
        ' Imposta Fonts per la riga totale
        Fonts1.Append(New OpenXmlElement() {
            New Font(New OpenXmlElement() {
                New FontSize() With {
                    .Val = 10
                },
                New Color() With {
                    .Rgb = m_TableTotalForeColor.Replace("#", "")
                }
            })
        })
        ' Imposta Fonts per la riga totale del foglio
        Fonts1.Append(New OpenXmlElement() {
            New Font(New OpenXmlElement() {
                New FontSize() With {
                    .Val = 10
                },
                New Color() With {
                    .Rgb = m_TableTotalSheetForeColor.Replace("#", "")
                }
            })
        })
        ' Inserisce stile celle "none e gray125"
        ' #0  Fills index: 0 fills null
        ' #1  Fills index: 1 fills gray125
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill() With {
                    .PatternType = PatternValues.None
                }
            })
        })
        ' Gray125 holds the second fill position, so custom fills start at 2.
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill() With {
                    .PatternType = PatternValues.Gray125
                }
            })
        })
        ' #2  Fills index: 2 PatternFill per titolo testo
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill(New ForegroundColor() With {
                    .Rgb = m_TableTitleBackColor.Replace("#", "")
                }) With {
                    .PatternType = PatternValues.Solid
                }
            })
        })
        ' #3  Fills index: 3 PatternFill per riga
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill(New ForegroundColor() With {
                    .Rgb = m_TableRowBackColor.Replace("#", "")
                }) With {
                    .PatternType = PatternValues.Solid
                }
            })
        })
        ' #4  Fills index: 4 PatternFill per riga totale
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill(New ForegroundColor() With {
                    .Rgb = m_TableTotalBackColor.Replace("#", "")
                }) With {
                    .PatternType = PatternValues.Solid
                }
            })
        })
        ' #5  Fills index: 5 PatternFill per riga totale del foglio
        Fills1.Append(New OpenXmlElement() {
            New Fill(New OpenXmlElement() {
                New PatternFill(New ForegroundColor() With {
                    .Rgb = m_TableTotalSheetBackColor.Replace("#", "")
                }) With {
                    .PatternType = PatternValues.Solid
                }
            })
        })
        ' Imposta solo stile bordi null
        Borders1.Append(New OpenXmlElement() {
            New Border()
        })
        ' Imposta colore bordi per il titolo
        Borders1.Append(New OpenXmlElement() {
            New Border(New OpenXmlElement() {
                New LeftBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTitleForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New RightBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTitleForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New TopBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTitleForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New BottomBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTitleForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New DiagonalBorder()
            })
        })
        ' Imposta colori stile bordi per la riga totale
        Borders1.Append(New OpenXmlElement() {
            New Border(New OpenXmlElement() {
                New LeftBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New RightBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New TopBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New BottomBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New DiagonalBorder()
            })
        })
        ' Imposta colori stile bordi per la riga di totale sheet
        Borders1.Append(New OpenXmlElement() {
            New Border(New OpenXmlElement() {
                New LeftBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalSheetForeColor.Replace("#", "")
                }) With {
                .Style = BorderStyleValues.Thin},
                New RightBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalSheetForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New TopBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalSheetForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New BottomBorder(New Color() With {
                    .Auto = True,
                    .Rgb = m_TableTotalSheetForeColor.Replace("#", "")
                }) With {
                    .Style = BorderStyleValues.Thin
                },
                New DiagonalBorder()
            })
        })
        ' Imposta i formati dei numeri e i codici
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatText),
                .FormatCode = StringValue.FromString("@")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0),
                .FormatCode = StringValue.FromString("0")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2),
                .FormatCode = StringValue.FromString("###0.00")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5),
                .FormatCode = StringValue.FromString("###0.00000")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0Group),
                .FormatCode = StringValue.FromString("#,##0")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2Group),
                .FormatCode = StringValue.FromString("#,##0.00")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5Group),
                .FormatCode = StringValue.FromString("#,##0.00000")
            }
        })
        ' Dates use day, month, year order whatever the culture.
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatDate),
                .FormatCode = StringValue.FromString("dd/mm/yyyy")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeShort),
                .FormatCode = StringValue.FromString("hh:MM")
            }
        })
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeLong),
                .FormatCode = StringValue.FromString("hh:MM:ss")
            }
        })
        ' Booleans get the text format "@".
        NumberingFormats1.Append(New OpenXmlElement() {
            New NumberingFormat() With {
                .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatBoolean),
                .FormatCode = StringValue.FromString("@")
            }
        })
        ' Imposta le strutture di formattazione delle celle
        CellFormats1.Append(New OpenXmlElement() {New CellFormat})
        ' Imposta le strutture di formattazione delle celle per il titolo
        ' Deve corrispondere a formatcode di eExcelCellStyle
        FontId = eExcelCellStyleFont.FontTitle
        ' The title format is position 1, StyleTitle.
        FillId = eExcelCellStyleFill.FillTitle
        BorderId = eExcelCellStyleBorder.BorderTitle
        CellFormats1.Append(New OpenXmlElement() {
            New CellFormat() With {
             .FontId = FontId,
             .FillId = FillId,
             .BorderId = BorderId,
             .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatText),
             .Alignment = New Alignment With {.Horizontal = HorizontalAlignmentValues.Center, .Vertical = VerticalAlignmentValues.Center, .WrapText = True}
             }
        })
        ' Imposta le strutture di formattazione delle celle per la riga
        ' Deve corrispondere a formatcode di eExcelCellStyle
        FontId = IIf(String.Compare(m_TableRowForeColor, m_TableRowForeColorDefault, True) = 0, eExcelCellStyleFont.FontNull, eExcelCellStyleFont.FontRow)
        ' String.Compare with True ignores case, so "#E1E1E1" counts as the default row color.
        FillId = IIf(String.Compare(m_TableRowBackColor, m_TableRowBackColorDefault, True) = 0, eExcelCellStyleFill.FillNull, eExcelCellStyleFill.FillRow)
        BorderId = eExcelCellStyleBorder.BorderNull
        CellFormats1.Append(New OpenXmlElement() {
            New CellFormat() With {
             .FontId = FontId,
             .FillId = FillId,
             .BorderId = BorderId,
             .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatText),
             .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
             }
        })

        ' The ten formats after text follow eExcelCellStyleNumber order and fill positions 3 to
        ' 12, matching StyleRowNumber0 to StyleRowBoolean.
        CellFormats1.Append(New OpenXmlElement() {
            New CellFormat() With {
             .FontId = FontId,
             .FillId = FillId,
             .BorderId = BorderId,
             .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0),
             .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
             }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})

        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatDate),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeShort),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeLong),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatBoolean),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
            }
        })
        ' Imposta le strutture di formattazione delle celle per la totale
        FontId = eExcelCellStyleFont.FontTotal
        ' Eleven total formats follow at positions 13 to 23, in the same number-format order.
        FillId = eExcelCellStyleFill.FillTotal
        BorderId = eExcelCellStyleBorder.BorderTotal
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatText),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})

        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatDate),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeShort),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeLong),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatBoolean),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        ' Imposta le strutture di formattazione delle celle per la totale sheet
        FontId = eExcelCellStyleFont.FontTotalSheet
        ' The sheet total formats take positions 24 to 34.
        FillId = eExcelCellStyleFill.FillTotalSheet
        BorderId = eExcelCellStyleBorder.BorderTotalSheet
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatText),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
        }})
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })

        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber0Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber2Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatNumber5Group),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Right}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatDate),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeShort),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatTimeLong),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
            }
        })
        CellFormats1.Append(New OpenXmlElement() {New CellFormat() With {
            .FontId = FontId,
            .FillId = FillId,
            .BorderId = BorderId,
            .NumberFormatId = NumberFormatId + Convert.ToUInt32(eExcelCellStyleNumber.FormatBoolean),
            .Alignment = New Alignment() With {.Horizontal = HorizontalAlignmentValues.Left}
            }
        })

        ' The stylesheet children are appended in the order the schema requires: number formats,
        ' fonts, fills, borders, cell formats.
        StylesheetXls.Append(New OpenXmlElement() {NumberingFormats1})
        StylesheetXls.Append(New OpenXmlElement() {Fonts1})
        StylesheetXls.Append(New OpenXmlElement() {Fills1})
        StylesheetXls.Append(New OpenXmlElement() {Borders1})
        StylesheetXls.Append(New OpenXmlElement() {CellFormats1})
        Return StylesheetXls
    End Function

    ''' <summary>
    ''' Copies the template over FileName and appends one record per query row to Sheet1 through
    ''' ADO. Each column writes its FieldName value to the template field named FieldNameExcel, so
    ''' the template's first row must hold those names.
    ''' </summary>
    Sub ReportExcelAdoDbExecuteQuery(FileName As String, FileNameTemplate As String)
        m_QueryExcelAdoDbRowsCount = 0
        If File.Exists(FileName) Then
            File.Delete(FileName)
        End If
        File.Copy(FileNameTemplate, FileName)
        Dim ObjExcelCn As Object
        ObjExcelCn = CreateObject("ADODB.Connection")
        ' The file path is added to the prefix as Data Source.
        ObjExcelCn.Open(m_ConnectionStringExcelAdoDb & "Data Source=" & FileName & ";")
        Dim ObjExcelRs As Object
        ' Finally closes the workbook connection even when the query or a write fails.
        Try
        ObjExcelRs = CreateObject("ADODB.Recordset")
        ObjExcelRs.CursorLocation = 3
        ObjExcelRs.Open("SELECT * FROM [Sheet1$]", ObjExcelCn, 3, 3)
        Using SqlConn As New SqlConnection(GetConnectionString)
            SqlConn.Open()
            Using SqlCmd As SqlCommand = New SqlCommand(m_Query, SqlConn)
                SqlCmd.CommandType = CommandType.Text
                SqlCmd.CommandTimeout = m_CommandTimeout
                ' Controllo query
                Dim SqlDb As SqlDataReader
                SqlDb = SqlCmd.ExecuteReader
                Do While SqlDb.Read
                    m_QueryExcelAdoDbRowsCount += 1
                    ' Inserisce valori
                    ObjExcelRs.AddNew()
                    For I As Integer = 1 To m_Columns.Count
                        Dim Column As GoMailReportColumn
                        Column = m_Columns.Item(I)
                        Select Case Column.VarType
                            Case GoMailReportColumn.eVarType.VarNumeric
                                ' Numbers go in as read; dates, times and weeks go in as the same
                                ' text the HTML report shows.
                                ObjExcelRs(Column.FieldNameExcel) = SqlDb.Item(Column.FieldName)
                            Case GoMailReportColumn.eVarType.VarDate
                                ObjExcelRs(Column.FieldNameExcel) = GoDataToText(Convert.ToInt32(SqlDb.Item(Column.FieldName)))
                            Case GoMailReportColumn.eVarType.VarTimeShort
                                ObjExcelRs(Column.FieldNameExcel) = GoTimeShortToText(Convert.ToInt32(SqlDb.Item(Column.FieldName)))
                            Case GoMailReportColumn.eVarType.VarTimeLong
                                ObjExcelRs(Column.FieldNameExcel) = GoTimeLongToText(Convert.ToInt32(SqlDb.Item(Column.FieldName)))
                            Case GoMailReportColumn.eVarType.VarWeek
                                ObjExcelRs(Column.FieldNameExcel) = GoDataWeekToText(Convert.ToInt32(SqlDb.Item(Column.FieldName)))
                            Case GoMailReportColumn.eVarType.VarBool
                                ' Booleans become X or empty, unlike S in HTML and 1/0 in the Open
                                ' XML sheet.
                                ObjExcelRs(Column.FieldNameExcel) = IIf(SqlDb.Item(Column.FieldName), "X", "")
                            Case Else
                                ObjExcelRs(Column.FieldNameExcel) = SqlDb.Item(Column.FieldName).ToString
                        End Select
                        Column = Nothing
                    Next
                    ' Update writes the new record to the sheet before the next one is added.
                    ObjExcelRs.Update()
                Loop
                SqlDb.Close()
            End Using
        End Using
        Finally
            ObjExcelCn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The database clause is appended directly: "Server=x;" with DataBaseName Sales gives
    ''' "Server=x;Database=Sales;".
    ''' </summary>
    Private Function GetConnectionString() As String
        If m_DataBaseName <> "" Then
            Return m_ConnectionString & "Database=" & m_DataBaseName & ";"
        Else
            Return m_ConnectionString
        End If
    End Function

    ''' <summary>
    ''' Splits yyyyMMdd by integer division. A zero year becomes 1900 and a month or day out of
    ''' range becomes 1, so 0 gives day 1 of month 1 of 1900; DateSerial carries a day such as 31 in
    ''' a 30-day month into the next month.
    ''' </summary>
    Function GoDataToDate(Value As Integer) As Date
        Dim Anno, Mese, Giorno As Short
        Anno = Value \ 10000
        Mese = (Value - (Anno * 10000)) \ 100
        Giorno = Value - (Anno * 10000) - (Mese * 100)
        If Anno = 0 Then Anno = 1900
        If Mese < 1 Or Mese > 12 Then Mese = 1
        If Giorno < 1 Or Giorno > 31 Then Giorno = 1
        Return DateSerial(Anno, Mese, Giorno)
    End Function

    ''' <summary>
    ''' Inverse of GoDataToDate: formats the date as yyyyMMdd and reads the digits as one integer.
    ''' </summary>
    Function DateToGoData(Value As Date) As Integer
        Return Convert.ToInt32(Strings.Format(Value, "yyyyMMdd"))
    End Function

    Function GoDataToText(Value As Integer) As String
        Dim S As String
        ' Pads to eight digits with zeros so short values still split: 1231 becomes 00001231,
        ' shown as 31/12/0000 with a slash separator.
        S = Value.ToString.PadLeft(8).Replace(" ", "0")
        Return S.Substring(6, 2) & m_DateSeparator & S.Substring(4, 2) & m_DateSeparator & S.Substring(0, 4)
    End Function

    Function GoDataToAnno(Value As Integer) As Short
        Return Value \ 10000
    End Function

    Function GoDataToMese(Value As Integer) As Short
        Dim Anno As Short
        Anno = Value \ 10000
        Return (Value - (Anno * 10000)) \ 100
    End Function

    Function GoDataToGiorno(Value As Integer) As Short
        Dim Anno, Mese As Short
        Anno = Value \ 10000
        Mese = (Value - (Anno * 10000)) \ 100
        Return Value - (Anno * 10000) - (Mese * 100)
    End Function

    Function GoTimeShortToText(Value As Long) As String
        Dim S As String
        ' Pads with spaces, not zeros: 930 becomes " 930" and prints " 9:30", while 1745 prints
        ' 17:45.
        S = Value.ToString.PadLeft(4)
        Return S.Substring(0, 2) & m_TimeSeparator & S.Substring(2, 2)
    End Function

    Function GoTimeLongToText(Value As Long) As String
        Dim S As String
        ' Same split in three pairs: 93015 becomes " 93015" and prints " 9:30:15".
        S = Value.ToString.PadLeft(6)
        Return S.Substring(0, 2) & m_TimeSeparator & S.Substring(2, 2) & m_TimeSeparator & S.Substring(4, 2)
    End Function

    Function GoDataWeekToText(Value As Integer) As String
        Dim Anno, Settimana As Short
        ' The last four digits are the week and the rest the year, with no zero padding: 123405
        ' gives 1234/5.
        Anno = Value \ 10000
        Settimana = Value - (Anno * 10000)
        Return Anno.ToString & "/" & Settimana.ToString
    End Function

    Function NumberToText(Value As Decimal, NumberDecimals As Integer, NumberGroup As Boolean) As String
        Dim FormattedString As String
        ' Builds the pattern from the options: no grouping and 0 decimals give "##0", grouping and
        ' 3 decimals give "#,##0.000". Strings.Format then applies the current culture separators.
        FormattedString = IIf(NumberGroup, "#,", "") & "##0" & IIf(NumberDecimals <> 0, "." & New String("0", NumberDecimals), "")
        Return Strings.Format(Value, FormattedString)
    End Function

    ''' <summary>
    ''' Asks sp_GetDecimali for the number of decimals to use for a type char and a code, opening a
    ''' new connection on every call. It uses GetConnectionString, so m_ConnectionString
    ''' must end with ";" here too when DataBaseName is set.
    ''' </summary>
    Function GetDecimali(TpDecimali As String, JDecimali As String) As Integer
        Dim NDecimali As Integer = 0

        Using SqlConn As New SqlConnection(GetConnectionString)
            SqlConn.Open()
            Using SqlCmd As SqlCommand = New SqlCommand("sp_GetDecimali", SqlConn)
                With SqlCmd
                    .CommandType = CommandType.StoredProcedure

                    ' Sizes are one character and three characters; longer input text is cut to
                    ' the parameter size before it is sent.
                    .Parameters.Add("TpDecimali", SqlDbType.Char, 1)
                    .Parameters("TpDecimali").Direction = ParameterDirection.Input
                    .Parameters("TpDecimali").Value = TpDecimali

                    .Parameters.Add("JDecimali", SqlDbType.VarChar, 3)
                    .Parameters("JDecimali").Direction = ParameterDirection.Input
                    .Parameters("JDecimali").Value = JDecimali

                    .Parameters.Add("NDecimali", SqlDbType.SmallInt)
                    .Parameters("NDecimali").Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' The output parameter is read only after the procedure has run.
                    NDecimali = .Parameters("NDecimali").Value
                End With
            End Using
        End Using
        Return NDecimali
    End Function
End Class
