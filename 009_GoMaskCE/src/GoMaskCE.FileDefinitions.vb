' Builds the mask's pages, controls and grid columns from an XML definition file in a Forms folder
' next to the running assembly, and records the current culture's number and date separators.
' ReadFileDefinitions reads the file node by node. GOMASKCE and TABPAGE elements become pages in
' m_ControlsPage, and GRIDCOLUMN elements become columns of the most recently added control. An
' EXIT element ends reading, and every other element becomes a control appended to m_Controls.
' Results depend on the order of elements and of attributes within an element. After parsing, each
' control's value is reset to a default, and each page records the lowest and highest control
' index that belongs to it.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Globalization

Imports System.Math
Imports System.Drawing.Color
Imports System.Windows.Forms.DataGrid.HitTestType


Partial Public Class GoMaskCE
    Inherits System.Windows.Forms.UserControl

#Region " File Definizioni "
    ''' <summary>
    ''' Folder holding the executing assembly; the definition file is read from its Forms subfolder.
    ''' </summary>
    Private m_PathApp As String
    Private m_DecimalSeparator As Char
    Private m_GroupSeparator As Char
    Private m_DateSeparator As Char
    Private m_NegativeSign As Char
    ''' <summary>
    ''' File name of the XML definition, relative to the Forms subfolder; it must be set before
    ''' ReadFileDefinitions runs.
    ''' </summary>
    Private m_FileDef As String
    ''' <summary>
    ''' Compared exactly, and case-sensitively, with "IT" and "EN" to choose the localized
    ''' TEXTIT/TEXTEN and LABELTEXTIT/LABELTEXTEN attributes; any other value leaves only the plain
    ''' TEXT and LABELTEXT values in effect.
    ''' </summary>
    Private m_Language As String
    ''' <summary>
    ''' Pages keyed by name; each control finds its page here through its PAGE value, and a lookup
    ''' with a key that is not present makes the Collection throw.
    ''' </summary>
    Private m_ControlsPage As Collection
    ''' <summary>
    ''' Distinct search keys, each stored under itself as key so Contains can detect a key that is
    ''' already present before Add.
    ''' </summary>
    Private m_SearchKeys As Collection

    ''' <summary>
    ''' Reads the whole definition in one forward pass, then runs a second pass over m_Controls to
    ''' reset values and fix page index ranges. m_ControlsPage and m_SearchKeys must already exist,
    ''' because they are only added to here. A malformed number, a column value without a comma or a
    ''' page name not yet defined raises an exception out of the method after the Finally closes the
    ''' reader; pages and controls added before the failure stay in their collections.
    ''' </summary>
    Public Sub ReadFileDefinitions()
        'Leggo i files xml associati al link

        Dim myControl As GoControlCE
        ' Grid that receives the current GRIDCOLUMN; it is fetched again for each column element.
        Dim myControlGrid As GoControlCE
        Dim objNewControlPage As GoControlPageCE
        Dim objNewControlGridColumn As GoControlGridColumnCE

        ' Declared once for the whole loop, so it keeps its value between elements; an element
        ' name not matched below reuses the previous control's type, or the enum's default value
        ' for the first control.
        Dim myControlType As eControlType
        Dim myForm As GoControlCE

        Dim xmlReader As XmlTextReader
        Dim valName As String

        'Leggo il percorso dell'applicazione
        m_PathApp = Path.GetDirectoryName(New Uri([Assembly].GetExecutingAssembly.GetName.CodeBase).LocalPath)
        ' Separators come from the culture current at call time; CChar keeps only the first
        ' character of each separator string.
        m_DecimalSeparator = CChar(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        m_GroupSeparator = CChar(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
        m_DateSeparator = CChar(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
        m_NegativeSign = CChar(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NegativeSign)

        ' Resolves to <assembly folder>\Forms\<m_FileDef>; if m_FileDef is an absolute path,
        ' Path.Combine returns it unchanged and the Forms folder is bypassed.
        xmlReader = New XmlTextReader(System.IO.Path.Combine(System.IO.Path.Combine(m_PathApp, "Forms"), m_FileDef))
        Try
        ' With no resolver, the reader does not fetch external DTDs or entities named in the file;
        ' this sits inside Try so the reader is closed even if it throws.
        xmlReader.XmlResolver = Nothing

        ' Only Element nodes are acted on, so end tags, text and comments are skipped; nesting is
        ' not tracked, which means a GRIDCOLUMN is tied to its grid only by its position in the
        ' file.
        While xmlReader.Read()

            Select Case xmlReader.NodeType
                Case XmlNodeType.Element
                    ' Upper-casing makes element names case-insensitive: <TabPage> and <TABPAGE>
                    ' are handled the same way.
                    valName = xmlReader.Name.ToUpper

                    Select Case valName
                        Case "EXIT"
                            ' Stops reading at once and ignores all later elements; the Finally
                            ' still closes the reader and the reset pass below still runs over the
                            ' controls read so far.
                            Exit While

                        ' Page built from the root element: only the column layout attributes are
                        ' read and no NAME, so it is added under whatever Name a new
                        ' GoControlPageCE starts with.
                        Case "GOMASKCE"
                            'Creo una nuova pagina
                            objNewControlPage = New GoControlPageCE
                            With objNewControlPage
                                ' MoveToNextAttribute visits the attributes in file order and
                                ' returns False after the last one, so when an attribute is
                                ' repeated or two attributes set the same property, the last one
                                ' wins.
                                While xmlReader.MoveToNextAttribute
                                    Select Case xmlReader.Name.ToUpper
                                        Case "COLUMNLEFT"
                                            ' The value has the form "index,text": "2,150" splits
                                            ' into {"2","150"} and sets ColumnLeftText(2) = "150";
                                            ' anything after a second comma is ignored, a value
                                            ' without a comma throws IndexOutOfRangeException, and
                                            ' a non-integer index throws FormatException.
                                            .ColumnLeftText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)

                                        Case "COLUMNWIDTH"
                                            .ColumnWidthText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)

                                        Case "COLUMNLABELWIDTH"
                                            .ColumnLabelWidthText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)
                                    End Select
                                End While

                            End With

                            'Aggiungo la pagina
                            m_ControlsPage.Add(objNewControlPage, objNewControlPage.Name)


                        ' Named page with localized text; it must come earlier in the file than
                        ' any control whose SEARCHKEY refers to it, because that lookup happens
                        ' while the control is parsed.
                        Case "TABPAGE"
                            'Creo una nuova pagina
                            objNewControlPage = New GoControlPageCE
                            With objNewControlPage
                                While xmlReader.MoveToNextAttribute
                                    Select Case xmlReader.Name.ToUpper
                                        Case "NAME"
                                            .Name = xmlReader.Value
                                        ' Whichever text attribute comes last wins: with TEXT="A"
                                        ' and TEXTEN="B" and m_Language "EN", Text ends as "B",
                                        ' but with TEXT written after TEXTEN it ends as "A".
                                        Case "TEXT"
                                            .Text = xmlReader.Value
                                        Case "TEXTIT"
                                            If m_Language = "IT" Then .Text = xmlReader.Value
                                        Case "TEXTEN"
                                            If m_Language = "EN" Then .Text = xmlReader.Value

                                        Case "COLUMNLEFT"
                                            .ColumnLeftText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)

                                        Case "COLUMNWIDTH"
                                            .ColumnWidthText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)

                                        Case "COLUMNLABELWIDTH"
                                            .ColumnLabelWidthText(Integer.Parse(xmlReader.Value.Split(","c)(0))) = xmlReader.Value.Split(","c)(1)
                                    End Select

                                End While
                            End With

                            'Aggiungo la pagina
                            m_ControlsPage.Add(objNewControlPage, objNewControlPage.Name)


                        ' The owning grid is the entry at position m_Controls.Count, which is the
                        ' last control added, since positions are one-based as the Index
                        ' assignment below assumes; a GRIDCOLUMN must therefore follow its
                        ' DATAGRID element with no other control between them, and columns are
                        ' never added to m_Controls.
                        Case "GRIDCOLUMN"
                            'Prendo la griglia a cui appartiene la colonna
                            myControlGrid = CType(m_Controls(m_Controls.Count), GoControlCE)

                            'Creo una colonna
                            objNewControlGridColumn = New GoControlGridColumnCE
                            With objNewControlGridColumn

                                While xmlReader.MoveToNextAttribute
                                    Select Case xmlReader.Name.ToUpper
                                        Case "NAME"
                                            .Name = xmlReader.Value
                                        Case "TOP"
                                            .TopText = xmlReader.Value
                                        Case "LEFT"
                                            .LeftText = xmlReader.Value
                                        Case "HEIGHT"
                                            .HeightText = xmlReader.Value
                                        Case "WIDTH"
                                            .WidthText = xmlReader.Value

                                        Case "LABELTEXT"
                                            .LabelText = xmlReader.Value
                                        Case "LABELTEXTIT"
                                            If m_Language = "IT" Then .LabelText = xmlReader.Value
                                        Case "LABELTEXTEN"
                                            If m_Language = "EN" Then .LabelText = xmlReader.Value
                                        Case "LABELWIDTH"
                                            ' Integer.Parse uses the current culture and throws on
                                            ' empty or non-numeric text.
                                            .LabelWidth = Integer.Parse(xmlReader.Value)

                                        Case "DBFIELD"
                                            .DbField = xmlReader.Value
                                        Case "VARTYPE"
                                            Select Case xmlReader.Value.ToUpper
                                                Case "NUMBERINT16"
                                                    .VarType = eVarType.VarNumberInt16
                                                Case "NUMBERINT32"
                                                    .VarType = eVarType.VarNumberInt32
                                                Case "NUMBERDECIMAL"
                                                    .VarType = eVarType.VarNumberDecimal
                                                Case "DATE"
                                                    'Il campo data ha massimo 10 caratteri
                                                    .VarType = eVarType.VarDate
                                                    ' DATE fixes the length at 10 characters; a
                                                    ' TEXTMAXLENGTH attribute placed after VARTYPE
                                                    ' replaces this, while one placed before it is
                                                    ' overwritten here.
                                                    .TextMaxLength = 10
                                                Case "DATESHORT"
                                                    'Il campo data breve ha massimo 7 caratteri
                                                    .VarType = eVarType.VarDateShort
                                                    .TextMaxLength = 7
                                                Case "BOOLEAN"
                                                    .VarType = eVarType.VarBoolean
                                                Case "STRING"
                                                    .VarType = eVarType.VarString
                                                ' An unknown type falls back to string and shows a
                                                ' warning, but loading continues; the column name
                                                ' appears in the message only if NAME came earlier
                                                ' in the element.
                                                Case Else
                                                    .VarType = eVarType.VarString
                                                    MsgBox("VarType Error " & .Name, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "GoMakCE")
                                            End Select

                                        Case "POSITION"
                                            Select Case xmlReader.Value.ToUpper
                                                Case "BOTTOM"
                                                    .Position = ePosition.Bottom
                                                ' Any value other than BOTTOM, including an empty
                                                ' one, gives Top.
                                                Case Else
                                                    .Position = ePosition.Top

                                            End Select

                                        Case "VISIBLE"
                                            ' StrComp with CompareMethod.Text is case-insensitive,
                                            ' so "true" and "True" give True, and anything else,
                                            ' such as "1" or "yes", gives False.
                                            .Visible = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)


                                        Case "TEXTMAXLENGTH"
                                            .TextMaxLength = Integer.Parse(xmlReader.Value)

                                        Case "TEXTNUMBERDECIMALS"
                                            .TextNumberDecimals = xmlReader.Value

                                        Case "TEXTNUMBERGROUP"
                                            .TextNumberGroup = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTALIGN"
                                            Select Case xmlReader.Value.ToUpper
                                                Case "CENTER"
                                                    .TextAlign = ePosition.Center
                                                Case "RIGHT"
                                                    .TextAlign = ePosition.Right
                                                Case Else
                                                    .TextAlign = ePosition.Left
                                            End Select
                                    End Select
                                End While
                            End With
                            ' The column is attached only after all of its attributes have been
                            ' read.
                            myControlGrid.GridColumnAdd(objNewControlGridColumn)

                        ' Any element not handled above becomes a control of the type chosen by
                        ' its name.
                        Case Else
                            Select Case xmlReader.Name.ToUpper
                                Case "VARIABLE"
                                    myControlType = eControlType.Variable
                                Case "LABEL"
                                    myControlType = eControlType.Label
                                Case "LABELBOX"
                                    myControlType = eControlType.LabelBox
                                Case "TEXTBOX"
                                    myControlType = eControlType.TextBox
                                Case "CHECKBOX"
                                    myControlType = eControlType.CheckBox
                                Case "DATAGRID"
                                    myControlType = eControlType.DataGrid
                                Case "BUTTON"
                                    myControlType = eControlType.Button
                                Case "KEYFUNCTION"
                                    myControlType = eControlType.KeyFunction
                                Case "LINE"
                                    myControlType = eControlType.Line
                            End Select

                            'Aggiungo un controllo alla form
                            myControl = New GoControlCE(myControlType)

                            'Imposto gli attributi
                            With myControl
                                'Scorro la lista degli attributi dell'elemento
                                While xmlReader.MoveToNextAttribute
                                    Select Case xmlReader.Name.ToUpper
                                        Case "VALUETYPE"
                                            ' VALUETYPE is reported but not stored, and parsing of
                                            ' the remaining attributes goes on.
                                            MsgBox("ValueType Error", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "GoMakCE")

                                        Case "NAME"
                                            .Name = xmlReader.Value

                                        Case "PAGE"
                                            .Page = xmlReader.Value

                                        Case "TOP"
                                            .TopText = xmlReader.Value
                                        Case "LEFT"
                                            .LeftText = xmlReader.Value
                                        Case "HEIGHT"
                                            .HeightText = xmlReader.Value
                                        Case "WIDTH"
                                            .WidthText = xmlReader.Value
                                        Case "LABELWIDTH"
                                            .LabelWidthText = xmlReader.Value
                                        Case "LABELPOSITION"
                                            ' This comparison is case-sensitive, unlike the other
                                            ' enumerated attributes: only exactly "TOP" gives Top,
                                            ' while "top" gives Left.
                                            Select Case xmlReader.Value
                                                Case "TOP"
                                                    .LabelPosition = ePosition.Top
                                                Case Else
                                                    .LabelPosition = ePosition.Left
                                            End Select

                                        Case "LABELTEXT"
                                            .LabelText = xmlReader.Value
                                        Case "LABELTEXTIT"
                                            If m_Language = "IT" Then .LabelText = xmlReader.Value
                                        Case "LABELTEXTEN"
                                            If m_Language = "EN" Then .LabelText = xmlReader.Value

                                        Case "TEXTWIDTH"
                                            .TextWidthText = xmlReader.Value

                                        Case "TABLEHEIGHT"
                                            .TableHeightText = xmlReader.Value
                                        Case "TABLEWIDTH"
                                            .TableWidthText = xmlReader.Value
                                        Case "TABLEPOSITION"
                                            Select Case xmlReader.Value.ToUpper
                                                Case "BOTTOM"
                                                    .TablePosition = ePosition.Bottom
                                                Case Else
                                                    .TablePosition = ePosition.Right
                                            End Select

                                        Case "VARTYPE"

                                            Select Case xmlReader.Value.ToUpper
                                                Case "NUMBERINT16"
                                                    .VarType = eVarType.VarNumberInt16
                                                Case "NUMBERINT32"
                                                    .VarType = eVarType.VarNumberInt32
                                                Case "NUMBERDECIMAL"
                                                    .VarType = eVarType.VarNumberDecimal
                                                Case "DATE"
                                                    'Il campo data ha massimo 10 caratteri
                                                    .VarType = eVarType.VarDate
                                                    .TextMaxLength = 10
                                                Case "DATESHORT"
                                                    'Il campo data breve ha massimo 7 caratteri
                                                    .VarType = eVarType.VarDateShort
                                                    ' DATESHORT fixes the length at 7 characters, and
                                                    ' the same ordering with TEXTMAXLENGTH applies as
                                                    ' for DATE.
                                                    .TextMaxLength = 7
                                                Case "BOOLEAN"
                                                    .VarType = eVarType.VarBoolean
                                                Case "STRING"
                                                    .VarType = eVarType.VarString
                                                Case Else
                                                    .VarType = eVarType.VarString
                                                    ' Falls back to string and warns without stopping
                                                    ' the load; the name shows only if NAME was read
                                                    ' first.
                                                    MsgBox("VarType Error " & .Name, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "GoMakCE")
                                            End Select

                                        Case "TEXT"
                                            .Text = xmlReader.Value
                                        Case "TEXTIT"
                                            If m_Language = "IT" Then .Text = xmlReader.Value
                                        Case "TEXTEN"
                                            If m_Language = "EN" Then .Text = xmlReader.Value

                                        Case "VALUE"
                                            ' The conversion follows .VarType as it stands at this
                                            ' point, so VARTYPE must come before VALUE in the
                                            ' element, or the text is converted as the type left
                                            ' by the constructor; date types are held as Int32
                                            ' numbers, and Convert.ToDecimal reads the text with
                                            ' the current culture's decimal separator. Whatever is
                                            ' stored here is replaced by the default reset after
                                            ' parsing.
                                            Select Case .VarType
                                                Case eVarType.VarString
                                                    .Value = xmlReader.Value
                                                Case eVarType.VarDate, eVarType.VarDateShort
                                                    .Value = Convert.ToInt32(xmlReader.Value)
                                                Case eVarType.VarBoolean
                                                    .Value = StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0
                                                Case eVarType.VarNumberInt16
                                                    .Value = Integer.Parse(xmlReader.Value)
                                                Case eVarType.VarNumberInt32
                                                    .Value = Convert.ToInt32(xmlReader.Value)
                                                Case eVarType.VarNumberDecimal
                                                    .Value = Convert.ToDecimal(xmlReader.Value)
                                            End Select

                                        Case "TEXTMAXLENGTH"
                                            .TextMaxLength = Integer.Parse(xmlReader.Value)
                                        Case "TEXTMAXLENGTHBOX"
                                            .TextMaxLengthBox = Integer.Parse(xmlReader.Value)

                                        Case "TEXTNUMBERDECIMALS"
                                            .TextNumberDecimals = xmlReader.Value

                                        Case "TEXTNUMBERGROUP"
                                            .TextNumberGroup = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTUPPER"
                                            .TextUpper = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTALIGN"
                                            Select Case xmlReader.Value.ToUpper
                                                Case "CENTER"
                                                    .TextAlign = ePosition.Center
                                                Case "RIGHT"
                                                    .TextAlign = ePosition.Right
                                                Case Else
                                                    .TextAlign = ePosition.Left
                                            End Select

                                        Case "TEXTEMPTY"
                                            .TextEmpty = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTREADONLY"
                                            .TextReadOnly = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTBARCODE"
                                            .TextBarCode = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "TEXTBARCODESUFFIX"
                                            ' Short.Parse accepts -32768 to 32767 and throws
                                            ' OverflowException outside that range.
                                            .TextBarCodeSuffix = Short.Parse(xmlReader.Value)

                                        Case "SEARCHKEY"
                                            .SearchKey = xmlReader.Value
                                            ' A key shared by several controls is stored once;
                                            ' adding it again under the same key would throw.
                                            If Not m_SearchKeys.Contains(.SearchKey) Then
                                                m_SearchKeys.Add(.SearchKey, .SearchKey)
                                            End If
                                            ' The page lookup uses .Page, so PAGE must come before
                                            ' SEARCHKEY and the page element must come earlier in
                                            ' the file. The control is visible only if it is a
                                            ' TextBox and its key matches the page's SearchKey
                                            ' case-insensitively. For example, with page key
                                            ' "COD", a TextBox keyed "cod" is shown and a Label
                                            ' keyed "COD" is hidden; a later VISIBLE attribute
                                            ' overrides this.
                                            .Visible = (StrComp(.SearchKey, CType(m_ControlsPage(.Page), GoControlPageCE).SearchKey, CompareMethod.Text) = 0) And (.ControlType = eControlType.TextBox)

                                        Case "SEARCHTABLECOMMAND"
                                            .SearchTableCommand = xmlReader.Value
                                        Case "SEARCHGRIDCOMMAND"
                                            .SearchGridCommand = xmlReader.Value
                                        Case "GRIDBIND"
                                            .GridBind = xmlReader.Value
                                        Case "GRIDSEARCH"
                                            .GridSearch = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "GRIDTABLENAME"
                                            .GridTableName = xmlReader.Value
                                        Case "GRIDROWDELETE"
                                            .GridRowDelete = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "ENABLED"
                                            .Enabled = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "VISIBLE"
                                            .Visible = (StrComp(xmlReader.Value, "TRUE", CompareMethod.Text) = 0)

                                        Case "KEYCODE"
                                            .KeyCode = xmlReader.Value
                                        Case "KEYFUNCTION"
                                            ' All spaces are removed, so "F1, Save" is stored as
                                            ' "F1,Save".
                                            .KeyFunction = xmlReader.Value.Replace(" ", "")


                                        Case "BACKCOLOR"
                                            .BackColor = ColorFromName(xmlReader.Value)
                                        Case "FORECOLOR"
                                            .ForeColor = ColorFromName(xmlReader.Value)
                                        Case "BORDERCOLOR"
                                            .BorderColor = ColorFromName(xmlReader.Value)

                                        Case "BORDERWIDTH"
                                            .BorderWidth = Integer.Parse(xmlReader.Value)

                                    End Select

                                End While

                                ' Taking Count + 1 before Add makes Index equal to the control's
                                ' one-based position once it is added: the third control gets 3.
                                ' The page ranges below and the grid lookup for columns rely on
                                ' this.
                                .Index = m_Controls.Count + 1

                            End With

                            ' Stored under the NAME attribute's value as key.
                            m_Controls.Add(myControl, myControl.Name)
                    End Select

            End Select
        End While

        Finally
            xmlReader.Close()
        End Try

        'Reimposto i valori di default
        For Each myForm In m_Controls
            ' The reset pass sets each control to a default for its type: an empty string for
            ' strings, False for booleans and 0 for every numeric and date type.
            With myForm
                Select Case .VarType
                    Case eVarType.VarString
                        .Value = ""
                    Case eVarType.VarBoolean
                        .Value = False
                    Case Else
                        .Value = 0
                End Select
                ' Clears any previous value, so no earlier value is compared with the new default.
                .ValuePrevious = Nothing

                'Se la pagina non ha ancora controlli associati, fisso il primo
                If CType(m_ControlsPage(.Page), GoControlPageCE).ControlStartIndex = 0 Then
                    ' A ControlStartIndex of 0 means no control has been seen for the page yet, so
                    ' the first control met for that page sets the start; a PAGE naming no known
                    ' page makes this lookup throw.
                    CType(m_ControlsPage(.Page), GoControlPageCE).ControlStartIndex = .Index
                End If

                'Se l'ordine è maggiore dell'ultimo controllo, lo sostituisco
                If .Index > CType(m_ControlsPage(.Page), GoControlPageCE).ControlEndIndex Then
                    ' The end index keeps the highest Index seen. If controls 1–3 are on page A
                    ' and 4–5 on page B, A gets 1..3 and B gets 4..5; if control 6 is also on A, A
                    ' becomes 1..6 and spans B's controls, so a page's range covers only its own
                    ' controls when they are contiguous in the file.
                    CType(m_ControlsPage(.Page), GoControlPageCE).ControlEndIndex = .Index
                End If
            End With
        Next


    End Sub

#End Region

End Class
