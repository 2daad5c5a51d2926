' Turns raw field text into display text according to a type name and a format string, and
' provides Windows Forms helpers that clear, enable or show controls and switch toolbar buttons.
' FormataDados is the entry point for formatting. When a format starts with a digit it hands off
' to FormatPerson, which reads the comma-separated descriptor that ParseFormat builds from an edit
' mask such as "999.999-99". Bad input is reported by returning an empty string and setting the
' shared flag Mula.Sucesso to False. This code only ever sets that flag to False, so callers must
' reset it themselves before checking it.
Imports ACBrLib.Core.MDFe
Imports ACBrLib.Core.NFe
Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports AGEDeclares.Mula

Partial Module Aplicacao

    ''' <summary>
    ''' Typevb is matched case-insensitively and picks the branch. Empty Valor or Formato comes back
    ''' untouched. In the numeric branches, text that Decimal.TryParse rejects leaves vD at 0, so it
    ''' is formatted as zero rather than reported.
    ''' </summary>
    Public Function FormataDados(ByVal Valor As String, ByVal Formato As String, ByVal Typevb As String, Optional ByVal Tam As Integer = 0) As String
        Dim vD As Decimal
        vD = 0
        If Formato = "" Or Valor = "" Then FormataDados = Valor : Exit Function
        Select Case Typevb.ToLower
            Case "double", "system.double", "decimal", "system.decimal", "number"
                Decimal.TryParse(Valor, vD)
                Valor = vD.ToString(Formato)
            Case "integer", "system.int64", "system.int32", "system.int16"
                Select Case Formato.ToLower
                    ' Positive numbers are formatted. Numeric text that parses to zero, such as
                    ' "000", is kept exactly as typed. Negative values are formatted, and text
                    ' that does not parse becomes a formatted zero.
                    Case "n0", "#0"
                        Decimal.TryParse(Valor, vD)
                        Dim IsNum = IsNumeric(Valor)
                        Select Case True
                            Case vD > 0
                                Valor = vD.ToString(Formato)
                            Case True = IsNum And vD = 0
                                Valor = Valor
                            Case Else
                                Valor = vD.ToString(Formato)
                        End Select
                    Case "hh:mm"
                        ' Valor is expected to hold at most four digits. It is zero-padded on the
                        ' left, so "930" becomes "0930" and then "09:30". Prefixing today's date
                        ' lets IsDate reject impossible times such as "25:75".
                        Valor = New String("0", 4 - Valor.Length) & Valor
                        Valor = String.Format("{0}:{1}", Valor.Substring(0, 2), Valor.Substring(2, 2))
                        If IsDate(Now.ToShortDateString & " " & Valor) = False Then Valor = "" : Mula.Sucesso = False
                    Case "hh:mm:ss"
                        ' Works the same way with six digits: "93015" becomes "093015" and then
                        ' "09:30:15".
                        Valor = New String("0", 6 - Valor.Length) & Valor
                        Valor = String.Format("{0}:{1}:{2}", Valor.Substring(0, 2), Valor.Substring(2, 2), Valor.Substring(4, 2))
                        If IsDate(Now.ToShortDateString & " " & Valor) = False Then Valor = "" : Mula.Sucesso = False
                    ' Select Case tests the cases in order, so this postal-code mask is caught
                    ' before the all-zeros case below. Example: "1310100" gives the decimal
                    ' 1310100, and the custom pattern turns it into "01310-100". A conversion
                    ' failure clears the value but leaves Mula.Sucesso alone.
                    Case "00000-000"
                        Valor = Valor.Replace("-", "")
                        Try
                            vD = Convert.ToDecimal(Valor, CultureInfo.CurrentCulture)
                            Valor = String.Format("{0:" & Formato & "}", vD)
                        Catch ex As Exception
                            Valor = ""
                        End Try
                    ' Matches only when Formato is made entirely of zeros. For example, "000000"
                    ' turns "42" into "000042".
                    Case New String("0", Formato.Length)
                        Decimal.TryParse(Valor, vD)
                        Valor = vD.ToString(Formato)
                    Case Else
                        ' A format starting with a digit is treated as a ParseFormat descriptor.
                        ' Any other format is passed to Decimal.ToString.
                        If IsNumeric(Formato.Substring(0, 1)) Then
                            Valor = FormatPerson(Valor, Formato, Tam)
                        Else
                            Decimal.TryParse(Valor, vD)
                            Valor = vD.ToString(Formato)
                        End If
                End Select
            Case "date", "system.date"
                If IsDate(Valor) Then
                    Valor = CDate(Valor).ToString(Formato)
                Else
                    Try
                        ' Handles compact input: the slashes are stripped from the format, so
                        ' digits typed as ddMMyyyy parse against "dd/MM/yyyy". A null provider
                        ' means the current culture is used.
                        Valor=CDate( Date.ParseExact(Valor, Formato.Replace("/", ""), Nothing).ToString(Formato)).ToString(Formato)
                    Catch ex As Exception
                        Mula.Sucesso = False
                        Valor = ""
                    End Try
                End If
            Case "datetime", "system.datetime"
                ' Text that is not already a date is split at a space. Date plus time gets the
                ' date part parsed compactly and the time padded to six digits with colons. A bare
                ' date gets the current clock time appended. Only the first space-separated piece
                ' of Formato is applied to the date.
                If IsDate(Valor) = False Then
                    Dim parts() As String = Valor.Split(" ")
                    Dim vFormat() As String = Formato.Split(" ")
                    Try
                        Select Case parts.Length
                            Case 2
                                Dim d = CDate(Date.ParseExact(parts(0), vFormat(0).Replace("/", ""), CultureInfo.InvariantCulture).ToString(vFormat(0)))
                                parts(1) = New String("0", 6 - parts(1).Length) & parts(1)
                                parts(1) = String.Format("{0}:{1}:{2}", parts(1).Substring(0, 2), parts(1).Substring(2, 2), parts(1).Substring(4, 2))
                                Valor = d.ToString(vFormat(0)) & " " & parts(1)
                            Case Else
                                Dim d = CDate(Date.ParseExact(Valor, vFormat(0).Replace("/", ""), CultureInfo.InvariantCulture).ToString(vFormat(0)))
                                Valor = d.ToString(vFormat(0)) & " " & Now.ToString("HH:mm:ss")
                        End Select
                    Catch ex As Exception
                        Mula.Sucesso = False
                        Valor = ""
                    End Try
                Else
                    Return CDate(Valor).ToString(Formato)
                End If
            Case Else
                Select Case Formato.ToLower
                    Case "cnpjcpf"
                        ' Formatting is chosen by length alone: 14 characters, as in
                        ' "11222333000144", become "11.222.333/0001-44", and 11 characters, as in
                        ' "12345678901", become "123.456.789-01". Any other length clears the
                        ' value and flags failure.
                        If Valor.Length = 14 Then
                            Valor = String.Format("{0}.{1}.{2}/{3}-{4}",
                                Valor.Substring(0, 2), Valor.Substring(2, 3), Valor.Substring(5, 3),
                                Valor.Substring(8, 4), Valor.Substring(12, 2))
                        ElseIf Valor.Length = 11 Then
                            Valor = String.Format("{0}.{1}.{2}-{3}", Valor.Substring(0, 3), Valor.Substring(3, 3), Valor.Substring(6, 3), Valor.Substring(9, 2))
                        Else
                            Valor = "" : Mula.Sucesso = False
                        End If
                    Case "cnpj"
                        If Valor.Length = 14 Then
                            Valor = String.Format("{0}.{1}.{2}/{3}-{4}",
                                Valor.Substring(0, 2), Valor.Substring(2, 3), Valor.Substring(5, 3),
                                Valor.Substring(8, 4), Valor.Substring(12, 2))
                        Else
                            Valor = "" : Mula.Sucesso = False
                        End If
                    Case "cpf"
                        If Valor.Length = 11 Then
                            Valor = String.Format("{0}.{1}.{2}-{3}", Valor.Substring(0, 3), Valor.Substring(3, 3), Valor.Substring(6, 3), Valor.Substring(9, 2))
                        Else
                            Valor = "" : Mula.Sucesso = False
                        End If
                    Case "ncm"
                        ' "84713012" becomes "8471.30.12". Any characters beyond eight go into the
                        ' last group. Shorter text is returned unchanged and is not flagged as a
                        ' failure.
                        If Valor.Length >= 8 Then
                            Valor = String.Format("{0}.{1}.{2}", Valor.Substring(0, 4), Valor.Substring(4, 2), Valor.Substring(6, Valor.Length - 6))
                        End If
                    Case "padleft"
                        ' Tam is the target width. Text already that long or longer is not cut.
                        Valor = Valor.PadLeft(Tam, " ")
                    Case "padright"
                        Valor = Valor.PadRight(Tam, " ")
                    Case New String("0", Formato.Length)
                        Decimal.TryParse(Valor, vD)
                        Return vD.ToString(Formato)
                    Case "upper"
                        Valor = Valor.ToUpper
                    Case Else
                        ' Text is returned unchanged when the format does not start with a digit
                        ' and the value is not numeric.
                        If IsNumeric(Formato.Substring(0, 1)) Then
                            Return FormatPerson(Valor, Formato, Tam)
                        ElseIf IsNumeric(Valor) Then
                            Decimal.TryParse(Valor, vD)
                            Valor = vD.ToString(Formato)
                        End If
                End Select
        End Select
        Return Valor
    End Function

    ''' <summary>
    ''' Removes every occurrence of each character listed in varsignal. For example, "(11) 9-8" with
    ''' "()- " gives "1198".
    ''' </summary>
    Public Function ClearString(ByVal var As String, ByVal varsignal As String) As String
        'clear varstring (var) become special characters
        Dim intLen As Integer
        intLen = Len(varsignal)
        ClearString = var
        For i As Integer = 1 To intLen
            ClearString = ClearString.Replace(Mid(varsignal, i, 1), "")
        Next
    End Function

    ''' <summary>
    ''' Formato is a ParseFormat descriptor. Pairs of block length and literal are followed by a
    ''' final fill entry: a fill character plus E (pad left) or D (pad right) up to Tam. Example:
    ''' "12345678" with "3,.,3,-,2,0E" and Tam 8 gives "123.456-78". If Tam is smaller than Valor's
    ''' length, the fill count is negative, the constructor throws, and the outer handler returns
    ''' Valor unchanged.
    ''' </summary>
    Private Function FormatPerson(ByVal Valor As String, ByVal Formato As String, ByVal Tam As Integer) As String
        Dim Record() As String = Formato.Split(",")
        Dim l As Integer = Record.Length - 1
        Dim [Partial] As String = ""
        Dim Len = 0
        Try
            Dim PrinChar As String = Record(l).Substring(0, 1)
            Dim PrinType = Record(l).Last

            Select Case PrinType
                Case "E", "e" : Valor = New String(CType(PrinChar, Char), Tam - Valor.Length) & Valor
                Case "D", "d" : Valor += New String(CType(PrinChar, Char), Tam - Valor.Length)
                Case Else
                    Valor = New String(CType(PrinChar, Char), Tam - Valor.Length) & Valor
            End Select
            ' Clearing the fill entry makes it the empty literal after the last block, so the loop
            ' adds no trailing text.
            Record(l) = ""
            For x As Integer = 0 To l Step 2
                Try
                    [Partial] += Valor.Substring(Len, CInt(Record(x))) & Record(x + 1)
                    Len += Record(x)
                Catch ex As Exception
                    ' A block that runs past the end of the value, or a length that is not a
                    ' number, stops the loop and returns the padded value without separators.
                    [Partial] = Valor
                    Exit For
                End Try
            Next
        Catch ex As Exception
            [Partial] = Valor
        End Try
        Return [Partial]
    End Function

    ''' <summary>
    ''' Converts a mask into the descriptor used by FormatPerson. Each run of digits, or each run of
    ''' letters, becomes its length. Any other character is copied as a literal. Example:
    ''' "999.999-99" gives "3,.,3,-,2,0E". A mask starting with a digit gets zero left-fill ("0E");
    ''' otherwise it gets space right-fill (" D").
    ''' </summary>
    Public Function ParseFormat(ByVal SFormato As String) As String
        'CONVERTE O FORMATO ORIGINAL EM FORMATO para substituir

        Dim sCtrFormat As String = ""
        If IsNumeric(SFormato.Substring(0, 1)) Then sCtrFormat = "0E" Else sCtrFormat = " D"
        Dim Lenght As Integer = 0
        Dim SizeBloc As Integer = 0
        Dim FormatStr As String = ""
        Dim l As Integer = SFormato.Length
        For x As Integer = 0 To l - 1
            Dim Fm As String = SFormato.Substring(x, 1)
            Dim FmN As String = "QWERTYUIOPASDFGHJKLZXCVBNM"
            SizeBloc = 0 : Lenght = 0
            If IsNumeric(Fm) Then
                For Lenght = x + 1 To l
                    SizeBloc += 1
                    If Lenght < l Then
                        If IsNumeric(SFormato.Substring(Lenght, 1)) = False Then Exit For
                    Else
                        ' At the end of the mask the run is already counted. Setting Lenght past l
                        ' makes x equal l, which ends the outer loop.
                        Lenght = l + 1
                        Exit For
                    End If
                Next
                FormatStr &= SizeBloc & ","
                ' Changing the loop variable skips the rest of the run, so Next resumes at the
                ' first character after it.
                x = Lenght - 1
            ElseIf FmN.IndexOf(Fm.ToUpper) > -1 Then
                For Lenght = x + 1 To l
                    SizeBloc += 1
                    If Lenght < l Then
                        If FmN.IndexOf(SFormato.Substring(Lenght, 1).ToUpper) = -1 Then Exit For
                    Else
                        Lenght = l + 1
                        Exit For
                    End If
                Next
                FormatStr &= SizeBloc & ","
                x = Lenght - 1
            Else
                FormatStr &= Fm & ","
            End If
        Next

        Return FormatStr & sCtrFormat
    End Function

    ''' <summary>
    ''' Clears the controls whose TabIndex lies between cti and ctf inclusive. A ctf of -1 with a
    ''' non-negative cti means the range runs up to 1000. Containers in range are searched
    ''' recursively with the same bounds, and their children must also be in range. Except is a
    ''' comma-separated list of control names, compared without case, that are skipped.
    ''' </summary>
    Public Sub MoveValueToControls(ByVal Frm As Control, ByVal cti As Integer, ByVal ctf As Integer, ByVal New_Value As String,
                                                                         Optional ByVal Except As String = "")

        Dim ptrCti As Integer = cti
        Dim ptrctf As Integer = ctf
        If ptrCti > -1 And ptrctf = -1 Then ptrctf = 1000
        Except = "," & LCase(Except) & ","
        For Each c As Object In Frm.Controls
            If c.TabIndex >= ptrCti And c.TabIndex <= ptrctf Then
                If c.HasChildren Then
                    MoveValueToControls(c, cti, ptrctf, New_Value, Except)
                Else
                    Select Case InStr(Except, "," & LCase(c.name) & ",")
                        Case 0
                        Case Else
                            Continue For
                    End Select
                    Select Case True
                        Case TypeOf (c) Is TextBox
                            c.Text = ""
                            c.tag = ""
                        Case TypeOf (c) Is CheckBox : c.checked = 0
                        ' Selecting index 0 requires the list to contain at least one item.
                        Case TypeOf (c) Is ComboBox, TypeOf (c) Is ListBox : c.SelectedIndex = 0
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Names are looked up only among the direct children of the collection. The key indexer
    ''' returns Nothing for unknown names, so no TypeOf test matches them and they are skipped.
    ''' </summary>
    Public Sub ClearCtrlsArray(ByVal Frm As Control.ControlCollection, ByVal vControls() As String)
        Dim l As Integer = vControls.Count - 1
        For x As Integer = 0 To l
            Select Case True
                Case TypeOf Frm(vControls(x)) Is TextBox
                    CType(Frm(vControls(x)), TextBox).Text = "" : CType(Frm(vControls(x)), TextBox).Tag = ""
                Case TypeOf Frm(vControls(x)) Is Label : CType(Frm(vControls(x)), Label).Text = ""
                Case TypeOf Frm(vControls(x)) Is CheckBox : CType(Frm(vControls(x)), CheckBox).Checked = False
                Case TypeOf Frm(vControls(x)) Is ListBox : CType(Frm(vControls(x)), ListBox).SelectedIndex = 0
                Case TypeOf Frm(vControls(x)) Is ComboBox : CType(Frm(vControls(x)), ComboBox).SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Unknown names are skipped. Only direct children of the form are found.
    ''' </summary>
    Public Sub EnableCtrlsArray(ByVal Frm As Form, ByVal vControls() As String, ByVal TF As Boolean)

        Dim l As Integer = vControls.Count - 1
        For x As Integer = 0 To l
            If Frm.Controls(vControls(x)) Is Nothing = False Then
                Frm.Controls(vControls(x)).Enabled = TF
            End If
        Next
    End Sub

    Public Sub VisibleCtrlsArray(ByVal Frm As Form, ByVal vControls() As String, ByVal TF As Boolean)
        Dim l As Integer = vControls.Count - 1
        For x As Integer = 0 To l
            If Frm.Controls(vControls(x)) Is Nothing = False Then
                Frm.Controls(vControls(x)).Visible = TF
                ' Bringing a control to the front keeps it from staying hidden behind overlapping
                ' controls when it is shown.
                If TF = True Then Frm.Controls(vControls(x)).BringToFront()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The integer arguments become Enabled values: 0 gives False and any other value gives True.
    ''' Because nIntegridade defaults to 0, the Anexo button is disabled unless a value is passed.
    ''' The buttons are found by name under the Menu and Tools containers of AGEMDI.
    ''' </summary>
    Public Sub MenuBotoes(ByVal Gravar As Integer, ByVal Imprimir As Integer, ByVal Limpar As Integer, ByVal Excluir As Integer, ByVal EMail As Integer, Optional nIntegridade As Integer = 0)
        With AGEMDI.Controls("Menu").Controls("Tools")
            .Controls("Inclui").Enabled = Gravar
            .Controls("Limpar").Enabled = Limpar
            .Controls("Exclui").Enabled = Excluir
            .Controls("Anexo").Enabled = nIntegridade
        End With
    End Sub
    ''' <summary>
    ''' Off and On carry the values 0 and 1, which become False and True when assigned to an Enabled
    ''' property.
    ''' </summary>
    Public Enum MNOnOff
        Off = 0
        [On] = 1
    End Enum

End Module
