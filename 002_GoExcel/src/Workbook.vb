' Wraps one OpenXml spreadsheet package for COM callers. Create builds a new file and Open loads
' an existing one; each then builds a GoStyleSheet and a GoWorksheets that share the same
' SpreadsheetDocument. Close and SaveAs write the worksheets first, then the style sheet, then the
' workbook part (always in SaveAs, and in Close only on request), and then dispose the document.
' SaveAs then moves the working file to the target name. Each public method catches its errors and
' shows them in a message box instead of throwing.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

<ComClass(Workbook.ClassId, Workbook.InterfaceId, Workbook.EventsId)>
Public Class Workbook

#Region "Variables and ComClass definition"

    ' /*******************************************************************
    '   these GUIDs provide the COM identity for this class 
    '   and its COM interfaces. If you change them, existing 
    '   clients will no longer be able to access the class.
    ' *******************************************************************/
    Public Const ClassId As String = "ff161e5b-d45b-499c-9a5a-6da65a91ecf0"
    Public Const InterfaceId As String = "b07cd481-e018-494b-ac19-3594b76479c0"
    Public Const EventsId As String = "8a1ee744-1770-41ba-9b81-da26a233022d"

    Private m_XmlSpreadsheetDocument As SpreadsheetDocument = Nothing
    Private m_XlsStyleSheet As GoStyleSheet = Nothing
    Private m_XlsWorksheets As GoWorksheets = Nothing
    ''' <summary>
    ''' This is the working file path, which SaveAs copies from.
    ''' </summary>
    Private m_FileName As String = ""
    ''' <summary>
    ''' Guards Close and SaveAs so the document is saved and disposed at most once.
    ''' </summary>
    Private m_DocumentClosed As Boolean = False
    Private m_DocumentEditable As Boolean = False

