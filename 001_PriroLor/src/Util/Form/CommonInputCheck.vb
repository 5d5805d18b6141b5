Option Compare Text

Namespace Util.Form
<Runtime.InteropServices.ComVisible(False)>
Public Class CommonInputCheck

	''' <summary>
	''' Gestisce le combination di keys CTRL-C(or X/V) procurando le normali operazione di copy/cut/paste textbox. Utile per il rispetto del supporto del keyboard layout italian.
	''' </summary>
	''' <returns> TRUE if IL HOTKEYS GESTITO: handler e' individuato dalla caller function </returns>
	''' <remarks> Come da formulazione valore boolean valido SOLO per la stessa caller function </remarks>
	Public Shared Function KeyDownHotKeysHandler(txSender As TextBox, e As KeyEventArgs) As Boolean
		If Not e.Control Then Return False
		e.SuppressKeyPress = True
		Select Case e.KeyCode
			Case Keys.C
				txSender.Copy()
			Case Keys.X
				txSender.Cut()
			Case Keys.V
				txSender.Paste()
			Case Else
				e.SuppressKeyPress = False
		End Select
		Return e.SuppressKeyPress
	End Function


	''' <summary> Solo cifre (e' supportato solo il segno meno, per negativizzare il numero ed e' possibile sopprimere <c>unsigned=True</c>) </summary>
	Public Shared Function KeyPressIntValidation(txSender As TextBox, e As KeyPressEventArgs, Optional unsigned As Boolean = False) As Boolean
		' 8 is backspace, 45 is '-', 48-57 are '0'-'9'. A minus is accepted at any position;
		' TextChangeIntValidation sorts out the result.
		Dim key As Int16 = Asc(e.KeyChar)
		If key = 8 Then
			e.Handled = False
		ElseIf Not unsigned AndAlso key = 45 Then
			e.Handled = False
		ElseIf key >= 48 AndAlso key <= 57 Then
			e.Handled = False
		Else
			e.Handled = True
		End If
		Return Not e.Handled
	End Function

	Public Shared Function KeyPressHexValidation(txSender As TextBox, e As KeyPressEventArgs) As Boolean
		Dim key As Int16 = Asc(e.KeyChar)
		If key = 8 Then
			e.Handled = False
		ElseIf (key >= 48 AndAlso key <= 57) OrElse (key >= 65 AndAlso key <= 70) Then
			e.Handled = False
		ElseIf key >= 97 AndAlso key <= 102 Then
			e.KeyChar = Chr(key - 32)
			e.Handled = False
		Else
			e.Handled = True
		End If
		Return Not e.Handled
	End Function

	''' <summary> Check sulla conversione da string a intero </summary>
	''' <returns> TRUE se la textbox e' valido ovvero contiene un numero intero valido, la conversione da stringa e' stata portata a buon fine </returns>
	Public Shared Function TextChangeIntValidation(txSender As TextBox, Optional min As Int64 = Int64.MinValue, Optional max As Int64 = Int64.MaxValue, Optional alert As Boolean = False) As Boolean
		' Each correction assigns Text, which raises TextChanged again, so a handler calling this
		' checks the corrected text on the next pass. The corrected pass returns False.
		If txSender.TextLength = 0 Then
			txSender.Text = "0"
			txSender.Select(1, 0)
			Return False
		ElseIf txSender.TextLength = 1 AndAlso txSender.Text(0) = "-" Then
			Return False
		ElseIf txSender.TextLength = 2 AndAlso txSender.Text(0) = "0" AndAlso txSender.Text(1) = "-" Then
			txSender.Text = "-"
			txSender.Select(1, 0)
			Return False
		' Val gives a Double, whose text turns 16 or more digits into a rounded exponent, so text
		' that is already an Int64 in its plain form is kept as it is.
		ElseIf CStr(Val(txSender.Text)) <> txSender.Text AndAlso Not (Int64.TryParse(txSender.Text, Nothing) AndAlso Int64.Parse(txSender.Text).ToString = txSender.Text) Then
			txSender.Text = Val(txSender.Text)
			txSender.Select(txSender.TextLength, 0)
			Return False
		ElseIf Val(txSender.Text) < min Then
			If alert Then MsgBox("Inserire un valore valido!" & vbNewLine _
					& "(Intero tra " & min & " e " & max & " compresi)", MsgBoxStyle.Exclamation)
			txSender.Text = min
			txSender.Select(txSender.TextLength, 0)
			Return False
		ElseIf Val(txSender.Text) > max Then
			If alert Then MsgBox("Inserire un valore valido!" & vbNewLine _
					& "(Intero tra " & min & " e " & max & " compresi)", MsgBoxStyle.Exclamation)
			txSender.Text = max
			txSender.Select(txSender.TextLength, 0)
			Return False
		Else
			Return True
		End If
	End Function

	Public Shared Function TextChangeStringValidation(txSender As TextBox, Optional maxLen As UInt32? = Nothing, Optional trim As Boolean = False, Optional alert As Boolean = False) As Boolean
		' Trimming happens first. The length limit applies on the next TextChanged pass.
		If trim AndAlso txSender.Text.Trim <> txSender.Text Then
			txSender.Text = txSender.Text.Trim
			txSender.Select(txSender.TextLength, 0)
			Return False
		ElseIf maxLen.HasValue AndAlso txSender.TextLength > maxLen Then
			If alert Then MsgBox("Limite caratteri raggiunto!" & vbNewLine _
					& "(Massimo " & maxLen.Value & " caratteri)", MsgBoxStyle.Exclamation)
			txSender.Text = txSender.Text.Substring(0, maxLen.Value)
			txSender.Select(maxLen.Value, 0)
			Return False
		Else
			Return True
		End If
	End Function

	''' <param name="minLen"> numero minimo di caratteri/cifre: conversione eseguita per anteporre '0' fino a raggiungere il numero di cifre </param>
	''' <param name="maxLen"> numero massimo di caratteri/cifre </param>
	Public Shared Function TextChangeHexValidation(txSender As TextBox, Optional maxLen As UInt32? = Nothing, Optional minLen As UInt32? = Nothing, Optional alert As Boolean = False) As Boolean
		Static STR_HEX_DIGIT As String = "0123456789ABCDEF"
		' Any character outside 0-9 A-F is removed, including lowercase letters that arrive
		' without KeyPress, e.g. by paste.
		If Not txSender.Text.All(Function(c As Char) STR_HEX_DIGIT.Contains(c)) Then
			txSender.Text = New String(txSender.Text.Where(Function(c As Char) STR_HEX_DIGIT.Contains(c)).ToArray)
			txSender.Select(txSender.TextLength, 0)
			Return False
		Else
			' Pads with leading zeros. "A" with minLen 4 gives "000A". This pass can still return
			' True.
			If minLen.HasValue AndAlso txSender.TextLength < minLen Then
				txSender.Text = New String("0", minLen - txSender.TextLength) & txSender.Text
				txSender.Select(minLen.Value, 0)
			End If
			If maxLen.HasValue AndAlso txSender.TextLength > maxLen Then
				'Eliminazione delle sole '0' a sinistra
				Dim locI As Int32 = 0
				While locI < txSender.TextLength AndAlso txSender.Text(locI) = "0"
					locI += 1
				End While
				' If the leading zeros cover the excess, only zeros are dropped. "00ABC" with
				' maxLen 3 gives locI 2 >= 2, so the result is "ABC".
				If locI >= txSender.TextLength - maxLen Then
					txSender.Text = txSender.Text.Substring(txSender.TextLength - maxLen, maxLen)
					txSender.Select(maxLen.Value, 0)
				Else
					If alert Then MsgBox("Limite caratteri raggiunto!" & vbNewLine _
						& "(Massimo " & maxLen.Value & " caratteri)", MsgBoxStyle.Exclamation)
					' Otherwise maxLen digits are kept after the zeros. "0ABCD" with maxLen 3
					' gives "ABC".
					txSender.Text = txSender.Text.Substring(locI, maxLen.Value)
					txSender.Select(maxLen.Value, 0)
				End If
				Return False
			Else
				Return True
			End If
		End If
	End Function

End Class
End Namespace
