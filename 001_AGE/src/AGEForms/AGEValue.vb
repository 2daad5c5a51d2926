Namespace AGEForms
''' <summary>
''' Turns raw control text into SQL literal fragments and substitutes them into SQL templates, with
''' the data type, default value and format driven by XML stored in each control's Tag.
''' </summary>
Public Class AGEValue

    ''' <summary>
    ''' Picks a branch by the lower-cased sType; each inner Select Case True takes the first true
    ''' case, so a non-empty value always wins over sDef. "Null" comes back unquoted, and numbers
    ''' are never wrapped in Entre.
    ''' </summary>
    Public Function SelectValue(ByVal sType As String, ByVal sValue As String, ByVal sDef As String, ByVal ufmt As String, Optional ByVal Entre As String = "'") As String
        Select Case sType.ToLower
            Case "decimal", "number", "double", "long"
                sValue = Aplicacao.ClearString(sValue, ufmt)
                Select Case True
                    ' The check is case-sensitive, so only an upper-case "E" takes the exponent
                    ' path; a lower-case "e" falls to the plain parse below.
                    Case sValue.Contains("E")
                        ' This first parse uses the current thread culture with only decimal point
                        ' and exponent allowed; the Decimal is then turned back into text and
                        ' parsed again with CultureUser before being written with CultureBD.
                        Dim dBDvalue As Decimal = Decimal.Parse(sValue, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowExponent)
                        sValue = Convert.ToString(Decimal.Parse(dBDvalue, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case sValue <> ""
                        sValue = Convert.ToString(Decimal.Parse(sValue, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    Case sDef <> ""
                        sValue = Convert.ToString(Decimal.Parse(sDef, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case Else
                        sValue = "0"
                End Select

            Case "integer", "int"
                sValue = Aplicacao.ClearString(sValue, ufmt)
                Select Case True
                    Case sValue <> ""
                        sValue = Convert.ToString(Decimal.Parse(sValue, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    Case sDef <> ""
                        sValue = Convert.ToString(Decimal.Parse(sDef, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case Else
                        sValue = "0"
                End Select

            Case "float"
                sValue = Aplicacao.ClearString(sValue, ufmt)
                Select Case True
                    Case sValue <> ""
                        ' Float allows a sign, spaces, a decimal point and an exponent, and
                        ' AllowThousands adds group separators, all read by CultureUser.
                        Dim dBDvalue As Decimal = Decimal.Parse(sValue, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, AGEDeclares.CultureUser)
                        sValue = Convert.ToString(dBDvalue, AGEDeclares.CultureBD)
                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    Case sDef <> ""
                        sValue = Convert.ToString(Decimal.Parse(sDef, Globalization.NumberStyles.Float, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case Else
                        sValue = "0"
                End Select

            Case "date"
                Select Case True
                    ' A non-empty value without the ufmt character is read as compact ddMMyyyy,
                    ' e.g. "25122023" becomes '20231225'. If ufmt is empty, Contains returns True,
                    ' so the value goes to CDate instead. This branch never calls ClearString.
                    Case sValue <> "" And Not sValue.Contains(ufmt)
                        sValue = Entre + Date.ParseExact(sValue, "ddMMyyyy", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString + Entre
                    Case sValue <> ""
                        sValue = Entre + CDate(sValue).ToString("yyyyMMdd") + Entre
                    ' Only a default of "now" yields a date when the text is empty; any other sDef
                    ' gives Null.
                    Case sDef.ToLower = "now"
                        sValue = Entre + Now.ToString("yyyyMMdd") + Entre
                    Case Else
                        sValue = "Null"
                End Select

            Case "datetime", "system.datetime"
                sValue = Aplicacao.ClearString(sValue, ufmt)
                ' Splitting on a single space expects "ddMMyyyy HHmmss"; two fields keep the given
                ' time, and any other count keeps only the date with the current clock time.
                Dim aFields As String() = sValue.Split(" ")
                Try
                    Select Case aFields.Length
                        Case 2
                            aFields(0) = Date.ParseExact(aFields(0), "ddMMyyyy", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString
                            ' Left-pads the time to six digits, so "93015" becomes "093015" and
                            ' then "09:30:15". With "25122023 93015" the result is '20231225
                            ' 09:30:15'. A time longer than six characters makes the pad count
                            ' negative and throws.
                            aFields(1) = New String("0", 6 - aFields(1).Length) + aFields(1)
                            aFields(1) = String.Format("{0}:{1}:{2}", aFields(1).Substring(0, 2), aFields(1).Substring(2, 2), aFields(1).Substring(4, 2))
                            sValue = Entre + aFields(0) + " " + aFields(1).Replace("'", "''") + Entre
                        Case Else
                            aFields(0) = Date.ParseExact(aFields(0), "ddMMyyyy", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString
                            sValue = Entre + aFields(0) + " " + Now.ToString("HH:mm:ss") + Entre
                    End Select
                Catch ex As Exception
                    ' Any parse or padding failure in either branch gives an unquoted Null rather
                    ' than an error.
                    sValue = "Null"
                End Try

            ' Checkbox values come back as passed in.
            Case "checkbox" 'Não gravar
            ' Char values are neither quoted with Entre nor cleaned, and an empty value returns
            ' sDef exactly as given.
            Case "char"
                If sValue = "" Then
                    sValue = sDef
                Else
                    sValue = sValue.Replace("'", "''")
                End If
            Case Else
                sValue = sValue.TrimStart(" ").TrimEnd(" ")
                sValue = Aplicacao.ClearString(sValue, ufmt)
                Select Case True
                    Case sValue <> ""
                        sValue = Entre + sValue.Replace("'", "''") + Entre
                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    ' "empty" always gives two single quotes, whatever Entre is.
                    Case sDef.ToLower = "empty"
                        sValue = "''"
                    Case sDef <> ""
                        sValue = Entre + sDef.Replace("'", "''") + Entre
                    Case Else
                        sValue = Entre + Entre
                End Select
        End Select
        Return sValue
    End Function

    ''' <summary>
    ''' StrControls is a comma-separated list of control keys, and each :key: placeholder in
    ''' StrOriginal is replaced case-insensitively. Any exception for one control is swallowed, so
    ''' its placeholder stays in the result.
    ''' </summary>
    Public Function ReplaceCtrlString(Frm As Control.ControlCollection, StrOriginal As String, StrControls As String, EhWhere As Integer, Optional Entre As String = ":") As String

        Dim astrCtrl As String() = StrControls.Split(",")
        Dim intCtrl = astrCtrl.Length - 1

        For i As Integer = 0 To intCtrl
            Dim ElementoName As String = String.Concat(Entre, astrCtrl(i), Entre)
            Dim Retorno As String = ""
            Try
                Select Case True
                    Case TypeOf Frm.Item(astrCtrl(i)) Is TextBox
                        Dim Ctrl As TextBox = Frm.Item(astrCtrl(i))
                        ' The Tag must hold XML with defaultvalue, datatype and unformat
                        ' attributes. A Tag that is not valid XML throws, and the placeholder is
                        ' left unchanged.
                        Dim XElement As XElement = XElement.Parse(Ctrl.Tag.ToString)
                        Dim sDef As String = XElement.@defaultvalue
                        Dim sDataType As String = XElement.@datatype
                        Dim sUnformat As String = XElement.@unformat
                        Retorno = SelectValue(sDataType, Ctrl.Text, sDef, sUnformat)
                        ' The lambda form inserts Retorno literally, so a "$" in user text is not
                        ' read as a regex substitution.
                        StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, ElementoName, Function(m) Retorno, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case TypeOf Frm.Item(astrCtrl(i)) Is Label
                        Dim Ctrl As Label = Frm.Item(astrCtrl(i))
                        Dim XElement As XElement = XElement.Parse(Ctrl.Tag.ToString)
                        Dim sDef As String = XElement.@defaultvalue
                        Dim sDataType As String = XElement.@datatype
                        Dim sUnformat As String = XElement.@unformat
                        Retorno = SelectValue(sDataType, Ctrl.Text, sDef, sUnformat)
                        StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, ElementoName, Function(m) Retorno, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case TypeOf Frm.Item(astrCtrl(i)) Is CheckBox
                        Dim Ctrl As CheckBox = Frm.Item(astrCtrl(i))
                        ' CInt(True) is -1 in VB, so Abs turns a checked box into 1 and an
                        ' unchecked one into 0.
                        Retorno = Math.Abs(CInt(Ctrl.Checked))
                        StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, ElementoName, Retorno, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' This case is only reached when the key does not resolve to a TextBox, Label
                    ' or CheckBox, and it only matches with the default ":" delimiter and the
                    ' exact casing "Form".
                    Case ElementoName = ":Form:"
                        StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, ElementoName, String.Concat("'", Frm.Owner.Name, "'"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                End Select
            Catch ex As Exception
            End Try
        Next

        ' In a WHERE clause "=Null" never matches rows, so it becomes " Is Null". Only the exact
        ' "=Null" with no space before Null is rewritten.
        If EhWhere = 1 Then
            StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, "=Null", " Is Null", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If
        Return StrOriginal
    End Function

End Class
End Namespace