#End Region
#Region "Methods"

    ''' <summary>
    ''' Without a file name, the document is built in a fresh temp file, and SaveAs later moves it
    ''' to the real name.
    ''' </summary>
    Public Sub Create(Optional FileName As String = "")
        Try

            m_DocumentEditable = True
            If String.IsNullOrEmpty(FileName) Then
                m_FileName = IO.Path.GetTempFileName()
            Else
                m_FileName = FileName
            End If

            ' Any file already at the path is deleted first, including the empty file that
            ' GetTempFileName creates.
            If (IO.File.Exists(m_FileName)) Then
                IO.File.Delete(m_FileName)
            End If
            m_XmlSpreadsheetDocument = SpreadsheetDocument.Create(m_FileName, SpreadsheetDocumentType.Workbook)
            Dim xmlWbp As WorkbookPart = m_XmlSpreadsheetDocument.AddWorkbookPart()
            xmlWbp.AddNewPart(Of WorkbookStylesPart)()
            xmlWbp.Workbook = New DocumentFormat.OpenXml.Spreadsheet.Workbook
            ' The Sheets element has to exist before AddWorksheet appends the first Sheet entry to
            ' it.
            xmlWbp.Workbook.AppendChild(Of Sheets)(New Sheets)

            ' The style sheet is built before the worksheets because GoWorksheets passes it on to
            ' each sheet.
            m_XlsStyleSheet = New GoStyleSheet
            m_XlsStyleSheet.AddReferences(m_XmlSpreadsheetDocument)

            m_XlsWorksheets = New GoWorksheets
            m_XlsWorksheets.AddReferences(m_XmlSpreadsheetDocument, m_XlsStyleSheet, DocumentEditable:=m_DocumentEditable)
            ' A new workbook starts with one sheet, as in Excel.
            m_XlsWorksheets.AddWorksheet(New Worksheet)

            m_DocumentClosed = False

        Catch ex As Exception
            MsgBox("Error module Create Workbook GoExcel: " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Me on success, or Nothing after the message box if opening fails. IsEditable goes
    ''' straight to SpreadsheetDocument.Open, so a read-only open is never written.
    ''' </summary>
    Public Function Open(ByVal FileName As String, Optional IsEditable As Boolean = False) As Workbook
        Try

            ' Only an editable document is written by Close and SaveAs.
            m_DocumentEditable = IsEditable
            m_FileName = FileName
            m_XmlSpreadsheetDocument = SpreadsheetDocument.Open(m_FileName, IsEditable)
            m_XlsStyleSheet = New GoStyleSheet
            m_XlsStyleSheet.AddReferences(m_XmlSpreadsheetDocument)

            m_XlsWorksheets = New GoWorksheets
            m_XlsWorksheets.AddReferences(m_XmlSpreadsheetDocument, m_XlsStyleSheet, DocumentEditable:=m_DocumentEditable)

            ' Each wrapper gets its XmlSheet before AddWorksheet, so AddWorksheet only lists it
            ' and creates no part. The name is copied while XmlSheet is still Nothing, so the
            ' setter only stores it.
            For Each xmlSheet As Sheet In m_XmlSpreadsheetDocument.WorkbookPart.Workbook.Sheets
                Dim xlsSheet As New Worksheet
                xlsSheet.Name = xmlSheet.Name
                xlsSheet.AddReferences(m_XmlSpreadsheetDocument, xmlSheet, m_XlsStyleSheet, DocumentEditable:=m_DocumentEditable)
                m_XlsWorksheets.AddWorksheet(xlsSheet)
            Next

            m_DocumentClosed = False

        Catch ex As Exception
            MsgBox("Error module Open Workbook GoExcel: " & Err.Description)
            Return Nothing
        End Try

        Return Me
    End Function

    ''' <summary>
    ''' SaveChanges is an Object for COM callers, and only a value equal to True triggers the
    ''' workbook save, as in Close(True). A second call does nothing because of m_DocumentClosed.
    ''' </summary>
    Public Sub Close(Optional SaveChanges As Object = Nothing)
        Try

            If Not m_DocumentClosed Then
                If m_DocumentEditable Then
                    ' The cells and the style sheet are saved for every editable document. The
                    ' workbook part is saved only when SaveChanges is True.
                    m_XlsWorksheets.Save()
                    m_XlsStyleSheet.Save()
                    If SaveChanges IsNot Nothing AndAlso SaveChanges = True Then
                        m_XmlSpreadsheetDocument.WorkbookPart.Workbook.Save()
                    End If
                End If
                ' The document is disposed whether or not it was editable, so the wrapper cannot
                ' be used afterwards.
                m_XmlSpreadsheetDocument.Dispose()
                m_DocumentClosed = True
            End If

        Catch ex As Exception
            MsgBox("Error module Close Workbook GoExcel: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for a read-only document. If the document is still open, it is fully saved and
    ''' disposed first, so no edits can follow SaveAs.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As String)
        Try

            If Not m_DocumentEditable Then
                Exit Sub
            End If

            If Not m_DocumentClosed Then
                m_XlsWorksheets.Save()
                m_XlsStyleSheet.Save()
                m_XmlSpreadsheetDocument.WorkbookPart.Workbook.Save()
                m_XmlSpreadsheetDocument.Dispose()
                m_DocumentClosed = True
            End If

            ' Names are compared case-insensitively. When they differ, the target is replaced by a
            ' copy of the working file, and the working file is then deleted, so Create() then
            ' SaveAs("a.xlsx") leaves only a.xlsx.
            If String.Compare(FileName, m_FileName, True) <> 0 Then
                If IO.File.Exists(FileName) Then
                    IO.File.Delete(FileName)
                End If
                IO.File.Copy(m_FileName, FileName)
                If IO.File.Exists(m_FileName) Then
                    IO.File.Delete(m_FileName)
                End If
            End If

        Catch ex As Exception
            MsgBox("Error module SaveAs Workbook GoExcel: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a temp-file workbook only on the first call; later calls return the same object
    ''' unchanged.
    ''' </summary>
    Public Function Add() As Workbook
        If m_XlsWorksheets Is Nothing Then
            Create()
        End If
        Return Me
    End Function

#End Region
#Region "Properties"

    Public ReadOnly Property Worksheets As GoWorksheets
        Get
            Return m_XlsWorksheets
        End Get
    End Property

#End Region
End Class
