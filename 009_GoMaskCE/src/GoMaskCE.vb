' Gives a user control per-name property access to the GoControlCE records it keeps in m_Controls.
' Each property looks a record up by its key, stores the value on it, and, where the record has a
' real control (ControlIndex other than -1), casts the record's Container to a ControlCollection.
' It then applies the value to the control at that index, cast to the class that the record's
' ControlType selects. State does no direct work of its own and sets Enabled, Visible, TextEmpty,
' Hidden and ControlType in a fixed order per code. Key functions live on each record as one
' comma-separated string.
Option Strict On
Option Explicit On

Partial Public Class GoMaskCE
    Inherits System.Windows.Forms.UserControl


    '' Private Mebers
    Private m_InitializeControls As Boolean
    ''' <summary>
    ''' Exposed unchanged through KeyFunctionActive.
    ''' </summary>
    Private m_ActiveKeyFunction As Boolean
    ''' <summary>
    ''' Records keyed by control name; every property calls Item(Name) and DirectCast to
    ''' GoControlCE, so a name that is not a key makes the Collection throw before anything is
    ''' stored.
    ''' </summary>
    Private m_Controls As Collection

#Region "Properties"
    ''' <summary>
    ''' Sets visibility on the stored record first and then on the real controls, including a
    ''' TextBox's companion label, table label and search picture, each with its own index where -1
    ''' means none.
    ''' </summary>
    Public WriteOnly Property Visible(ByVal Name As String, Optional ByVal ColumnName As String = "") As Boolean
        Set(ByVal value As Boolean)
            Dim TmpControlCE As GoControlCE

            TmpControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)
            Select Case TmpControlCE.ControlType
                Case GoMaskCE.eControlType.DataGrid
                    If ColumnName <> "" Then
                        ' With a column name, only that column's record is changed, not the grid
                        ' record itself.
                        TmpControlCE.Item(ColumnName).Visible = value
                    Else
                        TmpControlCE.Visible = value
                    End If
                Case Else
                    TmpControlCE.Visible = value
            End Select

            ' A record with no real control keeps just the stored flag.
            If TmpControlCE.ControlIndex = -1 Then Exit Property

            Select Case TmpControlCE.ControlType
                Case eControlType.Label, eControlType.LabelBox
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), Label).Visible = value
                Case eControlType.TextBox
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), TextBox).Visible = value
                    If TmpControlCE.LabelIndex <> -1 Then
                        CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.LabelIndex), Label).Visible = value
                    End If
                    If TmpControlCE.TableIndex <> -1 Then
                        ' The table companion is cast to a Label, the same class as the ordinary
                        ' companion label.
                        CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.TableIndex), Label).Visible = value
                    End If
                    If TmpControlCE.SearchPictureIndex <> -1 Then
                        CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.SearchPictureIndex), PictureBox).Visible = value
                    End If
                Case eControlType.DataGrid
                    ' A column change is not pushed to the DataGrid control here; only a call
                    ' without a column name shows or hides the whole grid.
                    If ColumnName = "" Then
                        CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), DataGrid).Visible = value
                    End If

                ' Both of these types are drawn as PictureBox controls.
                Case eControlType.KeyFunction, eControlType.Button
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), PictureBox).Visible = value
            End Select
        End Set
    End Property

    '' Propiedades de los Controles (Estáticas)
    '' Propiedad Type
    Public Property VarType(ByVal Name As String) As eVarType
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' Returns the stored type, whether or not a real control exists.
            Return TmpControlCE.VarType
        End Get
        Set(ByVal value As eVarType)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            TmpControlCE.VarType = value

            ' With no real control, only the stored type is kept.
            If TmpControlCE.ControlIndex = -1 Then Exit Property

            ' Only a TextBox reacts: VarDate limits input to 10 characters and VarDateShort to 7;
            ' any other type leaves MaxLength as it was, so a limit set by an earlier date type
            ' stays in place.
            Select Case TmpControlCE.ControlType
                Case eControlType.TextBox
                    With CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), TextBox)
                        Select Case TmpControlCE.VarType
                            Case eVarType.VarDate
                                .MaxLength = 10
                            Case eVarType.VarDateShort
                                .MaxLength = 7
                        End Select
                    End With
            End Select
        End Set
    End Property

    '' Propiedad BackColor
    Public Property BackColor(ByVal Name As String) As Color
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' The getter reads the stored colour, not the colour currently on the control.
            Return TmpControlCE.BackColor
        End Get
        Set(ByVal value As Color)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            TmpControlCE.BackColor = value

            If TmpControlCE.ControlIndex = -1 Then Exit Property

            ' Button and KeyFunction records get the colour stored but no control is repainted.
            Select Case TmpControlCE.ControlType
                Case eControlType.Label, eControlType.LabelBox
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), Label).BackColor = value
                Case eControlType.TextBox
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), TextBox).BackColor = value
                Case eControlType.DataGrid
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), DataGrid).BackColor = value
            End Select
        End Set
    End Property

    '' Propiedad Hidden
    Public Property Hidden(ByVal Name As String) As Boolean
        Set(ByVal value As Boolean)
            ' Hidden is kept on the record only; no control is touched here.
            DirectCast(m_Controls.Item(Name), GoControlCE).Hidden = value
        End Set
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).Hidden
        End Get
    End Property

    '' Propiedades de los Controles (Dinámicas)
    '' Propiedad State
    Public WriteOnly Property State(ByVal Name As String) As String
        Set(ByVal value As String)
            ' Codes: "I" and "O" enable and show, differing only in TextEmpty (True for "I"); "R"
            ' and "S" show but disable; any other value, the empty string included, disables,
            ' hides and sets Hidden True. None of the other codes clears Hidden again.
            Select Case value
                Case "I"
                    Enabled(Name) = True
                    Visible(Name) = True
                    TextEmpty(Name) = True
                Case "O"
                    Enabled(Name) = True
                    Visible(Name) = True
                    TextEmpty(Name) = False
                Case "R"
                    Visible(Name) = True
                    Enabled(Name) = False
                    TextEmpty(Name) = False
                    ' And does not short-circuit, so ControlType(Name) is read even while
                    ' m_InitializeControls is True; the conversion itself happens only when it is
                    ' False.
                    If ControlType(Name) = eControlType.TextBox And m_InitializeControls = False Then
                        ControlType(Name) = eControlType.LabelBox
                    End If
                Case "S"
                    Visible(Name) = True
                    Enabled(Name) = False
                    TextEmpty(Name) = False
                Case Else
                    Enabled(Name) = False
                    Visible(Name) = False
                    ' Hidden is set after Visible, so the stored Hidden flag is the last change
                    ' made for this code.
                    Hidden(Name) = True
                    TextEmpty(Name) = False
            End Select
        End Set
    End Property

    '' Propiedad TextReadOnly 
    Public Property TextReadOnly(ByVal Name As String) As Boolean
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' Returns the stored flag, which for a LabelBox is shown only through its background
            ' colour.
            Return TmpControlCE.TextReadOnly
        End Get
        Set(ByVal value As Boolean)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            TmpControlCE.TextReadOnly = value

            If TmpControlCE.ControlIndex = -1 Then Exit Property

            Select Case TmpControlCE.ControlType
                Case eControlType.TextBox
                    ' A TextBox has a real ReadOnly setting, so the flag is passed straight
                    ' through.
                    CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), TextBox).ReadOnly = value
                Case eControlType.LabelBox
                    With CType(CType(TmpControlCE.Container, Control.ControlCollection)(TmpControlCE.ControlIndex), Label)
                        ' A Label cannot be read-only, so the state is shown by colour: Control
                        ' when read-only, Window otherwise. This overwrites any colour applied
                        ' earlier through BackColor. IIf returns Object, which is why its result
                        ' is converted back to Color.
                        .BackColor = CType(IIf(value, SystemColors.Control, SystemColors.Window), System.Drawing.Color)
                    End With
            End Select
        End Set
    End Property

    '' Propiedad KeyFunctionEnabled
    Public Property KeyFunctionEnabled(ByVal Name As String, ByVal FunctionName As String) As Boolean
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' Case-insensitive comparison of whole entries in the comma-separated list.
            Return TmpControlCE.HasKeyFunction(FunctionName)
        End Get
        Set(ByVal value As Boolean)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            If value Then
                ' Adding is skipped when the name is already present, so repeated True calls leave
                ' one entry.
                If Not TmpControlCE.HasKeyFunction(FunctionName) Then
                    If TmpControlCE.KeyFunction = "" Then
                        ' With an empty list this is just the name, so no leading comma is added.
                        ' Example: "" plus "F1" gives "F1", then "F1" plus "F2" gives "F1,F2".
                        TmpControlCE.KeyFunction = TmpControlCE.KeyFunction & FunctionName
                    Else
                        TmpControlCE.KeyFunction = TmpControlCE.KeyFunction & "," & FunctionName
                    End If
                End If
            Else
                ' Removes every entry equal to the name, ignoring case, and drops spaces and empty
                ' entries. Example: "F1,F2,F3" without "F2" becomes "F1,F3".
                Dim Kept As New System.Collections.Generic.List(Of String)
                For Each Entry As String In TmpControlCE.KeyFunction.Replace(" ", "").Split(","c)
                    ' Entries have had all spaces removed, and the name is trimmed only at its
                    ' ends for the comparison.
                    If Entry <> "" AndAlso String.Compare(Entry, FunctionName.Trim(), True) <> 0 Then
                        Kept.Add(Entry)
                    End If
                Next
                ' Removing the last entry leaves "", so the next add takes the no-comma branch.
                TmpControlCE.KeyFunction() = String.Join(",", Kept.ToArray())
            End If
        End Set
    End Property
    Public WriteOnly Property KeyFunctionText(ByVal Name As String) As String
        Set(ByVal value As String)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' Stores the text on the record only; no control is updated here.
            TmpControlCE.Text = value
        End Set
    End Property
    Public ReadOnly Property KeyFunctionActive() As Boolean
        Get
            Return m_ActiveKeyFunction
        End Get
    End Property


    '' Propiedad TextEmpty
    Public Property TextEmpty(ByVal Name As String) As Boolean
        Set(ByVal value As Boolean)
            ' Stored flag only; State sets it for every code.
            DirectCast(m_Controls.Item(Name), GoControlCE).TextEmpty = value
        End Set
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).TextEmpty
        End Get
    End Property

    '' Propiedades de Búsqueda Tabla
    '' Propiedad SearchTableCommand
    Public Property SearchTableCommand(ByVal Name As String) As String
        Set(ByVal value As String)
            ' Command text is kept on the record as given, with no check.
            DirectCast(m_Controls.Item(Name), GoControlCE).SearchTableCommand = value
        End Set
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).SearchTableCommand
        End Get
    End Property

    '' Propiedad SearchGridCommand
    Public Property SearchGridCommand(ByVal Name As String) As String
        Set(ByVal value As String)
            ' Kept on the record the same way as SearchTableCommand.
            DirectCast(m_Controls.Item(Name), GoControlCE).SearchGridCommand = value
        End Set
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).SearchGridCommand
        End Get
    End Property
    ''-------------------------------------------------------------

    '' Propiedades de Grilla
    '' Propiedad GridBindCommand
    Public Property GridBindCommand(ByVal Name As String) As String
        Set(ByVal value As String)
            ' Maps to the record's GridBind member, whose name differs from this property's.
            DirectCast(m_Controls.Item(Name), GoControlCE).GridBind = value
        End Set
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).GridBind
        End Get
    End Property

    ''' <summary>
    ''' Stores and returns the BindingSource reference on the record without binding it to any
    ''' control here.
    ''' </summary>
    Public Property GridBindingSource(ByVal Name As String) As BindingSource
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)
            Return TmpControlCE.GridBindingSource
        End Get
        Set(ByVal value As BindingSource)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)
            TmpControlCE.GridBindingSource = value
        End Set
    End Property
    ''-------------------------------------------------------------------

#End Region

End Class
