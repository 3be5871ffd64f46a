' Collects the distinct fonts, fills, number formats and cell formats that cells use, and writes
' them out as the workbook's stylesheet. GetStyleIndex is called once per cell. It asks the
' private Get*Id helpers for each component index, and they append new entries on first sight. It
' then finds or adds the cell format that combines those indexes and returns that format's
' position. Save needs AddReferences to have supplied the document first. It prepends the default
' font, fills and border so that the offsets the helpers return line up.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml

#Region "ClassStyleSheet"

Public Class GoStyleSheet
    Dim m_XmlSpreadsheetDocument As SpreadsheetDocument
    Dim m_Fonts As New List(Of GoStyleSheetFont)
    Dim m_Fills As New List(Of GoStyleSheetFill)
    Dim m_Borders As New List(Of GoStyleSheetBorder)
    Dim m_NumberingFormats As New List(Of GoStyleSheetNumberFormat)
    Dim m_CellFormats As New List(Of GoStyleSheetCellFormat)
    ''' <summary>
    ''' List position i is written with id 164 + i, because ids below 164 are the SpreadsheetML
    ''' built-in formats. Example: the second distinct format gets id 165.
    ''' </summary>
    Dim m_CustomNumberFormatId As UInt32 = 164

    ''' <summary>
    ''' Horizontal alignment codes that cells carry. Save maps only Right and Center to their own
    ''' Open XML values and writes Left for every other code.
    ''' </summary>
    Private Enum eHorizontalAlignment
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
        xlHAlignCenter = -4108
        xlHAlignJustify = -4130
        xlHAlignDistributed = -4117
        xlHAlignGeneral = 1
        xlHAlignFill = 5
        xlHAlignCenterAcrossSelection = 7
    End Enum
    Sub New()
        'Ensure that the default CellFormat is on slot 0
        m_CellFormats.Add(New GoStyleSheetCellFormat)
    End Sub
    ''' <summary>
    ''' Must run before Save, which writes into this document's existing WorkbookStylesPart.
    ''' </summary>
    Sub AddReferences(ByRef XmlSpreadsheetDocument As SpreadsheetDocument)
        m_XmlSpreadsheetDocument = XmlSpreadsheetDocument
    End Sub
    ''' <summary>
    ''' Component ids are resolved first, since each call may grow its list. The cell formats are
    ''' then searched in order for the exact five-value combination, and the first match's position
    ''' is returned. With no match, a new format is appended and its position is returned, so a
    ''' repeated combination reuses that index.
    ''' </summary>
    Function GetStyleIndex(ByRef XlsCell As GoCell) As UInt32
        Dim FontId As Integer = GetFontId(XlsCell)
        Dim FillId As Integer = GetFillId(XlsCell)
        Dim BorderId As Integer = GetBorderId(XlsCell)
        Dim NumberFormatId As Integer = GetNumberFormatId(XlsCell)
        Dim HorizontalAlignment As Integer = XlsCell.HorizontalAlignment

        For i As Int16 = 0 To m_CellFormats.Count - 1
            If FontId = m_CellFormats(i).FontId And _
               FillId = m_CellFormats(i).FillId And _
               BorderId = m_CellFormats(i).BorderId And _
               NumberFormatId = m_CellFormats(i).NumberFormatId And _
               HorizontalAlignment = m_CellFormats(i).HorizontalAligment Then
                Return i
            End If
        Next
        'Matching CellFormat was not found create new
        m_CellFormats.Add(New GoStyleSheetCellFormat With {.FontId = FontId, .FillId = FillId, .BorderId = BorderId, .NumberFormatId = NumberFormatId, .HorizontalAligment = HorizontalAlignment})
        Return m_CellFormats.Count - 1

    End Function
    'Note: font index=0 is the default font
    Private Function GetFontId(ByRef XlsCell As GoCell) As Integer
        'If default font then return with 0
        If XlsCell.Font.Name.Length = 0 And XlsCell.Font.Size = 0 And _
            Not XlsCell.Font.Bold And Not XlsCell.Font.Italic And _
            Not XlsCell.Font.Underline And XlsCell.Font.Color = -1 Then
            ' Only an empty name, size 0, no flags and color -1 count as the default font at index
            ' 0.
            Return 0
        End If
        'Check if Font exists
        For i = 0 To m_Fonts.Count - 1
            ' Names are compared ignoring case, while size, flags and color must match exactly.
            If String.Compare(XlsCell.Font.Name, m_Fonts(i).FontName, True) = 0 And _
                XlsCell.Font.Size = m_Fonts(i).FontSize And _
                XlsCell.Font.Bold = m_Fonts(i).FontBold And _
                XlsCell.Font.Italic = m_Fonts(i).FontItalic And _
                XlsCell.Font.Underline = m_Fonts(i).FontUnderline And _
                XlsCell.Font.Color = m_Fonts(i).FontColor Then
                Return i + 1
            End If
        Next
        'Font was not found create new
        m_Fonts.Add(New GoStyleSheetFont With {.FontName = XlsCell.Font.Name, .FontSize = XlsCell.Font.Size, .FontBold = XlsCell.Font.Bold, .FontItalic = XlsCell.Font.Italic, .FontUnderline = XlsCell.Font.Underline, .FontColor = XlsCell.Font.Color})
        ' The new font sits at position Count - 1 but is written at Count, after the empty default
        ' Font. The first one added returns 1.
        Return m_Fonts.Count
    End Function

    'Note: fill index=0 and index=1 are default so fillid starts from 2
    Private Function GetFillId(ByRef XlsCell As GoCell) As Integer
        'If default fill then return with 0
        If XlsCell.Interior.Color = -1 Then
            ' A color of -1 maps to fill 0, the pattern-none fill that Save writes first.
            Return 0
        End If
        'Check if Fill exists
        For i = 0 To m_Fills.Count - 1
            If XlsCell.Interior.Color = m_Fills(i).ForegroundColor Then
                Return i + 2
            End If
        Next
        'Fill was not found create new
        m_Fills.Add(New GoStyleSheetFill With {.ForegroundColor = XlsCell.Interior.Color})
        ' The offset of 2 skips the None and Gray125 fills. The first stored color returns 2 and
        ' the next distinct one returns 3.
        Return m_Fills.Count + 1
    End Function

    ''' <summary>
    ''' Returns 0 for every cell, which is the empty Border that Save appends first.
    ''' </summary>
    Private Function GetBorderId(ByRef XlsCell As GoCell) As Integer
        'if default Border then return with 0
        Return 0
    End Function

    ''' <summary>
    ''' Returns -1 for no format, which tells Save to leave the id unset. Otherwise it returns the
    ''' 0-based list position, which Save shifts by 164. Formats that differ only in case share one
    ''' entry.
    ''' </summary>
    Private Function GetNumberFormatId(ByRef XlsCell As GoCell) As Integer
        If XlsCell.NumberFormat.Length = 0 Then
            Return -1
        End If
        'Check if number format exists
        For i = 0 To m_NumberingFormats.Count - 1
            If String.Compare(XlsCell.NumberFormat, m_NumberingFormats(i).NumberFormat, True) = 0 Then
                Return i
            End If
        Next
        'Numerformat was not found create new
        m_NumberingFormats.Add(New GoStyleSheetNumberFormat With {.NumberFormat = XlsCell.NumberFormat})
        Return m_NumberingFormats.Count - 1
    End Function
    
    ''' <summary>
    ''' Rebuilds the whole stylesheet from the lists and replaces the existing one. Any exception,
    ''' such as a missing document or styles part, is shown in a message box and not rethrown.
    ''' </summary>
    Sub Save()
        Try
            Dim StylesheetPart As Stylesheet
            Dim FontsElement As Fonts
            Dim FillsElement As Fills
            Dim BordersElement As Borders
            Dim NumberingFormatsElement As NumberingFormats
            Dim CellFormatsElement As CellFormats
            'Initialise the different sections of Stylesheet
            StylesheetPart = New Stylesheet
            FontsElement = New Fonts
            FillsElement = New Fills
            BordersElement = New Borders
            NumberingFormatsElement = New NumberingFormats
            CellFormatsElement = New CellFormats

            'Fonts are added as 1-based indexes because font index=0 is the default font
            FontsElement.Append(New Font())
            'Fills are added as 2-based indexes because fill index=0 and index=1 are default fills
            FillsElement.Append(New Fill(New PatternFill() With {.PatternType = PatternValues.None}))
            FillsElement.Append(New Fill(New PatternFill() With {.PatternType = PatternValues.Gray125}))
            '(Not implemented BorderId) Border id as 1-based index
            BordersElement.Append(New Border())

            For Each StyleSheetFont As GoStyleSheetFont In m_Fonts
                Dim Font As New Font
                ' Length converts to Boolean, so an empty name writes no FontName. Likewise, size
                ' 0 writes no FontSize.
                If StyleSheetFont.FontName.Length Then Font.FontName = New FontName With {.Val = StyleSheetFont.FontName}
                If Not StyleSheetFont.FontSize = 0 Then Font.FontSize = New FontSize With {.Val = StyleSheetFont.FontSize}
                If StyleSheetFont.FontBold Then Font.Bold = New Bold With {.Val = True}
                If StyleSheetFont.FontItalic Then Font.Italic = New Italic With {.Val = True}
                If StyleSheetFont.FontUnderline Then Font.Underline = New Underline With {.Val = UnderlineValues.Single}
                If StyleSheetFont.FontColor <> -1 Then Font.Color = New Color With {.Rgb = GetHexColor(StyleSheetFont.FontColor)}
                FontsElement.Append(Font)
            Next

            For Each StyleSheetFill As GoStyleSheetFill In m_Fills
                Dim PatternFillElement As New PatternFill With {.PatternType = PatternValues.Solid}
                PatternFillElement.Append(New ForegroundColor() With {.Rgb = GetHexColor(StyleSheetFill.ForegroundColor)})
                FillsElement.Append(New Fill(PatternFillElement))
            Next

            For Each StyleSheetBorder As GoStyleSheetBorder In m_Borders
                Dim BorderElement As New Border
                Dim Style As BorderStyleValues = BorderStyleValues.Thick
                ' A border with no color is appended empty. A border with a color gets thick lines
                ' on all four sides in that color, converted through GetHexColor.
                If Not StyleSheetBorder.BorderColor Is Nothing Then
                    Dim BorderRGB As HexBinaryValue = GetHexColor(StyleSheetBorder.BorderColor)
                    With BorderElement
                        .LeftBorder = New LeftBorder(New Color() With {.Auto = True, .Rgb = BorderRGB}) With {.Style = Style}
                        .RightBorder = New RightBorder(New Color() With {.Auto = True, .Rgb = BorderRGB}) With {.Style = Style}
                        .TopBorder = New TopBorder(New Color() With {.Auto = True, .Rgb = BorderRGB}) With {.Style = Style}
                        .BottomBorder = New BottomBorder(New Color() With {.Auto = True, .Rgb = BorderRGB}) With {.Style = Style}
                        .DiagonalBorder = New DiagonalBorder()
                    End With
                End If
                BordersElement.Append(BorderElement)
            Next

            For i As Integer = 0 To m_NumberingFormats.Count - 1
                Dim NumberingFormatElement As New NumberingFormat
                ' build the NumberingFormat element
                NumberingFormatElement.NumberFormatId = m_CustomNumberFormatId + i
                NumberingFormatElement.FormatCode = StringValue.FromString(m_NumberingFormats(i).NumberFormat)
                ' add the new NumberingFormat to the NumberingFormats element
                NumberingFormatsElement.Append(NumberingFormatElement)
            Next


            ' iterate through the list of GoStyleSheetCellFormat objects.
            ' for each one, create a new CellFormat item and add it to the
            ' CellFormats element.
            For Each StyleSheetCellFormat As GoStyleSheetCellFormat In  m_CellFormats
                Dim CellFormatElement As New CellFormat
                ' Every cell format wraps text and centers vertically. Horizontal alignment starts
                ' as Left.
                Dim AlignmentElement As New DocumentFormat.OpenXml.Spreadsheet.Alignment With {.WrapText = True, .Horizontal = HorizontalAlignmentValues.Left, .Vertical = VerticalAlignmentValues.Center}
                If Not StyleSheetCellFormat.HorizontalAligment = eHorizontalAlignment.xlHAlignLeft Then
                    Select Case StyleSheetCellFormat.HorizontalAligment
                        Case eHorizontalAlignment.xlHAlignRight
                            AlignmentElement.Horizontal = HorizontalAlignmentValues.Right
                        Case eHorizontalAlignment.xlHAlignCenter
                            AlignmentElement.Horizontal = HorizontalAlignmentValues.Center
                        Case Else
                            AlignmentElement.Horizontal = HorizontalAlignmentValues.Left
                    End Select
                End If

                'build the CellFormat element with values from our GoStyleSheetCellFormat object
                With CellFormatElement
                    .FontId = StyleSheetCellFormat.FontId
                    .FillId = StyleSheetCellFormat.FillId
                    .BorderId = StyleSheetCellFormat.BorderId
                    .Alignment = AlignmentElement
                    ' Example: stored id 0 is written as 164, while -1 leaves the attribute off.
                    If Not StyleSheetCellFormat.NumberFormatId = -1 Then .NumberFormatId = StyleSheetCellFormat.NumberFormatId + m_CustomNumberFormatId
                End With
                CellFormatsElement.Append(CellFormatElement)
            Next
            'Append all the sections to the StylesheetPart
            With StylesheetPart
                ' Appended in the schema's required order (numFmts, fonts, fills, borders,
                ' cellXfs), and an empty numFmts is omitted.
                If NumberingFormatsElement.HasChildren Then .Append(NumberingFormatsElement)
                .Append(FontsElement)
                .Append(FillsElement)
                .Append(BordersElement)
                .Append(CellFormatsElement)
            End With
            ' Each Save writes every style gathered so far, replacing the previous stylesheet.
            m_XmlSpreadsheetDocument.WorkbookPart.WorkbookStylesPart.Stylesheet = StylesheetPart
            m_XmlSpreadsheetDocument.WorkbookPart.WorkbookStylesPart.Stylesheet.Save()
        Catch ex As Exception
            MsgBox("Error module Save GoStyleSheet GoExcel: " & Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Turns a packed integer into an RRGGBB string, where the low byte is red. Example: 255 gives
    ''' Blue 0, remainder 255 and Green 0, so the result is FF0000. 16711680 gives Blue 255, so the
    ''' result is 0000FF.
    ''' </summary>
    Private Function GetHexColor(ByVal Value As Integer) As HexBinaryValue
        Dim Green As Integer = 0
        Dim Blue As Integer = 0
        If Value = -1 Then Return HexBinaryValue.FromString("000000")

        Dim BGR As Integer = Value
        Blue = Int(BGR / &H10000)
        Dim remainder As Integer = BGR - Blue * 65536
        Green = Int(remainder / &H100)
        ' Hex drops leading zeros, so each byte is padded with spaces that are then replaced by 0.
        ' Example: 5 becomes 05.
        Dim RGBString As String = Hex(remainder - Green * 256).PadLeft(2).Replace(" ", "0") & _
                                    Hex(Green).PadLeft(2).Replace(" ", "0") & _
                                    Hex(Blue).PadLeft(2).Replace(" ", "0")
        Return HexBinaryValue.FromString(RGBString)
    End Function
End Class

#End Region
