' Wraps one worksheet: its name, its Sheet element in the workbook, the shared style sheet, a
' column list that grows on demand and a list of rows of cells. AddReferences ties the wrapper to
' the document and calls LoadCells when a Sheet element is given. Once that element exists,
' changes to Name are copied onto it. Columns and Cells accept a column either as a 1-based number
' or as a letter name such as "AB", and two helpers convert between the two forms.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

<ComClass(Worksheet.ClassId, Worksheet.InterfaceId, Worksheet.EventsId)>
Partial Public Class Worksheet

#Region "Variables and ComClass definition"

    ' /*******************************************************************
    '   these GUIDs provide the COM identity for this class 
    '   and its COM interfaces. If you change them, existing 
    '   clients will no longer be able to access the class.
    ' *******************************************************************/
    Public Const ClassId As String = "6a7619bc-8ef0-476b-bd84-bf89b5937d1a"
    Public Const InterfaceId As String = "21982d44-238e-40dd-953c-b43c4831124e"
    Public Const EventsId As String = "5b02844b-3cb5-4a72-b97f-a2874c07603c"

    Private m_XmlSpreadsheetDocument As SpreadsheetDocument
    Private m_XmlSheet As Sheet
    Private m_XlsStyleSheet As GoStyleSheet
    ''' <summary>
    ''' Index 0 holds column 1 (A), and GetColumn pads the list as needed.
    ''' </summary>
    Private m_XlsColumns As New List(Of GoColumn)
    Private m_XlsRows As New List(Of List(Of GoCell))
    Private m_Name As String = ""
    Private m_DocumentEditable As Boolean

#End Region
#Region "Methods"

    ''' <summary>
    ''' Called by GoWorksheets.AddWorksheet for new sheets and by Workbook.Open for existing ones.
    ''' When XmlSheet is Nothing, LoadCells is not called.
    ''' </summary>
    Public Sub AddReferences(ByRef XmlSpreadsheetDocument As SpreadsheetDocument,
                             XmlSheet As Sheet,
                             ByRef XlsStyleSheet As GoStyleSheet,
                             DocumentEditable As Boolean)
        m_XmlSpreadsheetDocument = XmlSpreadsheetDocument
        m_XmlSheet = XmlSheet
        m_XlsStyleSheet = XlsStyleSheet
        m_DocumentEditable = DocumentEditable
        If Not m_XmlSheet Is Nothing Then LoadCells()
    End Sub

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            ' Before AddReferences the name is only stored here; AddWorksheet then reads it to
            ' name the new Sheet element.
            If Not m_XmlSheet Is Nothing Then
                m_XmlSheet.Name = Name
            End If
        End Set
    End Property

    ''' <summary>
    ''' A number or a letter name chooses the column, and the list is padded with new GoColumn
    ''' objects up to that index. For example, "C" on an empty list adds three and returns the
    ''' third. An index of 0 fails at Item(-1).
    ''' </summary>
    Private Function GetColumn(ColumnName) As GoColumn

        Dim ColumnNameAsString = ""
        Dim ColumnIndex As Integer = 0

        If IsNumeric(ColumnName) Then
            ColumnNameAsString = GetCellNameFromIndex(Convert.ToInt32(ColumnName))
            ColumnIndex = Convert.ToInt32(ColumnName)
        Else
            ColumnNameAsString = ColumnName
            ColumnIndex = GetCellIndexFromName(ColumnNameAsString)
        End If

        Dim Count As Integer = m_XlsColumns.Count()
        If (ColumnIndex > Count) Then
            For i = 1 To ColumnIndex - Count
                m_XlsColumns.Add(New GoColumn)
            Next
        End If

        Return m_XlsColumns.Item(ColumnIndex - 1)

    End Function

    ''' <summary>
    ''' Reads the letters as base-26 digits with A = 1, so "AB" gives 1 * 26 + 2 = 28 and "Z" gives
    ''' 26.
    ''' </summary>
    Private Function GetCellIndexFromName(ByVal CellName As String) As Integer
        Dim iSum As Integer = 0
        Dim iLen As Integer = CellName.Length - 1
        For i = 0 To iLen
            iSum += (Asc(CellName.Substring(i, 1).ToUpper()) - 64) * System.Math.Pow(26, iLen - i)
        Next
        Return iSum
    End Function

    ''' <summary>
    ''' Inverse of GetCellIndexFromName. For 28: n = 1 gives "B", then (28 - 1) / 26 = 1.04 is
    ''' stored as 1; next n = 0 gives "A", so the result is "AB". Because index minus n is always
    ''' one more than a multiple of 26, the quotient rounds down exactly, and 26 gives "Z" rather
    ''' than "AZ".
    ''' </summary>
    Private Function GetCellNameFromIndex(ByVal CellIndex As Integer) As String
        Dim iCellIndex As Integer = CellIndex
        Dim sCellName As String = ""
        While (iCellIndex > 0)
            Dim n As Integer = (iCellIndex - 1) Mod 26
            sCellName = Convert.ToChar(65 + n).ToString() & sCellName
            iCellIndex = (iCellIndex - n) / 26
        End While
        Return sCellName
    End Function

#End Region
#Region "Properties"

    ''' <summary>
    ''' The row is a number, while the column may be a number or a letter name; both are passed
    ''' unchanged to GetCell.
    ''' </summary>
    Public ReadOnly Property Cells(RowIndex As Integer, ColumnIndex As Object) As GoCell
        Get
            Return GetCell(RowIndex, ColumnIndex)
        End Get
    End Property

    ''' <summary>
    ''' Grows the column list the same way GetColumn does, so reading a far column adds every column
    ''' before it.
    ''' </summary>
    Public ReadOnly Property Columns(ColumnIndex) As GoColumn
        Get
            Return GetColumn(ColumnIndex)
        End Get
    End Property


#End Region
End Class
