' Keeps a workbook's ordered list of Worksheet wrappers, together with the shared document, style
' sheet and editable flag that new sheets are given. AddReferences must run before AddWorksheet
' creates a sheet, because that path reads the workbook part of the stored document. Item and
' Delete take either a 1-based position or a case-insensitive sheet name. Save passes through the
' list in order and calls each sheet's Save.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
<ComClass(GoWorksheets.ClassId, GoWorksheets.InterfaceId, GoWorksheets.EventsId)>
Public Class GoWorksheets

#Region "Variables and ComClass definition"

    ' /*******************************************************************
    '   these GUIDs provide the COM identity for this class 
    '   and its COM interfaces. If you change them, existing 
    '   clients will no longer be able to access the class.
    ' *******************************************************************/
    Public Const ClassId As String = "36ff4ce6-0b26-4346-b8a9-9d259904798b"
    Public Const InterfaceId As String = "955f217a-fc24-45eb-92f9-f0c74ffd7764"
    Public Const EventsId As String = "f6209c5c-3ef8-4b00-b30a-34415c6a9fb8"

    Private m_XmlSpreadsheetDocument As SpreadsheetDocument = Nothing
    Private m_XlsStyleSheet As GoStyleSheet = Nothing
    ''' <summary>
    ''' List order is the order of AddWorksheet calls, and positions used by Item and Delete are
    ''' 1-based into it.
    ''' </summary>
    Private m_XlsWorksheets As New List(Of Worksheet)
    Private m_DocumentEditable As Boolean

#End Region
#Region "Methods"

    ''' <summary>
    ''' The same document and style sheet are handed on to every sheet that AddWorksheet creates, so
    ''' all sheets share one style sheet.
    ''' </summary>
    Public Sub AddReferences(ByRef XmlSpreadsheetDocument As SpreadsheetDocument,
                             ByRef XlsStyleSheet As GoStyleSheet,
                             DocumentEditable As Boolean)
        m_XmlSpreadsheetDocument = XmlSpreadsheetDocument
        m_XlsStyleSheet = XlsStyleSheet
        m_DocumentEditable = DocumentEditable
    End Sub

    ''' <summary>
    ''' A numeric index, including a numeric string, is a 1-based position; 0 or Count + 1 returns
    ''' the first sheet instead of failing. Otherwise the first case-insensitive name match is
    ''' returned, else the first sheet. With an empty list the fallback Item(0) throws.
    ''' </summary>
    Public ReadOnly Property Item(index) As Worksheet
        Get
            If IsNumeric(index) Then
                Dim i As Integer = index
                If (i >= 1 And i <= m_XlsWorksheets.Count()) Then
                    Return m_XlsWorksheets.Item(i - 1)
                Else
                    Return m_XlsWorksheets.Item(0)
                End If

            Else
                For Each xlsSheet As Worksheet In m_XlsWorksheets
                    If String.Compare(xlsSheet.Name, index.ToString, True) = 0 Then
                        Return xlsSheet
                    End If
                Next
                Return m_XlsWorksheets.Item(0)
            End If

        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_XlsWorksheets.Count()
        End Get
    End Property

    ''' <summary>
    ''' A numeric index is a 1-based position, and unlike Item, an out-of-range value throws from
    ''' RemoveAt. A name removes only the first match and does nothing when none matches. Only this
    ''' list changes; the document's Sheet entry is left as it is.
    ''' </summary>
    Public Sub Delete(index)
        If IsNumeric(index) Then
            m_XlsWorksheets.RemoveAt(Convert.ToInt32(index) - 1)
            Exit Sub
        End If

        For Each xlsSheet As Worksheet In m_XlsWorksheets
            If String.Compare(xlsSheet.Name, index.ToString, True) = 0 Then
                m_XlsWorksheets.Remove(xlsSheet)
                ' Leaving the loop right after Remove keeps the For Each from stepping over a list
                ' it has just changed.
                Exit For
            End If
        Next

    End Sub

    Public Sub AddWorksheet(Worksheet As Worksheet)
        ' A new sheet, not yet in the document, gets its part and its entry in the Sheets list.
        If Worksheet.XmlSheet Is Nothing Then
            Dim XmlWorkbookPart As WorkbookPart = m_XmlSpreadsheetDocument.WorkbookPart
            Dim XmlWorksheetPart As WorksheetPart = XmlWorkbookPart.AddNewPart(Of WorksheetPart)()
            XmlWorksheetPart.Worksheet = New DocumentFormat.OpenXml.Spreadsheet.Worksheet(New SheetData())
            Dim XmlSheets As Sheets = XmlWorkbookPart.Workbook.Sheets
            ' The new id is one more than the largest existing id: ids 1 and 3 give 4, and no
            ' sheets give 1.
            Dim SheetId As UInt32 = XmlSheets.Elements(Of Sheet)().Select(Function(s) s.SheetId.Value).DefaultIfEmpty(0UI).Max() + 1UI
            ' The name is set while the wrapper has no XmlSheet yet, so the Name setter only
            ' stores it.
            If Worksheet.Name.Length = 0 Then Worksheet.Name = "Sheet" & SheetId
            ' The relationship id from GetIdOfPart links the Sheet entry to the new worksheet
            ' part.
            Dim XmlSheet As New Sheet With {.Id = XmlWorkbookPart.GetIdOfPart(XmlWorksheetPart), .SheetId = SheetId, .Name = Worksheet.Name}
            XmlSheets.Append(XmlSheet)
            Worksheet.AddReferences(m_XmlSpreadsheetDocument, XmlSheet, m_XlsStyleSheet, m_DocumentEditable)
        End If
        ' Sheets that already have an XmlSheet, as Open passes them, skip the block above and are
        ' only listed.
        m_XlsWorksheets.Add(Worksheet)
    End Sub

    ''' <summary>
    ''' Writes every sheet's cells; Workbook calls it before saving the style sheet.
    ''' </summary>
    Friend Sub Save()
        For Each xlsSheet As Worksheet In m_XlsWorksheets
            xlsSheet.Save()
        Next
    End Sub

#End Region
End Class
