Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class Worksheet

#Region "Methods"

    ''' <summary>
    ''' Cells are 1-based and created on demand, like the columns. The column is a number or
    ''' letters, e.g. 3 or "C".
    ''' </summary>
    Private Function GetCell(RowIndex As Integer, ColumnIndex As Object) As GoCell

        Dim iColumnIndex As Integer
        If IsNumeric(ColumnIndex) Then
            iColumnIndex = Convert.ToInt32(ColumnIndex)
        Else
            iColumnIndex = GetCellIndexFromName(ColumnIndex)
        End If

        While m_XlsRows.Count < RowIndex
            m_XlsRows.Add(New List(Of GoCell))
        End While
        Dim XlsRow As List(Of GoCell) = m_XlsRows.Item(RowIndex - 1)
        While XlsRow.Count < iColumnIndex
            XlsRow.Add(New GoCell)
        End While

        Return XlsRow.Item(iColumnIndex - 1)

    End Function

    ''' <summary>
    ''' The sheet attached by AddReferences; Nothing until then.
    ''' </summary>
    Friend ReadOnly Property XmlSheet As Sheet
        Get
            Return m_XmlSheet
        End Get
    End Property

    Private Function GetXmlWorksheetPart() As WorksheetPart
        Return DirectCast(m_XmlSpreadsheetDocument.WorkbookPart.GetPartById(m_XmlSheet.Id), WorksheetPart)
    End Function

    ''' <summary>
    ''' Reads the values of the attached sheet's cells into the cell list. Strings come back as
    ''' String, booleans as Boolean, numbers (dates too) as Double.
    ''' </summary>
    Private Sub LoadCells()
        Dim XmlSheetData As SheetData = GetXmlWorksheetPart().Worksheet.GetFirstChild(Of SheetData)()
        If XmlSheetData Is Nothing Then Exit Sub
        Dim XmlSharedStrings As SharedStringTablePart = m_XmlSpreadsheetDocument.WorkbookPart.SharedStringTablePart

        For Each XmlCell As Cell In XmlSheetData.Descendants(Of Cell)()
            Dim CellReference As String = XmlCell.CellReference.Value
            Dim ColumnName As String = New String(CellReference.TakeWhile(Function(c) Char.IsLetter(c)).ToArray())
            Dim XlsCell As GoCell = GetCell(CInt(CellReference.Substring(ColumnName.Length)), ColumnName)
            Dim Text As String = If(XmlCell.CellValue Is Nothing, Nothing, XmlCell.CellValue.Text)

            If XmlCell.DataType Is Nothing OrElse XmlCell.DataType.Value = CellValues.Number Then
                If Text IsNot Nothing Then XlsCell.Value = Double.Parse(Text, Globalization.CultureInfo.InvariantCulture)
            ElseIf XmlCell.DataType.Value = CellValues.SharedString Then
                XlsCell.Value = XmlSharedStrings.SharedStringTable.ElementAt(CInt(Text)).InnerText
            ElseIf XmlCell.DataType.Value = CellValues.InlineString Then
                XlsCell.Value = XmlCell.InlineString.InnerText
            ElseIf XmlCell.DataType.Value = CellValues.Boolean Then
                XlsCell.Value = (Text = "1")
            Else
                XlsCell.Value = Text
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the cells into the sheet's data, replacing what it held, and the widths of the
    ''' columns set to Autofit. Must run before the style sheet is saved, because each cell takes
    ''' its style index from GoStyleSheet.GetStyleIndex.
    ''' </summary>
    Friend Sub Save()
        Dim XmlWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = GetXmlWorksheetPart().Worksheet
        Dim XmlSheetData As New SheetData
        Dim ColumnWidths As New Dictionary(Of Integer, Integer)

        For r As Integer = 1 To m_XlsRows.Count
            Dim XmlRow As New Row With {.RowIndex = r}
            For c As Integer = 1 To m_XlsRows(r - 1).Count
                Dim XlsCell As GoCell = m_XlsRows(r - 1)(c - 1)
                Dim StyleIndex As UInt32 = m_XlsStyleSheet.GetStyleIndex(XlsCell)
                Dim Value As Object = XlsCell.Value
                If IsDBNull(Value) Then Value = Nothing
                ' Cells made only to reach a later one are left out.
                If Value Is Nothing And StyleIndex = 0 Then Continue For

                Dim XmlCell As New Cell With {.CellReference = GetCellNameFromIndex(c) & r, .StyleIndex = StyleIndex}
                If TypeOf Value Is String Then
                    XmlCell.DataType = CellValues.InlineString
                    XmlCell.InlineString = New InlineString(New Text(Value))
                ElseIf TypeOf Value Is Boolean Then
                    XmlCell.DataType = CellValues.Boolean
                    XmlCell.CellValue = New CellValue(If(Value, "1", "0"))
                ElseIf TypeOf Value Is Date Then
                    XmlCell.CellValue = New CellValue(CDate(Value).ToOADate().ToString(Globalization.CultureInfo.InvariantCulture))
                ElseIf Value IsNot Nothing Then
                    XmlCell.CellValue = New CellValue(Convert.ToDouble(Value).ToString(Globalization.CultureInfo.InvariantCulture))
                End If
                XmlRow.Append(XmlCell)

                If Value IsNot Nothing AndAlso c <= m_XlsColumns.Count AndAlso m_XlsColumns(c - 1).GetAutofit Then
                    Dim Width As Integer = CStr(Value).Length + 2
                    If Not ColumnWidths.ContainsKey(c) OrElse ColumnWidths(c) < Width Then ColumnWidths(c) = Width
                End If
            Next
            If XmlRow.HasChildren Then XmlSheetData.Append(XmlRow)
        Next

        ' The schema puts cols right before sheetData.
        Dim XmlOldSheetData As SheetData = XmlWorksheet.GetFirstChild(Of SheetData)()
        XmlWorksheet.RemoveAllChildren(Of DocumentFormat.OpenXml.Spreadsheet.Columns)()
        If ColumnWidths.Count > 0 Then
            Dim XmlColumns As New DocumentFormat.OpenXml.Spreadsheet.Columns
            For Each c As Integer In ColumnWidths.Keys.OrderBy(Function(k) k)
                XmlColumns.Append(New Column With {.Min = c, .Max = c, .Width = ColumnWidths(c), .BestFit = True, .CustomWidth = True})
            Next
            XmlWorksheet.InsertBefore(XmlColumns, XmlOldSheetData)
        End If
        XmlWorksheet.ReplaceChild(XmlSheetData, XmlOldSheetData)
        XmlWorksheet.Save()
    End Sub

#End Region
End Class
