' Stand-in for the COM classes ADODB.Connection and ADODB.Recordset (Microsoft ADO with the Excel
' OLE DB provider), which are not to be had here. CreateObject("ADODB.Connection") finds these
' classes by their ProgId. Only the members ReportExcelAdoDbExecuteQuery calls are here: the
' connection opens the workbook named by "Data Source=" and saves it on Close; the recordset opens
' "SELECT * FROM [Sheet$]", takes the header names of that sheet's first row, and AddNew/Update
' append one row under them. The work is done with DocumentFormat.OpenXml.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace ADODB

    <ProgId("ADODB.Connection")>
    Public Class Connection
        Friend Document As SpreadsheetDocument

        Public Sub Open(ConnectionString As String)
            Dim DataSource As Match = Regex.Match(ConnectionString, "Data Source=([^;]+)", RegexOptions.IgnoreCase)
            Document = SpreadsheetDocument.Open(DataSource.Groups(1).Value.Trim, True)
        End Sub

        Public Sub Close()
            Document.WorkbookPart.Workbook.Save()
            Document.Dispose()
            Document = Nothing
        End Sub
    End Class

    <ProgId("ADODB.Recordset")>
    Public Class Recordset
        Public Property CursorLocation As Integer
        Private m_SheetData As SheetData
        Private m_Columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private m_Values As Dictionary(Of String, Object)

        Public Sub Open(Source As String, ActiveConnection As Connection, CursorType As Integer, LockType As Integer)
            Dim WorkbookPart As WorkbookPart = ActiveConnection.Document.WorkbookPart
            Dim SheetName As String = Regex.Match(Source, "\[(.+)\$\]").Groups(1).Value
            Dim Sheet As Sheet = WorkbookPart.Workbook.Descendants(Of Sheet).First(Function(s) String.Compare(s.Name, SheetName, True) = 0)
            m_SheetData = DirectCast(WorkbookPart.GetPartById(Sheet.Id), WorksheetPart).Worksheet.GetFirstChild(Of SheetData)()
            ' La prima riga del foglio contiene i nomi dei campi
            For Each HeaderCell As Cell In m_SheetData.Elements(Of Row).First().Elements(Of Cell)()
                Dim Name As String = HeaderCell.InnerText
                If HeaderCell.DataType IsNot Nothing AndAlso HeaderCell.DataType.Value = CellValues.SharedString Then
                    Name = WorkbookPart.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem).ElementAt(CInt(Name)).InnerText
                End If
                If Name <> "" Then m_Columns(Name.Trim) = Regex.Replace(HeaderCell.CellReference.Value, "\d", "")
            Next
        End Sub

        Public Sub AddNew()
            m_Values = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Default Public Property Item(Name As String) As Object
            Get
                Return m_Values(Name)
            End Get
            Set(value As Object)
                If Not m_Columns.ContainsKey(Name) Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & Name)
                m_Values(Name) = value
            End Set
        End Property

        Public Sub Update()
            Dim RowIndex As UInteger = m_SheetData.Elements(Of Row).Max(Function(r) r.RowIndex.Value) + 1UI
            Dim NewRow As New Row() With {.RowIndex = RowIndex}
            For Each Column As KeyValuePair(Of String, String) In m_Columns.OrderBy(Function(c) c.Value.Length).ThenBy(Function(c) c.Value)
                If Not m_Values.ContainsKey(Column.Key) OrElse IsDBNull(m_Values(Column.Key)) OrElse m_Values(Column.Key) Is Nothing Then Continue For
                Dim Value As Object = m_Values(Column.Key)
                Dim NewCell As New Cell() With {.CellReference = Column.Value & RowIndex.ToString}
                If TypeOf Value Is String Then
                    NewCell.DataType = CellValues.InlineString
                    NewCell.InlineString = New InlineString(New Text(Value))
                Else
                    NewCell.CellValue = New CellValue(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                End If
                NewRow.Append(NewCell)
            Next
            m_SheetData.Append(NewRow)
        End Sub
    End Class

End Namespace
