' Gathers the control's shared enumerations and small helpers that the rest of the partial class
' uses to read settings. GetValueFromGridCommand turns a command token into either a literal
' string or a value looked up through the control's Value member. Int32Parse reads integers and
' treats blank text as zero. ColorFromName accepts a hex ARGB string, a system or named color, or
' a tile-palette name, and falls back to the window background color.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Drawing.Font
Imports System.Math
Imports System.Security

Partial Public Class GoMaskCE
    Inherits UserControl

#Region " Declares "

    Private Const Button_Width As Integer = 60

    ''' <summary>
    ''' Holds a rectangle as its four edge coordinates rather than as a position plus a size.
    ''' </summary>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

#End Region

#Region " Enums "

    Public Enum eControlType As Integer
        Variable = 0
        Label = 1
        LabelBox = 2
        TextBox = 3
        CheckBox = 4
        DataGrid = 5
        Button = 6
        KeyFunction = 7
        Line = 8
    End Enum

    ''' <summary>
    ''' Every member has an explicit number, and the numbers do not follow meaning order: Cancel
    ''' sits between the two Ok variants. New members should take unused numbers so that stored or
    ''' compared integers keep their meaning.
    ''' </summary>
    Public Enum eDeleting As Integer
        Ok = 0
        OkAndMessage = 1
        Cancel = 2
        OkAndNotMessage = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an uninitialised ePosition field holds 0, which matches no named
    ''' member.
    ''' </summary>
    Public Enum ePosition As Integer
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
        Center = 5
    End Enum

    Public Enum eProcState As Integer
        Null = 0
        Insert = 1
        Update = 2
        Ready = 3
        ModifyRow = 4
    End Enum

    Public Enum eValidating As Integer
        Ok = 0
        OkAndExit = 1
        OkAndNotExit = 2
        Cancel = 3
    End Enum

    Public Enum eVarType As Integer
        VarString = 0
        VarDate = 1
        VarDateShort = 2
        VarBoolean = 3
        VarNumberInt16 = 4
        VarNumberInt32 = 5
        VarNumberDecimal = 6
        VarImage = 7
    End Enum

#End Region

#Region " Get Value From Grid Command "

    ''' <summary>
    ''' A leading "$" marks a literal, so "$ABC" returns the string "ABC". A leading "%" is stripped
    ''' before the lookup, so "%Qty" and "Qty" both resolve through Me.Value("Qty").
    ''' </summary>
    Private Function GetValueFromGridCommand(ByVal Name As String) As Object

        Dim Value As Object = Nothing

        ' VB string equality treats Nothing as "", so a Nothing name also returns Nothing instead
        ' of reaching Substring.
        If Name = "" Then
            'Nothing
        ElseIf Name.Substring(0, 1) = "$" Then
            Value = Name.Substring(1).ToString
        ElseIf Name.Substring(0, 1) = "%" Then
            Value = Me.Value(Name.Substring(1))
        Else
            Value = Me.Value(Name)
        End If

        Return Value

    End Function

#End Region

#Region " Int32 Parse "

    Private Function Int32Parse(ByVal Value As String) As Integer

        ' Whitespace-only input gives 0. Value must not be Nothing, because Trim is called on it
        ' directly.
        If Value.Trim = "" Then
            Return 0
        End If

        ' Int32.Parse uses the current culture and accepts surrounding spaces, so " 12 " gives 12.
        ' Non-numeric or out-of-range text throws.
        Return Int32.Parse(Value)

    End Function

#End Region

#Region " Color From Name "

    Private Function ColorFromName(ByVal Name As String) As Color

        ' Name must be non-empty, otherwise Substring throws. The hex digits fill a packed ARGB
        ' integer whose top byte is alpha: "#FFFF0000" is opaque red, while six digits such as
        ' "#FF0000" leave alpha at 0. Eight digits above 7FFFFFFF parse as negative numbers
        ' without overflowing.
        If Name.Substring(0, 1) = "#" Then
            Dim Value As String = Name.Substring(1)
            Dim ColorValue As Integer = Int32.Parse(Value, System.Globalization.NumberStyles.HexNumber)
            Dim CurrentColor As Color = Color.FromArgb(ColorValue)
            Return CurrentColor
        End If

        ' Matching ignores case, so "blue" and "Blue" both hit BLUE. The three-argument FromArgb
        ' calls below always give fully opaque colors.
        Select Case Name.ToUpper
            Case "CONTROL"
                Return SystemColors.Control
            Case "WINDOW"
                Return SystemColors.Window
            Case "WINDOWTEXT"
                Return SystemColors.WindowText
            Case "BLUE"
                Return Color.Blue
            Case "LIGHTBLUE"
                Return Color.LightBlue
            Case "DARKBLUE"
                Return Color.DarkBlue
            Case "GREEN"
                Return Color.Green
            Case "LIGHTGREEN"
                Return Color.LightGreen
            Case "DARKGREEN"
                Return Color.DarkGreen
            Case "ORANGE"
                Return Color.Orange
            Case "DARKORANGE"
                Return Color.DarkOrange
            Case "RED"
                Return Color.Red
            Case "DARKRED"
                Return Color.DarkRed
            Case "ROYALBLUE"
                Return Color.RoyalBlue
            Case "WHITE"
                Return Color.White
            '                          RRGGBB
            Case "METROLIGHTGREEN"     '#99B433
                Return Color.FromArgb(153, 180, 51)
            Case "METROGREEN"          '#00A300
                Return Color.FromArgb(0, 163, 0)
            Case "METRODARKGREEN"      '#1E7145
                Return Color.FromArgb(30, 113, 69)
            Case "METROMAGENTA"        '#FF0097
                Return Color.FromArgb(255, 0, 151)
            Case "METROLIGHTPURPLE"    '#9F00A7
                Return Color.FromArgb(159, 0, 167)
            Case "METROPURPLE"         '#7E3878
                Return Color.FromArgb(126, 56, 120)
            Case "METRODARKPURPLE"     '#603CBA
                Return Color.FromArgb(96, 60, 186)
            Case "METRODARKEN"         '#1D1D1D
                Return Color.FromArgb(29, 29, 29)
            Case "METROTEAL"           '#00ABA9
                Return Color.FromArgb(0, 171, 169)
            Case "METROLIGHTBLUE"      '#EFF4FF
                Return Color.FromArgb(239, 244, 255)
            Case "METROBLUE"           '#2D89EF
                Return Color.FromArgb(45, 137, 239)
            Case "METRODARKBLUE"       '#2B5797
                Return Color.FromArgb(43, 87, 151)
            Case "METROLIGHTYELLOW"    '#FFE28C
                Return Color.FromArgb(255, 226, 140)
            Case "METROYELLOW"         '#FFC40D
                Return Color.FromArgb(255, 196, 13)
            Case "METROORANGE"         '#E3A21A
                Return Color.FromArgb(227, 162, 26)
            Case "METRODARKORANGE"     '#DA532C
                Return Color.FromArgb(218, 83, 44)
            Case "METRORED"            '#F61915
                Return Color.FromArgb(246, 25, 21)
            Case "METRODARKRED"        '#B91D47
                Return Color.FromArgb(185, 29, 71)
        End Select

        ' Names that match no case quietly become the window background color instead of raising
        ' an error.
        Return SystemColors.Window

    End Function

#End Region

End Class
