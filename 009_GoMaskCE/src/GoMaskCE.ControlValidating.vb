' The partial GoMaskCE user control runs focus entry, keyboard navigation and validation for the
' controls it tracks in m_Controls, grouped by page in m_ControlsPage. A TextBox's text becomes a
' typed Value through TextToValue on lost focus or Enter, and turns back into display text through
' ValueToText. When focus jumps forward past other controls, ControlGotFocus first runs
' ControlsValidating over the skipped range, which calls ControlValidating for each one; that
' checks ranges, dates and emptiness, then lets the Validating1 and Validating2 handlers accept,
' reject or keep focus. m_ActiveControlsValidating and each control's ValidatingExecuting stop
' these checks from nesting, and m_NoValidating is cleared at each focus or key event and set by
' Up arrow and Escape redirection. Grid helpers delete rows and copy bottom-positioned column
' values into labels.
Option Explicit On 

Imports System.Runtime.InteropServices

Partial Public Class GoMaskCE
	Inherits System.Windows.Forms.UserControl


#Region " Costanti private di tipo non distruttivo "

#End Region


#Region " Variabili private collezioni"

	'Puntatore del controllo che detiene il focus in quel momento

	'Indice di validazione in corso (durante questo periodo non vengono effettuati riconoscimenti)
	Private m_ActiveControlsValidating As Boolean

	'Flag di attivazione procedura di chiusura gomask

	'Flag da non prendere in considerazione gli eventi validating

	'Collezione contenente i controlli "sotto GoMaskCE" memorizzati in GoControlCE

	'Collezione contenente le informazioni delle pagine attreverso GoControlPageCE

#End Region


