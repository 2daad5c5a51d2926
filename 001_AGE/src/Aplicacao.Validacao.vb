Imports System
Imports System.Xml
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports AGEClass

Partial Module Aplicacao

  ''' <summary>
  ''' Alignment codes work the same for both control types: "0" or "" means left, "1" means right
  ''' and "2" means center. Any other code keeps the left default. The GetType Is checks match only
  ''' the exact TextBox and CheckBox types, so subclasses and all other controls are left untouched.
  ''' </summary>
  Private Sub CtrlTextAlign(ByVal Ctrl As Control, ByVal Arg As String)
    If Ctrl.GetType Is GetType(TextBox) Then
      Dim sAlign As HorizontalAlignment = HorizontalAlignment.Left
      Select Case Arg
        Case "0", ""
          sAlign = HorizontalAlignment.Left
        Case "1"
          sAlign = HorizontalAlignment.Right
        Case "2"
          sAlign = HorizontalAlignment.Center
      End Select
      CType(Ctrl, TextBox).TextAlign = sAlign
      Return
    End If
    If Ctrl.GetType Is GetType(CheckBox) Then
      Dim sAlign As ContentAlignment = ContentAlignment.MiddleLeft
      Select Case Arg
        Case "0", ""
          sAlign = ContentAlignment.MiddleLeft
        Case "1"
          sAlign = ContentAlignment.MiddleRight
        Case "2"
          sAlign = ContentAlignment.MiddleCenter
      End Select
      ' On a CheckBox this moves the box itself, not the caption text.
      CType(Ctrl, CheckBox).CheckAlign = sAlign
      Return
    End If
  End Sub

  ''' <summary>
  ''' The attribute text is "R,G,B", e.g. "255,0,0" gives red. Each part converts implicitly to
  ''' Integer for FromArgb, so it must be numeric. Fewer than three parts throws. A missing or empty
  ''' attribute falls back to Colorx.
  ''' </summary>
  Private Sub CtrlBackColor(ByVal Ctrl As Control, ByVal ATColor As XmlAttribute, ByVal Colorx As System.Drawing.Color)
    If ATColor IsNot Nothing AndAlso ATColor.InnerText <> "" Then
      Dim ColorSplit() As String = ATColor.InnerText.Split(",")
      Ctrl.BackColor = System.Drawing.Color.FromArgb(ColorSplit(0), ColorSplit(1), ColorSplit(2))
    Else
      Ctrl.BackColor = Colorx
    End If
  End Sub

  ''' <summary>
  ''' Same rule as CtrlBackColor, applied to ForeColor.
  ''' </summary>
  Private Sub CtrlForeColor(ByVal Ctrl As Control, ByVal ATColor As XmlAttribute, ByVal Colorx As System.Drawing.Color)
    If ATColor IsNot Nothing AndAlso ATColor.InnerText <> "" Then
      Dim ColorSplit() As String = ATColor.InnerText.Split(",")
      Ctrl.ForeColor = System.Drawing.Color.FromArgb(ColorSplit(0), ColorSplit(1), ColorSplit(2))
    Else
      Ctrl.ForeColor = Colorx
    End If
  End Sub

  ''' <summary>
  ''' whr is a comma list of control names. Each ":Name:" placeholder in sql is replaced by that
  ''' control's value, rendered as SQL text according to the control type. Names that are not direct
  ''' children of Frm are skipped, and an empty whr returns sql unchanged.
  ''' </summary>
  Public Function MeWhereReplace(ByVal Frm As Form, ByVal sql As String, ByVal whr As String) As String
    If whr = "" Then Return sql
    Dim Wr() As String = Nothing
    Dim Ctrl As Control
    Dim CtrlL As Label
    Dim Value As String = ""
    Dim sDefl As String = ""
    Wr = Split(whr, ",", -1, CompareMethod.Text)
    ' Removing the space before "=" makes placeholders read "=:Name:", which the Is Null rewrite
    ' at 659 depends on. A text such as "x =Is Null" first becomes "x=Is Null", and the next line
    ' turns it back into "x Is Null".
    sql = sql.Replace(" =", "=")
    sql = sql.Replace("=Is Null", " Is Null")
    For w As Integer = 0 To Wr.Length - 1
      If Frm.Controls(Wr(w)) IsNot Nothing Then
        Ctrl = Frm.Controls(Wr(w))
        Value = Ctrl.Text
        Select Case True
          Case TypeOf Ctrl Is TextBox
            ' The TextBox AccessibleName holds the characters to strip, each removed on its own by
            ' ClearString, before spaces are trimmed.
            Value = ClearString(Value, CType(Ctrl, TextBox).AccessibleName)
            Value = Value.TrimStart(" ").TrimEnd(" ")
            ' AutoCompleteCustomSource serves as a store. The entries at clsCSource.DefaltValue
            ' and clsCSource.DataType hold the field's default and its data type.
            sDefl = CType(Ctrl, TextBox).AutoCompleteCustomSource(clsCSource.DefaltValue).ToString
            Select Case CType(Ctrl, TextBox).AutoCompleteCustomSource(clsCSource.DataType).ToLower
              Case "integer", "double", "long", "decimal", "number"
                If sDefl.ToLower = "null" Then sDefl = "Is Null"
                Select Case True
                  Case Value <> ""
                    ' The number is parsed in the user culture and written in the database
                    ' culture, so the decimal separator is rewritten to suit the SQL. Text that
                    ' does not parse throws.
                    Value = Convert.ToString(Decimal.Parse(Value, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                  Case sDefl = "Is Null"
                    Value = sDefl
                  Case sDefl <> ""
                    Value = Convert.ToString(Decimal.Parse(sDefl, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                  Case Else
                    ' A numeric field with no text and no default becomes 0.
                    Value = "0"
                End Select
              Case "date"
                Select Case True
                  Case Value <> ""
                    ' The text must have at least 8 characters with no separators. Its first two,
                    ' next two and last four characters are reordered into the same yyyyMMdd shape
                    ' that the "now" branch produces, then quoted.
                    Value = "'" & Value.Substring(4, 4) & Value.Substring(2, 2) & Value.Substring(0, 2) & "'"
                  ' This comparison is case sensitive, unlike the ToLower checks in the numeric
                  ' branch.
                  Case sDefl = "now"
                    Value = Now.ToString("yyyyMMdd")
                    Value = "'" & Value & "'"
                  Case Else
                    Value = "Is Null"
                End Select
              ' For "char" the value is escaped but not quoted, so the sql text must supply the
              ' quotes around the placeholder. An empty value takes the default exactly as stored.
              Case "char"
                If Value = "" Then
                  Value = sDefl
                Else
                  Value = Replace(Value, "'", "''", 1, -1, CompareMethod.Text)
                End If
              Case Else
                Select Case True
                  Case Value <> ""
                    Value = "'" & Replace(Value, "'", "''", 1, -1, CompareMethod.Text) & "'"
                  Case sDefl.ToLower = "null"
                    Value = "Is Null"
                  Case sDefl.ToLower = "empty"
                    Value = "''"
                  Case sDefl <> ""
                    Value = "'" & Replace(sDefl, "'", "''", 1, -1, CompareMethod.Text) & "'"
                  Case Else
                    Value = "''"
                End Select
            End Select
            ' Replacing "=:Name:" first makes "col=:Name:" read "col Is Null". A placeholder
            ' without a preceding "=" still receives "Is Null" from the next line.
            If Value = "Is Null" Then sql = Replace(sql, "=:" & Ctrl.Name & ":", " Is Null", 1, -1, CompareMethod.Text)
            sql = Replace(sql, ":" & Ctrl.Name & ":", Value, 1, -1, CompareMethod.Text)
          Case TypeOf Ctrl Is CheckBox
            ' CInt(True) is -1, so Math.Abs writes 1 for checked and 0 for unchecked.
            sql = Replace(sql, ":" & Ctrl.Name & ":", Math.Abs(CInt(CType(Ctrl, CheckBox).Checked)), 1, -1, CompareMethod.Text)
          Case TypeOf Ctrl Is Label
            CtrlL = CType(Ctrl, Label)
            Value = CtrlL.Text
            Value = Value.TrimStart(" ").TrimEnd(" ")
            ' A Label's Tag names its type. Numeric tags get the culture conversion unquoted, and
            ' any other tag gets AccessibleName stripping and quoting. A Label without a Tag is
            ' quoted with no stripping.
            If CtrlL.Tag IsNot Nothing Then
              Select Case CtrlL.Tag.ToString.ToLower
                Case "integer", "double", "long", "decimal", "number"
                  Select Case True
                    Case Value <> ""
                      Value = Convert.ToString(Decimal.Parse(Value, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                    Case Else
                      Value = "0"
                  End Select
                  sql = Replace(sql, ":" & Ctrl.Name & ":", Value, 1, -1, CompareMethod.Text)
                Case Else
                  Value = ClearString(Value, CType(Ctrl, Label).AccessibleName)
                  sql = Replace(sql, ":" & Ctrl.Name & ":", "'" & Replace(Value, "'", "''") & "'", 1, -1, CompareMethod.Text)
              End Select
            Else
              sql = Replace(sql, ":" & Ctrl.Name & ":", "'" & Replace(Value, "'", "''") & "'", 1, -1, CompareMethod.Text)
            End If
          Case TypeOf Ctrl Is ListBox
            ' When ValueMember is set, SelectedValue is treated as a number: commas become periods
            ' and the value goes in unquoted. Without ValueMember it is quoted text.
            If CType(Ctrl, ListBox).ValueMember.ToString <> "" Then
              Value = Replace(Replace(CType(Ctrl, ListBox).SelectedValue, ",", ".", 1, -1, CompareMethod.Text), "'", "''", 1, -1, CompareMethod.Text)
            Else
              Value = "'" & Replace(CType(Ctrl, ListBox).SelectedValue, "'", "''", 1, -1, CompareMethod.Text) & "'"
            End If
            sql = Replace(sql, ":" & Ctrl.Name & ":", Value, 1, -1, CompareMethod.Text)
          Case TypeOf Ctrl Is ComboBox
            If CType(Ctrl, ComboBox).ValueMember.ToString <> "" Then
              Value = Replace(Replace(CType(Ctrl, ComboBox).SelectedValue, ",", ".", 1, -1, CompareMethod.Text), "'", "''", 1, -1, CompareMethod.Text)
            Else
              Value = "'" & Replace(CType(Ctrl, ComboBox).SelectedValue, "'", "''", 1, -1, CompareMethod.Text) & "'"
            End If
            sql = Replace(sql, ":" & Ctrl.Name & ":", Value, 1, -1, CompareMethod.Text)
        End Select
      End If
    Next
    ' Assigning to the function name sets the return value.
    MeWhereReplace = sql
    Value = ""
  End Function

  ''' <summary>
  ''' Each node first gets its control filled: an empty control takes its default, and a numeric
  ''' value below minvalue is raised to it. For required nodes, the loop stops at the first empty
  ''' TextBox, optionally shows a message, and returns that control's Handle. If no required field
  ''' is empty, the result stays IntPtr.Zero.
  ''' </summary>
  Public Function XmlNullValue(ByVal frm As Form, ByVal elemList As System.Xml.XmlNodeList, ByVal ini As Integer, ByVal Fim As Integer, Optional ByVal msg As Boolean = True) As System.IntPtr
    Dim sDt As String = ""
    For Each xnode As System.Xml.XmlNode In elemList
      sDt = xnode.Attributes("datafield").Value.ToString
      ' And evaluates both sides, so every datafield must name a direct child control. For "date"
      ' the default text is ignored and today's short date is used.
      If Not String.IsNullOrEmpty(xnode.Attributes("defaultvalue").Value) And frm.Controls(sDt).Text = "" Then
        Select Case xnode.Attributes("vbtype").InnerText.ToLower
          Case "integer", "double", "decimal"
            frm.Controls(sDt).Text = xnode.Attributes("defaultvalue").Value.ToString
          Case "date"
            frm.Controls(sDt).Text = Now.ToShortDateString
          Case Else
            frm.Controls(sDt).Text = xnode.Attributes("defaultvalue").Value.ToString
        End Select

      ElseIf xnode.Attributes.GetNamedItem("minvalue") IsNot Nothing Then
        ' The minimum is checked only when no default was just applied. CDec throws on text that
        ' is not numeric.
        If Not String.IsNullOrEmpty(xnode.Attributes("minvalue").Value) And frm.Controls(sDt).Text <> "" Then
          Select Case xnode.Attributes("vbtype").InnerText.ToLower
            Case "integer", "double", "decimal"
              If CDec(frm.Controls(sDt).Text) < CDec(xnode.Attributes("minvalue").Value) Then
                frm.Controls(sDt).Text = xnode.Attributes("minvalue").Value.ToString
              End If
            Case Else
          End Select
        End If
      End If
      ' Val("0") and Val("") are both 0, so a missing or zero nullvalue marks the field as
      ' required.
      If Val(xnode.Attributes("nullvalue").Value.ToString) = 0 Then
        Select Case True
          Case TypeOf frm.Controls(sDt) Is TextBox
            If frm.Controls(sDt).Text = "" Then
              If msg Then
                If xnode.Attributes("caption").Value.ToString <> "" Then
                  MessageBox.Show("Necessário informar.: " & xnode.Attributes("caption").Value.ToString, "Validação de Dados")
                Else
                  MessageBox.Show("Necessário informar.: " & xnode.Attributes("datafield").Value.ToString, "Validação de Dados")
                End If
              End If
              XmlNullValue = frm.Controls(sDt).Handle
              Exit For
            ElseIf frm.Controls(sDt).Text = "''" Then
              frm.Controls(sDt).Text = ""
            End If
        End Select
      End If
    Next
  End Function

  ''' <summary>
  ''' This follows the same default, minimum and required flow over a List of nodes. It returns the
  ''' name of the control that should take focus, or "" when every required TextBox has text. The
  ''' message is always shown.
  ''' </summary>
  Public Function VDUPDateForm(ByVal Frm As Form, ByVal Nodes As List(Of System.Xml.XmlNode)) As String
    Dim fcus As String = ""
    Dim Sc As String = ""
    Dim sDef As String = ""
    For Each Node As XmlNode In Nodes
      Sc = Node.Attributes("datafield").InnerText
      ' Only trailing single quotes are removed, so "'abc'" becomes "'abc".
      sDef = Node.Attributes("defaultvalue").InnerText.TrimEnd("'")
      Select Case True
        Case TypeOf Frm.Controls(Sc) Is TextBox
          ' Only TextBoxes receive defaults and minimums. Other control types fall to the empty
          ' Case Else.
          If Not String.IsNullOrEmpty(sDef) And Frm.Controls(Sc).Text = "" Then
            Select Case sDef.ToLower
              Case "null", "empty"
                Frm.Controls(Sc).Text = ""
              Case "now"
                Frm.Controls(Sc).Text = Now.ToShortDateString
              Case Else
                Frm.Controls(Sc).Text = sDef
            End Select
          ElseIf Node.Attributes.GetNamedItem("minvalue") IsNot Nothing Then
            If Not String.IsNullOrEmpty(Node.Attributes("minvalue").Value) And Frm.Controls(Sc).Text <> "" Then
              Select Case Node.Attributes("vbtype").InnerText.ToLower
                Case "integer", "double", "decimal"
                  If CDec(Frm.Controls(Sc).Text) < CDec(Node.Attributes("minvalue").Value) Then
                    Frm.Controls(Sc).Text = Node.Attributes("minvalue").Value.ToString
                  End If
                Case Else
              End Select
            End If
          End If
        Case Else
      End Select
      If Val(Node.Attributes("nullvalue").InnerText) = 0 Then
        Select Case True
          Case TypeOf Frm.Controls(Sc) Is TextBox
            If Frm.Controls(Sc).Text = "" Then
              If Node.Attributes("caption").Value.ToString <> "" Then
                MessageBox.Show("Necessário informar.: " & Node.Attributes("caption").Value.ToString, "Validação de Dados")
              Else
                MessageBox.Show("Necessário informar.: " & Node.Attributes("datafield").Value.ToString, "Validação de Dados")
              End If
              ' focusfound names a control to focus instead when the required one is disabled or
              ' hidden, since neither can take focus. An empty focusfound falls back to the field
              ' itself.
              Dim fc As String = Node.Attributes("focusfound").InnerText
              If Not Frm.Controls(Sc).Enabled Or Not Frm.Controls(Sc).Visible Then
                fcus = IIf(fc = "", Sc, fc)
              Else
                fcus = Sc
              End If
              Exit For
            Else
              ' Trailing single quotes are stripped from values that are present.
              Frm.Controls(Sc).Text = Frm.Controls(Sc).Text.TrimEnd("'")
            End If
        End Select
      End If
    Next
    Return fcus
  End Function

  ''' <summary>
  ''' NodeList is narrowed to nodes named sTag whose parent element is named sTable. The default,
  ''' minimum and required flow then runs as in XmlNullValue, with extra cleanup when neither a
  ''' default nor a minvalue applies.
  ''' </summary>
  Public Function XmlTableNullValue(ByVal frm As Form, ByVal NodeList As System.Xml.XmlNodeList, ByVal sTable As String, ByVal sTag As String, Optional ByVal msg As Boolean = True) As System.IntPtr
    Dim sDt As String = ""
    ' query LINQ  
    Dim lst As List(Of XmlNode) = (From d In NodeList.Cast(Of XmlNode)()
                                   Where d.ParentNode.Name = sTable And d.Name = sTag
                                   Select d).ToList
    For Each xnode As System.Xml.XmlNode In lst
      sDt = xnode.Attributes("datafield").Value.ToString
      If Not String.IsNullOrEmpty(xnode.Attributes("defaultvalue").Value) And frm.Controls(sDt).Text = "" Then
        Select Case xnode.Attributes("vbtype").InnerText.ToLower
          Case "integer", "double", "decimal", "number"
            frm.Controls(sDt).Text = xnode.Attributes("defaultvalue").Value.ToString
          Case "date"
            frm.Controls(sDt).Text = Now.ToShortDateString
          Case Else
            frm.Controls(sDt).Text = xnode.Attributes("defaultvalue").Value.ToString
        End Select

      ElseIf xnode.Attributes.GetNamedItem("minvalue") IsNot Nothing Then
        If Not String.IsNullOrEmpty(xnode.Attributes("minvalue").Value) And frm.Controls(sDt).Text <> "" Then
          Select Case xnode.Attributes("vbtype").InnerText.ToLower
            Case "integer", "double", "decimal"
              If CDec(frm.Controls(sDt).Text) < CDec(xnode.Attributes("minvalue").Value) Then
                frm.Controls(sDt).Text = xnode.Attributes("minvalue").Value.ToString
              End If
            Case Else
          End Select
        End If
      Else
        If frm.Controls(sDt).Text <> "" Then
          Select Case xnode.Attributes("vbtype").InnerText.ToLower
            Case "integer", "double", "decimal"
              ' Text that is only "," is cleared, so the required check below treats it as empty.
              If frm.Controls(sDt).Text = "," Then
                frm.Controls(sDt).Text = ""
              End If
            Case "date"
              ' FormataDados blanks a date it cannot parse, so IsDate fails and the control is
              ' cleared. This call can also set Mula.Sucesso to False.
              Dim sV As String = FormataDados(ClearString(frm.Controls(sDt).Text, xnode.Attributes("unformat").InnerText), xnode.Attributes("formato").InnerText, xnode.Attributes("vbtype").InnerText, 0)
              If Not IsDate(sV) Then frm.Controls(sDt).Text = ""
            Case Else
          End Select
        End If
      End If
      If Val(xnode.Attributes("nullvalue").Value.ToString) = 0 Then
        Select Case True
          Case TypeOf frm.Controls(sDt) Is TextBox
            If frm.Controls(sDt).Text = "" Then
              If msg Then
                If xnode.Attributes("caption").Value.ToString <> "" Then
                  MessageBox.Show("Necessário informar.: " & xnode.Attributes("caption").Value.ToString, "Validação de Dados")
                Else
                  MessageBox.Show("Necessário informar.: " & xnode.Attributes("datafield").Value.ToString, "Validação de Dados")
                End If
              End If
              ' For a hidden required field, the handle comes from the next control in tab order
              ' when that control's TabIndex is lower than the focusfound control's. Otherwise it
              ' comes from the focusfound control, which must exist on the form.
              If Not frm.Controls(sDt).Visible And xnode.Attributes("focusfound").InnerText <> "" Then
                Dim dt As Control
                dt = frm.GetNextControl(frm.Controls(sDt), True)
                sDt = xnode.Attributes("focusfound").InnerText
                If dt IsNot Nothing AndAlso dt.TabIndex < frm.Controls(sDt).TabIndex Then
                  sDt = dt.Name
                End If
              ElseIf xnode.Attributes("focusfound").InnerText <> "" Then
                sDt = xnode.Attributes("focusfound").InnerText
              End If
              XmlTableNullValue = frm.Controls(sDt).Handle
              Exit For
            ElseIf frm.Controls(sDt).Text = "''" Then
              frm.Controls(sDt).Text = ""
            End If
        End Select
      End If
    Next
    lst.Clear()
    lst = Nothing
  End Function

  ''' <summary>
  ''' With "%", Aliquota is a percent of Preco, scaled by Qtdex; any Tipo other than "%" or "$"
  ''' gives the same result. With "$", Aliquota is an amount per unit times Qtde and Qtdex. Example:
  ''' Preco 200 and Aliquota 10 with "%" give 20. Qtde 3 and Aliquota 2.5 with "$" give 7.5. Results
  ''' are rounded to SDec.Total places.
  ''' </summary>
  Public Function IPIValor(ByVal Preco As Double, ByVal Aliquota As Double, ByVal Tipo As String, ByVal Qtde As Double, Optional ByVal Qtdex As Double = 1) As Double
    Select Case Tipo
      Case "%"
        IPIValor = Math.Round(Preco * Aliquota / 100 * Qtdex, AGEDeclares.SDec.Total)
      Case "$"
        IPIValor = Math.Round(((Qtde * Aliquota) * Qtdex), AGEDeclares.SDec.Total)
      Case Else
        IPIValor = Math.Round(Preco * Aliquota / 100 * Qtdex, AGEDeclares.SDec.Total)
    End Select
  End Function

End Module