#Region " Variabili private esterne"
	''' <summary>
	''' Raised on Enter in a TextBox with a SearchGridCommand and required text, after the text is
	''' converted; the Boolean passed is True when the converted value is not empty.
	''' </summary>
	Public Event SearchingDirectGrid As SearchingDirectGridEventHandler

	''' <summary>
	''' Raised on every validation that passes the built-in range, date and emptiness checks; the
	''' handler sets the ByRef eValidating to accept, keep focus or reject.
	''' </summary>
	Public Event Validating1 As Validating1EventHandler

	''' <summary>
	''' Raised only when the value differs from the last accepted ValuePrevious, or none was
	''' accepted yet, so handlers can react to real changes.
	''' </summary>
	Public Event Validating2 As Validating2EventHandler


	''' <summary>
	''' Raised before any confirmation; the handler picks whether to ask the user, delete silently
	''' or cancel.
	''' </summary>
	Public Event RowDeleting As RowDeletingEventHandler

	''' <summary>
	''' Raised after confirmation; setting its Cancel argument stops the row from being deleted.
	''' </summary>
	Public Event RowDelete As RowDeleteEventHandler




	''' <summary>
	''' Raised before the forward validation walk, so it fires even when that walk moves focus
	''' elsewhere and GotFocusEnd never follows.
	''' </summary>
	Public Event GotFocusStart As GotFocusStartEventHandler

	Public Event GotFocusEnd As GotFocusEndEventHandler

	''' <summary>
	''' The handler can fill a control name to jump to, or set the cancel flag; with neither, Escape
	''' closes the mask through EventClose.
	''' </summary>
	Public Event KeyEscape As KeyEscapeEventHandler


#End Region


	''' <summary>
	''' Turns raw text into the value stored in the control, by VarType. Dates become yyyyMMdd
	''' integers, and numbers lose their group separators before parsing.
	''' </summary>
	Private Function TextToValue(ByRef ControlCE As GoControlCE, ByVal Text As String) As Object

		'Tipo di varibile
		Select Case ControlCE.VarType

			Case eVarType.VarString
				'Restituisce la stringa senza elaborarla
				Return Text

			Case eVarType.VarDate
				Dim sTextTemp As String
				sTextTemp = Text.Replace(m_DateSeparator, "")
				' Empty text becomes all zeros, and short text is padded on the right. With a
				' separator of "/", "25/12" gives "25120000", which the swap below turns into 1225
				' because the year part is 0000.
				sTextTemp = CType(IIf(String.IsNullOrEmpty(sTextTemp), "00000000", sTextTemp.PadRight(8, "0"c)), String)
				' Reorders ddMMyyyy into yyyyMMdd. For example, "25/12/2023" with a "/" separator
				' becomes "20231225" and then Int32 20231225, so stored dates compare in date
				' order. Non-digit characters left in the text make Convert.ToInt32 throw.
				sTextTemp = sTextTemp.Substring(4, 4) & sTextTemp.Substring(2, 2) & sTextTemp.Substring(0, 2)
				Return Convert.ToInt32(IIf(String.IsNullOrEmpty(sTextTemp), 0, sTextTemp))


			Case eVarType.VarDateShort
				Dim sTextTemp As String
				sTextTemp = Text.Replace(m_DateSeparator, "")
				sTextTemp = CType(IIf(String.IsNullOrEmpty(sTextTemp), "000000", sTextTemp.PadRight(6, "0"c)), String)
				' Month-year text becomes yyyyMM plus a day of 01, for example "12/2023" to
				' 20231201. All zeros keep the day at 00, giving 0, so an empty field stays zero
				' and counts as empty in IsValueEmpty.
				sTextTemp = sTextTemp.Substring(2, 4) & sTextTemp.Substring(0, 2) & CType(IIf(sTextTemp = "000000", "00", "01"), String)
				Return Convert.ToInt32(IIf(String.IsNullOrEmpty(sTextTemp), 0, sTextTemp))

			Case Else
				Dim sTextTemp As String
				' Blank text or text IsNumericExt rejects (any letter) falls back to "0", so the
				' parses below get digits instead of letters.
				sTextTemp = Text.Replace(m_GroupSeparator, "")
				If String.IsNullOrEmpty(sTextTemp) Then sTextTemp = "0"
				If IsNumericExt(sTextTemp) = False Then sTextTemp = "0"
				Select Case ControlCE.VarType

					Case eVarType.VarNumberInt16
						' Values outside the Int16 range are returned as Decimal so they keep
						' their size. For example, "40000" stays Decimal 40000, and
						' ControlValidating then rejects it against the Int16 bounds.
						If (Decimal.Parse(sTextTemp) < Int16.MinValue) _
						Or (Decimal.Parse(sTextTemp) > Int16.MaxValue) Then _
						Return Decimal.Parse(sTextTemp)
						Return Int16.Parse(sTextTemp)

					Case eVarType.VarNumberInt32
						' Same rule for Int32: out-of-range text is kept as Decimal so that
						' validation can see and refuse the overflow.
						If (Decimal.Parse(sTextTemp) < Int32.MinValue) _
						Or (Decimal.Parse(sTextTemp) > Int32.MaxValue) Then _
						Return Decimal.Parse(sTextTemp)
						Return Int32.Parse(sTextTemp)

					Case Else
						Return Decimal.Parse(sTextTemp)

				End Select

		End Select

	End Function


	''' <summary>
	''' Only TextBox controls are read back. Container(ControlIndex) is the WinForms control behind
	''' the GoControlCE, and every other control type keeps its Value unchanged.
	''' </summary>
	Private Sub ControlToValue(ByRef ControlCE As GoControlCE)

		With ControlCE

			'Conversione da testo a valore
			Select Case .ControlType

				Case eControlType.TextBox
					.Value = TextToValue(ControlCE, DirectCast(.Container(.ControlIndex), TextBox).Text)

			End Select

		End With

	End Sub


	''' <summary>
	''' Formatted False gives the plain text used while editing (ControlGotFocus), and True the
	''' display form. The zero row and column make ValueToText format for the control itself, not
	''' for a grid column.
	''' </summary>
	Private Sub ValueToControl(ByRef ControlCE As GoControlCE, ByVal Formatted As Boolean)

		With ControlCE

			'Conversione da valore a testo
			Select Case .ControlType

				Case eControlType.Label, eControlType.LabelBox
					DirectCast(.Container(.ControlIndex), Label).Text = ValueToText(ControlCE, .Value, Formatted, 0, 0)

				Case eControlType.TextBox
					DirectCast(.Container(.ControlIndex), TextBox).Text = ValueToText(ControlCE, .Value, Formatted, 0, 0)

			End Select

		End With

	End Sub


	Private Sub ControlGotFocus(ByRef ControlCE As GoControlCE)

		' While the mask is closing, focus arrivals are ignored, so no validation or events run.
		If m_ActiveClose Then Exit Sub

		'Spegnimento flag per evitare di escludere la chiamata al validating
		m_NoValidating = False

		'Evento utente a partenza on GotFocus
		RaiseEvent GotFocusStart(ControlCE.Name)

		'Controllo se il validazione dei controlli non va fatto prima
		If (m_ActiveControlsValidating = False) And (ControlCE.Index > m_ActiveControlIndex) Then
			' Focus moving forward, for example by mouse from index 3 to 7, first validates 4
			' through 6. If one fails, ControlsValidating has already moved focus there, so this
			' control is not made active.
			If ControlsValidating(m_ActiveControlIndex + 1, ControlCE.Index - 1) Then Exit Sub
		End If

		'Trasferimento del valore sul del controllo
		ValueToControl(ControlCE, False)

		'Aggiornamento contatore su controllo attivo
		m_ActiveControlIndex = ControlCE.Index

		'Gestione stato tasto funzione associato
		KeyFunctionDrawState(ControlCE, False)

		'Gestione diretta del get focus
		With ControlCE

			' These steps run after m_ActiveControlIndex is updated, so the next forward jump
			' validates from this control onward.
			Select Case .ControlType
					'Selezione di tutto il testo all'interno della casella
				Case eControlType.TextBox
					Dim TextBox As TextBox = DirectCast(.Container(.ControlIndex), TextBox)
					With TextBox
						' Selecting the whole text lets the first keystroke replace the old value.
						.SelectionStart = 0
						.SelectionLength = .Text.Length
					End With

					'Selezione della riga attiva nella griglia
				Case eControlType.DataGrid
					' A grid entering focus highlights its current row and refreshes the bottom
					' labels from it.
					GridSelectCurrentRow(ControlCE)

					'Selezione del bottone
				Case eControlType.Button
					Dim Button As Button = DirectCast(.Container(.ControlIndex), Button)
					With Button
						' Buttons show focus with the colours set on their GoControlCE.
						.BackColor = ControlCE.SelectBackColor
						.ForeColor = ControlCE.SelectForeColor

					End With
			End Select

		End With

		'Evento utente a fine del onGotFocus
		RaiseEvent GotFocusEnd(ControlCE.Name)

	End Sub


	''' <summary>
	''' On leaving a TextBox, the text is parsed into Value and then written back formatted. Typed
	''' input is thus replaced by its normalised display form, and Value is current before any later
	''' validation.
	''' </summary>
	Private Sub ControlLostFocus(ByRef ControlCE As GoControlCE)

		With ControlCE

			Select Case .ControlType

				Case eControlType.TextBox
					Dim TextBox As TextBox = DirectCast(.Container(.ControlIndex), TextBox)

					'Conversione da testo a valore
					ControlToValue(ControlCE)

					'Conversione da valore a testo ma formattato
					TextBox.Text = ValueToText(ControlCE, .Value, True, 0, 0)

			End Select

		End With

	End Sub


	''' <summary>
	''' Handles navigation and command keys for a tracked control. Setting Handled keeps WinForms
	''' from also processing the key.
	''' </summary>
	Private Sub ControlKeyDown(ByRef ControlCE As GoControlCE, ByRef e As KeyEventArgs)

		Dim bTextEmpty As Boolean
		Dim DataGrid As DataGrid
		Dim bKeyEscapeCancel As Boolean
		Dim sKeyEscapeFocus As String

		'Spegnimento flag per evitare di escludere la chiamata al validating
		m_NoValidating = False

		With e

			Select Case .KeyCode

				'Accesso a funzione diversa da esc, enter, freccia su e freccia giu'
				Case Keys.F1 To Keys.F10
					' The key name, such as "F3", is passed on so it can be matched against the
					' page's function key codes.
					EventKeyFunction(ControlCE, .KeyCode.ToString)
					.Handled = True


				Case Keys.Up
					'Spegnimeno flag per evitare della gestione del validating
					m_NoValidating = True

					' Grids get no special handling here, so Up and Down move between rows instead
					' of controls.
					Select Case ControlCE.ControlType
						Case eControlType.DataGrid

						Case Else
							'Attiva il precedente controllo
							FocusPreviousControl(ControlCE.Name, True)
							.Handled = True

					End Select


				Case Keys.Down
					Select Case ControlCE.ControlType
						Case eControlType.DataGrid

						Case Else
							'Attiva il successivo controllo
							FocusNextControl(ControlCE.Name, True)
							.Handled = True

					End Select


				Case Keys.Enter
					With ControlCE

						' Enter on a button acts as a click, raising the mask's Click event with
						' the control name.
						If .ControlType = eControlType.Button Then
							'Evento utente di click
							RaiseEvent Click(ControlCE.Name)
							e.Handled = True

						Else

							'Gestione direct search grid (con testo)
							If (ControlCE.SearchGridCommand <> "") And (ControlCE.TextEmpty = False) Then
								' The text is converted first so the empty check and the search
								' work on the typed value, not on the stale Value.
								ControlToValue(ControlCE)

								' bTextEmpty ends up True when the converted value is not empty.
								' The handler receives that flag, and the grid search below runs
								' only when it is False.
								bTextEmpty = IsValueEmpty(ControlCE, ControlCE.Value) = False

								'Evento utente di direct search grid (con testo)
								RaiseEvent SearchingDirectGrid(ControlCE.Name, bTextEmpty)

								If (bTextEmpty = False) Then
									' When EventSearchGrid returns True the key is marked handled.
									' The code still goes on to the bind and next-control steps
									' below.
									If EventSearchGrid(ControlCE, True) Then
										e.Handled = True
									End If
								End If
							End If

							' Fields bound to a grid convert their text and push it through
							' EventGridBind before focus moves on.
							If (ControlCE.GridBind <> "") Then
								'Conversione da testo a valore
								ControlToValue(ControlCE)

								'Gestione grid bind diretta
								EventGridBind(ControlCE)
							End If

							'Attiva il successivo controllo
							FocusNextControl(ControlCE.Name)
							' Enter moves forward with buttons allowed, unlike the arrow keys,
							' which pass NoButton True.
							e.Handled = True

						End If
					End With


				Case Keys.Delete
					Select Case ControlCE.ControlType
						Case eControlType.DataGrid
							DataGrid = DirectCast(ControlCE.Container(ControlCE.ControlIndex), DataGrid)
							' Rows are deleted only on grids that allow deletion and that show at
							' least one row.
							If ControlCE.GridRowDelete Then
								If DataGrid.VisibleRowCount <> 0 Then
									GridRowDelete(ControlCE, DataGrid)
									.Handled = True
								End If
							End If

					End Select

				Case Keys.Escape
					'Chiama la ricerca con chiave di ricerca se valorizzata
					If ((ControlCE.GridSearch) AndAlso FocusFirstControlSearchKey(ControlCE)) Then
						.Handled = True
						Exit Sub
					End If


					'Variabile di uscita necessariamente vuota
					sKeyEscapeFocus = ""
					' Both outputs are reset before the event, so a handler that sets neither
					' leads to the close branch.
					bKeyEscapeCancel = False
					'Evento utente di escape (forza il controllo successivo)
					RaiseEvent KeyEscape(ControlCE.Name, sKeyEscapeFocus, bKeyEscapeCancel)

					'Forza il controllo successivo;
					If sKeyEscapeFocus <> "" Then
						' Jumping to the control chosen by the handler skips validation of the
						' field being left.
						m_NoValidating = True
						Focus(sKeyEscapeFocus, False, ControlCE.Name)
						.Handled = True

						'Esci dalla ricerca di chiave di ricerca
					ElseIf bKeyEscapeCancel Then
						.Handled = True

					Else
						'Attivo il Click del pulsante manuale (chiude/Esce)
						EventClose()
						' Without a redirect or a cancel, Escape closes the mask.
						.Handled = True

					End If

			End Select
		End With

	End Sub


	''' <summary>
	''' Returns True for backspace, Enter and Escape, so the caller can treat them as control keys.
	''' Enter and Escape are also marked handled so the TextBox does not receive them, while
	''' backspace is left for normal editing.
	''' </summary>
	Private Function ControlKeyPress(ByRef ControlCE As GoControlCE, ByRef e As KeyPressEventArgs) As Boolean

		'Traduzione carattere nella tastiera associata
		Select Case e.KeyChar

			'Backspace 
			Case ChrW(8)
				Return True

				'Carriage return;
			Case ChrW(13)
				e.Handled = True
				Return True

				'Esc 
			Case ChrW(27)
				e.Handled = True
				Return True

		End Select

		Return False
	End Function


	''' <summary>
	''' Numeric and date types count as empty at zero, which is what TextToValue gives for blank
	''' input. Other types count as empty when their text is blank after trimming.
	''' </summary>
	Private Function IsValueEmpty(ByRef ControlCE As GoControlCE, ByVal Value As Object) As Boolean

		'Tipo di varibile
		Select Case ControlCE.VarType

				'Valori interi
			Case eVarType.VarDate, eVarType.VarDateShort, eVarType.VarNumberDecimal, eVarType.VarNumberInt16, eVarType.VarNumberInt32
				Return Convert.ToDecimal(Value) = 0

			Case Else
				Return Value.ToString.Trim = ""

		End Select

	End Function


	Public Function IsNumericExt(ByVal Expression As String) As Boolean

		'Controlla che sia un valore alfabetico
		If (Expression.Trim = "") Or (System.Text.RegularExpressions.Regex.IsMatch(Expression, "[A-Za-z]")) Then
			Return False
		Else
			Return IsNumeric(Expression)
		End If

	End Function


	''' <summary>
	''' Accepts only text of exactly 10 characters in dd, separator, mm, separator, yyyy layout.
	''' Each part must be numeric, and every failed check returns False.
	''' </summary>
	Private Function IsDateExt(ByVal Expression As String) As Boolean

		Dim MM As Integer
		Dim DD As Integer
		Dim YY As Integer
		Dim ValueDateCorrect As Boolean = False

		If Expression.Length = 10 Then
			If Expression.Substring(2, 1) = m_DateSeparator Then
				If Expression.Substring(5, 1) = m_DateSeparator Then
					If IsNumericExt(Expression.Substring(0, 2)) Then
						If IsNumericExt(Expression.Substring(3, 2)) Then
							If IsNumericExt(Expression.Substring(6, 4)) Then
								DD = Integer.Parse(Expression.Substring(0, 2))
								MM = Integer.Parse(Expression.Substring(3, 2))
								YY = Integer.Parse(Expression.Substring(6, 4))

								' An all-zero date is refused here. ControlValidating skips this
								' check for a stored 0, so only a non-zero value that formats back
								' to zeros reaches it.
								If DD = 0 And MM = 0 And YY = 0 Then
									Exit Function

								ElseIf DD >= 1 Then
									Select Case MM
										Case 2
											' Any year divisible by 4 is treated as a leap year,
											' so 29 February passes for such years and fails for
											' others.
											If YY Mod 4 = 0 Then
												If DD > 29 Then Exit Function
											ElseIf DD > 28 Then
												Exit Function
											End If

										Case 4, 6, 9, 11
											If DD > 30 Then Exit Function

										Case Else
											If DD > 31 Then Exit Function
									End Select

									' The month range is checked after the day limits. For
									' example, month 13 with day 31 passes the default 31-day
									' limit and is refused here.
									If MM < 1 Or MM > 12 Then Exit Function

									ValueDateCorrect = True
								End If
							End If
						End If
					End If
				End If
			End If
		End If

		Return ValueDateCorrect
	End Function

	''' <summary>
	''' Returns True when the control must keep focus (rejected, or accepted but told to stay) and
	''' False when focus may leave. FocusNextControl is passed ByRef to both handlers. Controls that
	''' cannot take focus, or that are disabled or hidden, always pass.
	''' </summary>
	Private Function ControlValidating(ByRef ControlCE As GoControlCE, ByRef FocusNextControl As String) As Boolean
		Dim Validating As eValidating

		'Dichiarazioni esitenti
		If ControlCE.ControlWithFocus = False Then Return False
		If ControlCE.Enabled = False Then Return False
		If ControlCE.Visible = False Then Return False

		'Blocca l'esecuzione dell'eccessiva chiamata ricorsiva
		If ControlCE.ValidatingExecuting Then
			Return False
		Else
			ControlCE.ValidatingExecuting = True
		End If

		'Verifica tipologie particolari
		With ControlCE

			Select Case .VarType

				Case eVarType.VarNumberInt16
					' Value may hold a Decimal here when TextToValue found the text out of Int16
					' range. For example, 40000 fails this check and keeps focus.
					If .Value < Int16.MinValue Then
						ControlCE.ValidatingExecuting = False
						Return True

					ElseIf .Value > Int16.MaxValue Then
						ControlCE.ValidatingExecuting = False
						Return True
					End If

				Case eVarType.VarNumberInt32
					If .Value < Int32.MinValue Then
						ControlCE.ValidatingExecuting = False
						Return True

					ElseIf .Value > Int32.MaxValue Then
						ControlCE.ValidatingExecuting = False
						Return True
					End If

				Case eVarType.VarDate
					' A stored 0 means an empty date and is not checked. Any other value is
					' formatted back to text and checked with IsDateExt.
					If CInt(.Value) <> 0 Then
						If IsDateExt(ValueToText(ControlCE, .Value, True, 0, 0)) = False Then
							ControlCE.ValidatingExecuting = False
							Return True
						End If
					End If

				Case eVarType.VarDateShort
					If CInt(.Value) <> 0 Then
						' The formatted month-year text gets a day of 01 in front so IsDateExt can
						' check it as a full date.
						If IsDateExt("01" & m_DateSeparator & ValueToText(ControlCE, .Value, True, 0, 0)) = False Then
							ControlCE.ValidatingExecuting = False
							Return True
						End If
					End If

			End Select

		End With

		'Controllo non nullo o vuoto
		If (ControlCE.TextEmpty = False) And (IsValueEmpty(ControlCE, ControlCE.Value)) Then
			' TextEmpty False makes the field required, so an empty value keeps focus before any
			' handler runs.
			ControlCE.ValidatingExecuting = False
			Return True
		End If

		'Validating 1 da testo a valore
		Validating = eValidating.Ok
		RaiseEvent Validating1(ControlCE.Name, FocusNextControl, Validating)
		' Ok falls through to the next stage. OkAndExit and OkAndNotExit record the value as
		' accepted and end here, letting focus leave or keeping it. Cancel keeps focus without
		' recording the value.
		Select Case Validating
			Case eValidating.Ok
			Case eValidating.OkAndExit
				ControlCE.ValuePrevious = ControlCE.Value
				ControlCE.ValidatingExecuting = False
				Return False

			Case eValidating.OkAndNotExit
				ControlCE.ValuePrevious = ControlCE.Value
				ControlCE.ValidatingExecuting = False
				Return True

			Case eValidating.Cancel
				ControlCE.ValidatingExecuting = False
				Return True
		End Select

		'Validating 2 solo se diverso da valore precedente
		If (ControlCE.ValuePrevious Is Nothing) Or (Not ControlCE.Value.Equals(ControlCE.ValuePrevious)) Then

			' Validating still holds Ok from the first stage here, so a handler that leaves it
			' alone lets validation continue.
			RaiseEvent Validating2(ControlCE.Name, FocusNextControl, Validating)
			Select Case Validating
				Case eValidating.Ok
				Case eValidating.OkAndExit
					'Conversione ultimo valore confermato
					ControlCE.ValuePrevious = ControlCE.Value
					ControlCE.ValidatingExecuting = False
					Return False

				Case eValidating.OkAndNotExit
					'Conversione ultimo valore confermato
					ControlCE.ValuePrevious = ControlCE.Value
					ControlCE.ValidatingExecuting = False
					Return True

				Case eValidating.Cancel
					ControlCE.ValidatingExecuting = False
					Return True
			End Select

			'Conservazione indice nel controllo corrente "area metodo di ricerca e apprendimento"
			If ControlCE.SearchTableCommand <> "" Then
				' A lookup through EventSearchTable that returns True keeps focus on this control.
				If EventSearchTable(ControlCE) Then
					ControlCE.ValidatingExecuting = False
					Return True
				End If
			End If

		End If


		' Recording the accepted value means an unchanged field skips Validating2 and the table
		' search the next time it is validated.
		ControlCE.ValuePrevious = ControlCE.Value
		ControlCE.ValidatingExecuting = False
		Return False

	End Function


	''' <summary>
	''' Validates m_Controls from StartIndex to EndIndex inclusive. The loop does not run when
	''' StartIndex is greater than EndIndex. It stops at the first failing TextBox, focuses it and
	''' returns True, and returns False when every control passes.
	''' </summary>
	Private Function ControlsValidating(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As Boolean

		Dim ControlCE As GoControlCE
		Dim bireturn As Boolean
		Dim Focus1 As String

		'Variabile di scorrimento globale
		m_ActiveControlsValidating = True

		For iIndex2 As Integer = StartIndex To EndIndex
			ControlCE = DirectCast(m_Controls.Item(iIndex2), GoControlCE)

			Select Case ControlCE.ControlType

					'Check per l'uscita dal campo
				Case eControlType.TextBox
					' Disabled or hidden text boxes are skipped here as well as inside
					' ControlValidating.
					If ControlCE.Enabled = False Then Continue For
					If ControlCE.Visible = False Then Continue For

					'Chiamata evento validating
					Focus1 = ""
					If ControlValidating(ControlCE, Focus1) Then
						m_ActiveControlsValidating = False
						Focus(ControlCE.Name, False, "")
						Return True
					End If

					'Conservazione indice nel controllo corrente
				Case eControlType.LabelBox
					If ControlCE.SearchTableCommand <> "" Then
						' LabelBox controls in the range only refresh their search-table lookup,
						' and the result does not stop the walk.
						bireturn = EventSearchTable(ControlCE)
					End If

			End Select

		Next

		'Variabile di scorrimento globale
		m_ActiveControlsValidating = False

		Return False
	End Function


	''' <summary>
	''' Builds a grey copy of the image for a disabled look by averaging the three channels; for
	''' example, (30, 60, 90) becomes 60. Pure black becomes 192 (light grey), so black glyphs
	''' appear faded. Colours are rebuilt without the source alpha.
	''' </summary>
	Private Function BitmapToDisableState(ByVal SourceBitmap As Bitmap) As Bitmap

		Dim DestinationBitmap As New Bitmap(SourceBitmap.Width, SourceBitmap.Height)

		Dim c As Color
		Dim iValue As Integer
		For c2 As Integer = 0 To DestinationBitmap.Height - 1
			For c1 As Integer = 0 To DestinationBitmap.Width - 1
				c = SourceBitmap.GetPixel(c1, c2)
				If c.R = 0 And c.G = 0 And c.B = 0 Then
					iValue = 192
				Else
					iValue = (CInt(SourceBitmap.GetPixel(c1, c2).R) + SourceBitmap.GetPixel(c1, c2).G + SourceBitmap.GetPixel(c1, c2).B) \ 3
				End If
				DestinationBitmap.SetPixel(c1, c2, Color.FromArgb(iValue, iValue, iValue))
			Next
		Next

		Return DestinationBitmap

	End Function


	Private Function SetTextNumberDecimals(ByRef ControlCE As GoControlCE, Optional ByVal RowIndex As Integer = 0, Optional ByVal ColumnIndex As Integer = 0) As Integer
		Dim TextNumberDecimals1, TextNumberDecimals2 As String
		Dim iReturn As Integer
		Dim sTextNumberDecimals As String
		' A non-zero ColumnIndex takes the setting and stores the result on that grid column; zero
		' uses the control itself.
		If ColumnIndex <> 0 Then
			sTextNumberDecimals = ControlCE.GridColumnItem(ColumnIndex).TextNumberDecimals
		Else
			sTextNumberDecimals = ControlCE.TextNumberDecimals
		End If

		Dim sSplit() As String

		'Ricerca se è un numero o una formula
		If IsNumericExt(sTextNumberDecimals) Then
			' A plain number such as "2" is used directly as the decimal count.
			iReturn = Integer.Parse(sTextNumberDecimals)
		Else
			' Any other text is split on ":" into a name and a source for Value. Two parts look
			' the source up with row -1, three parts use RowIndex and the third part as an extra
			' argument, and any other count passes the whole text with an empty second part.
			sSplit = sTextNumberDecimals.Split(":"c)

			Select Case UBound(sSplit)
				Case 1
					TextNumberDecimals1 = sSplit(0).Trim
					TextNumberDecimals2 = Value(sSplit(1).Trim, True, -1, "").ToString

				Case 2
					TextNumberDecimals1 = sSplit(0).Trim
					TextNumberDecimals2 = Value(sSplit(1), True, RowIndex, sSplit(2)).ToString

				Case Else
					TextNumberDecimals1 = sTextNumberDecimals
					TextNumberDecimals2 = ""

			End Select

			'Evento utente per filtri (on code)
			RaiseEvent GetNumberDecimals(ControlCE.Name, _
			TextNumberDecimals1, TextNumberDecimals2, _
			iReturn)

		End If

		If ColumnIndex <> 0 Then
			ControlCE.GridColumnItem(ColumnIndex).TextNumberDecimalsValue = iReturn
		Else
			ControlCE.TextNumberDecimalsValue = iReturn
		End If

	End Function


	''' <summary>
	''' Syncs the Enabled state of each function-key control on the active control's page. The key's
	''' PictureBox is repainted only when that state changes or ForceReDraw is True, so unchanged
	''' keys are not redrawn on every focus change.
	''' </summary>
	Private Sub KeyFunctionDrawState(ByRef ControlCE As GoControlCE, ByVal ForceReDraw As Boolean)
		Dim GoControlCE As GoControlCE
		Dim GoControlPageCE As GoControlPageCE
		Dim bEnabled As Boolean
		Dim PictureBox As PictureBox

		'Pagina attiva
		GoControlPageCE = DirectCast(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE)

		'Tutti i FKey della pagina
		For iIndex1 As Integer = 1 To GoControlPageCE.KeyFunctionCount
			' A key is enabled when its name is a whole entry of KeyFunction, ignoring case. The
			' picture is redrawn only when its state changes, unless ForceReDraw is set.
			bEnabled = ControlCE.HasKeyFunction(GoControlPageCE.KeyFunctionItem(iIndex1).Name)

			' A key item's Name is also its key in m_Controls, which links the key to its own
			' GoControlCE.
			GoControlCE = DirectCast(m_Controls.Item(GoControlPageCE.KeyFunctionItem(iIndex1).Name), GoControlCE)

			If (GoControlCE.Enabled <> bEnabled) Or ForceReDraw Then
				GoControlCE.Enabled = bEnabled
				PictureBox = DirectCast(ControlCE.Container(GoControlPageCE.KeyFunctionItem(iIndex1).ControlIndex), PictureBox)
				PictureBox.Refresh()
			End If

		Next iIndex1
	End Sub


	'La funzione informa se alla chiave è associata la funzione (ControlName) del controllo in oggetto
	Private Function KeyFunctionCodeExists(ByRef ControlCE As GoControlCE, ByVal KeyCode As String) As Boolean
		Dim bReturn As Boolean
		Dim GoControlPageCE As GoControlPageCE

		bReturn = False
		GoControlPageCE = DirectCast(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE)
		For iIndex1 As Integer = 1 To GoControlPageCE.KeyFunctionCount
			' The first key whose KeyCode matches, ignoring case, decides the result. A code with
			' no match gives False.
			If StrComp(KeyCode, GoControlPageCE.KeyFunctionItem(iIndex1).KeyCode, CompareMethod.Text) = 0 Then
				bReturn = ControlCE.HasKeyFunction(GoControlPageCE.KeyFunctionItem(iIndex1).Name)
				Exit For
			End If
		Next

		Return bReturn
	End Function


	'Informa la funzione associata alla codice tasto
	Private Function KeyFunctionName(ByRef ControlCE As GoControlCE, ByVal KeyCode As String) As String
		Dim sReturn As String
		Dim GoControlPageCE As GoControlPageCE

		sReturn = ""
		GoControlPageCE = DirectCast(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE)
		For iIndex1 As Integer = 1 To GoControlPageCE.KeyFunctionCount
			' Returns the name of the first key whose code matches, ignoring case, or an empty
			' string when none matches.
			If StrComp(KeyCode, GoControlPageCE.KeyFunctionItem(iIndex1).KeyCode, CompareMethod.Text) = 0 Then
				sReturn = GoControlPageCE.KeyFunctionItem(iIndex1).Name
				Exit For
			End If
		Next

		Return sReturn
	End Function


	''' <summary>
	''' Finds the next control after Name that can take focus, is enabled and is visible, skipping
	''' buttons when NoButton is True. On the same page, focus moves by WinForms tab order from the
	''' current control instead of to the control found. On another page, Focus switches to it by
	''' name. If no candidate exists, focus does not move.
	''' </summary>
	Private Sub FocusNextControl(ByVal Name As String, Optional ByVal NoButton As Boolean = False)

		Dim ControlCEFocus As GoControlCE
		Dim ControlCECurrent As GoControlCE

		'Puntatore al controllo corrente
		ControlCECurrent = DirectCast(m_Controls.Item(Name), GoControlCE)
		' The collection is 1-based, so the search runs from the next index up to Count.
		For iIndex As Integer = ControlCECurrent.Index + 1 To m_Controls.Count
			ControlCEFocus = DirectCast(m_Controls.Item(iIndex), GoControlCE)

			If (ControlCEFocus.ControlWithFocus _
			And ControlCEFocus.Enabled _
			And ControlCEFocus.Visible) _
			AndAlso ( _
			(ControlCEFocus.ControlType <> eControlType.Button) _
			Or _
			(ControlCEFocus.ControlType = eControlType.Button And NoButton = False) _
			) Then

				If StrComp(ControlCECurrent.Page, ControlCEFocus.Page, CompareMethod.Text) = 0 Then
					Me.SelectNextControl(ControlCECurrent.Container(ControlCECurrent.ControlIndex), True, True, True, True)
				Else
					Focus(ControlCEFocus.Name, False, "")
				End If

				Exit For
			End If

		Next iIndex

	End Sub


	Private Sub FocusPreviousControl(ByVal Name As String, Optional ByVal NoButton As Boolean = False)

		Dim ControlCEFocus As GoControlCE
		Dim ControlCECurrent As GoControlCE

		'Puntatore al controllo corrente
		ControlCECurrent = DirectCast(m_Controls.Item(Name), GoControlCE)
		' The same eligibility rules as FocusNextControl apply, searching backwards down to index
		' 1. On the same page, focus moves back by reverse tab order.
		For iIndex As Integer = ControlCECurrent.Index - 1 To 1 Step -1
			ControlCEFocus = DirectCast(m_Controls.Item(iIndex), GoControlCE)

			If (ControlCEFocus.ControlWithFocus _
			And ControlCEFocus.Enabled _
			And ControlCEFocus.Visible) _
			AndAlso ( _
			(ControlCEFocus.ControlType <> eControlType.Button) _
			Or _
			(ControlCEFocus.ControlType = eControlType.Button And NoButton = False) _
			) Then

				If StrComp(ControlCECurrent.Page, ControlCEFocus.Page, CompareMethod.Text) = 0 Then
					Me.SelectNextControl(ControlCECurrent.Container(ControlCECurrent.ControlIndex), False, True, True, True)
				Else
					Focus(ControlCEFocus.Name, False, "")
				End If

				Exit For
			End If

		Next iIndex

	End Sub


	Private Sub FocusFirstControlPage(ByVal Page As String)

		Dim ControlCE As GoControlCE
		Dim ControlPageCE As GoControlPageCE

		ControlPageCE = DirectCast(m_ControlsPage.Item(Page), GoControlPageCE)
		' A ControlStartIndex of 0 marks a page with no controls, so there is nothing to focus.
		If ControlPageCE.ControlStartIndex = 0 Then Exit Sub

		For iIndex As Integer = ControlPageCE.ControlStartIndex To ControlPageCE.ControlEndIndex
			ControlCE = DirectCast(m_Controls(iIndex), GoControlCE)

			If ControlCE.ControlWithFocus And ControlCE.Enabled And ControlCE.Visible Then
				Focus(ControlCE.Name, False, "")
				Exit For
			End If

		Next iIndex

	End Sub


	'Il comando cerca il primo controllo visibile nella pagina selezionata con chiave di ricerca non vuota
	Private Function FocusFirstControlSearchKey(ByRef ControlCE As GoControlCE) As Boolean

		' Scans the active control's page for the first visible control with a non-empty
		' SearchKey, whether enabled or not. It returns True once focus has moved there.
		For iIndexScroll As Integer = DirectCast(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE).ControlStartIndex To DirectCast(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE).ControlEndIndex

			If (DirectCast(m_Controls(iIndexScroll), GoControlCE).SearchKey <> "") And (DirectCast(m_Controls(iIndexScroll), GoControlCE).Visible) Then
				Focus(DirectCast(m_Controls.Item(iIndexScroll), GoControlCE).Name, False, "")
				Return True
			End If

		Next iIndexScroll

		Return False
	End Function


	Private Sub GridRowDelete(ByRef ControlCE As GoControlCE, ByRef cDataGrid As DataGrid)
		Dim Cancel As Boolean
		Dim Deleting As eDeleting

		Cancel = False
		' The handler starts from OkAndMessage, so a handler that leaves it unchanged gets the
		' confirmation prompt.
		Deleting = eDeleting.OkAndMessage
		RaiseEvent RowDeleting(ControlCE.Name, cDataGrid, Deleting)
		Select Case Deleting

			Case eDeleting.OkAndMessage
				' DefaultButton2 makes No the default answer, so pressing Enter on the prompt does
				' not delete the row.
				If MsgBox(GetMessage("Confermi la cancellazione ?", "Are you sure to proced to delete ?"), _
				MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

			Case eDeleting.Cancel
				Exit Sub

			Case eDeleting.OkAndNotMessage

		End Select
		RaiseEvent RowDelete(ControlCE.Name, cDataGrid, Cancel)
		If Cancel Then Exit Sub

		' The row is deleted through the grid's binding source at the current row index, which
		' assumes the grid rows match the binding source order.
		DirectCast(ControlCE.GridBindingSource.Item(cDataGrid.CurrentRowIndex), DataRowView).Delete()

		' After deletion, the new current row is highlighted again and the bottom labels are
		' refreshed from it.
		GridSelectCurrentRow(ControlCE)
	End Sub


	Private Sub GridSelectCurrentRow(ByRef ControlCE As GoControlCE)
		Dim DataGrid As DataGrid
		Dim Label As Label
		Dim sValue As String
		Dim DataRowView As DataRowView

		'Puntatore al controllo
		DataGrid = DirectCast(ControlCE.Container(ControlCE.ControlIndex), DataGrid)

		'Verifica di esistenza di un record
		If DataGrid.VisibleRowCount = 0 Then Exit Sub

		With DataGrid

			'Seleziona la prima colonna e la riga attuale scelta
			.Select(.CurrentCell.RowNumber)

			'Formattazione cella
			For GridColumn As Integer = 1 To ControlCE.GridColumnsCount

				' Only visible columns placed at the bottom have labels. Each label shows the
				' current row's field, formatted with that column's settings, and CellFormat may
				' change the text before it is assigned.
				If (ControlCE.GridColumnItem(GridColumn).Visible) And (ControlCE.GridColumnItem(GridColumn).Position = ePosition.Bottom) Then

					DataRowView = DirectCast(ControlCE.GridBindingSource.Item(.CurrentCell.RowNumber), DataRowView)
					Label = DirectCast(ControlCE.Container(ControlCE.GridColumnItem(GridColumn).LabelIndex), Label)
					' The row and column indexes make ValueToText use the column's own formatting,
					' such as its decimal count.
					sValue = ValueToText(ControlCE, DataRowView.Item(ControlCE.GridColumnItem(GridColumn).DbField), True, .CurrentRowIndex, GridColumn)
					RaiseEvent CellFormat(ControlCE.Name, ControlCE.GridColumnItem(GridColumn).Name, _
					sValue, _
					DataRowView)
					Label.Text = sValue

				End If
			Next GridColumn
		End With

	End Sub

End Class
