Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Xml
Imports AGE.Comercial

Namespace AGEForms
Public Class FormControls
    ''' <summary>
    ''' Used by TextGetCodigo to copy a found row into the form's controls (DRCtrls) and to clear
    ''' the controls after the code field when no row is found (DCClearCtrls).
    ''' </summary>
    Private clsForm As New AGEForm
    ''' <summary>
    ''' Supplies stored query text through GetFormQuery. The result is a string array: item 0 is the
    ''' command, and item 1 is split on commas into parameter names. An empty item 0 means there is
    ''' no query, and the caller returns.
    ''' </summary>
    Private clsTable As New AGETables.GetTables
    ''' <summary>
    ''' Its CellEnter, CellLeave, EditControl, CellValidating and CellPainting handlers are attached
    ''' to grids built by InitXmlCtrls. The grid's notifybw mode decides which ones it gets.
    ''' </summary>
    Private clsDGV As New AGEGrid.DGV
    ''' <summary>
    ''' Fills the placeholders marked with ':' in query text from the values of the form's controls,
    ''' through ReplaceCtrlString.
    ''' </summary>
    Private clsValue As New AGEValue

    ''' <summary>
    ''' Removes every occurrence of each character of varsignal from var, one character at a time.
    ''' For example, var '1.234.567' with varsignal '.' gives '1234567', and varsignal ',.' removes
    ''' both separators. When varsignal has no characters the loop does not run and var comes back
    ''' unchanged.
    ''' </summary>
    Private Function ClearValue(var As String, varsignal As String) As String

        Dim x As Integer = Len(varsignal)
        ClearValue = var
        For i As Integer = 1 To x
            ClearValue = ClearValue.Replace(Mid(varsignal, i, 1), "")
        Next

    End Function

    ''' <summary>
    ''' Sets one attribute of each control's XML tag to nValue and writes the tag back as text.
    ''' Every control must carry a parseable XML tag that already holds the attribute STag, because
    ''' Attribute(STag) is read, not created; an absent attribute makes the assignment throw.
    ''' </summary>
    Public Sub AtribTagValue(ByVal Ctrls As IEnumerable(Of Control), ByVal STag As String, ByVal nValue As String)

        For Each ctrl As Control In Ctrls
            Dim fTag As XElement = XElement.Parse(CStr(ctrl.Tag))
            fTag.Attribute(STag).Value = nValue
            ctrl.Tag = fTag.ToString
        Next

    End Sub
    ''' <summary>
    ''' Blanks text boxes (their text and the whole tag), empties labels unless their tag is the
    ''' word 'label', and unchecks check boxes. GetType() is compared exactly, so controls derived
    ''' from these types are left as they are. Unlike ClearCtrls, this one wipes a text box's XML
    ''' tag entirely.
    ''' </summary>
    Public Sub ClearControls(Container As IEnumerable(Of Control))
        For Each Ctr As Control In Container
            Select Case Ctr.GetType()
                Case GetType(TextBox)
                    Ctr.Text = ""
                    Ctr.Tag = ""
                Case GetType(Label)
                    If Ctr.Tag IsNot Nothing AndAlso Ctr.Tag.ToString.ToLower <> ("label") Then Ctr.Text = ""
                Case GetType(CheckBox)
                    Dim CheckCtr As CheckBox = DirectCast(Ctr, CheckBox)
                    CheckCtr.Checked = False
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Resets controls built by InitXmlCtrls to their starting state while keeping their XML tags.
    ''' Text boxes lose their text and accepted value, labels show their caption or nothing, check
    ''' boxes go back to their defaultvalue, and checked lists are unticked. Types are matched
    ''' exactly, as in ClearControls.
    ''' </summary>
    Public Sub ClearCtrls(ByVal Container As IEnumerable(Of Control))
        Dim Ctr As Control
        For Each Ctr In Container
            Select Case Ctr.GetType()
                Case GetType(Windows.Forms.TextBox)
                    With CType(Ctr, Windows.Forms.TextBox)
                        .Text = ""
                        ' The accepted value (tag) goes too, so the same code typed again is looked up again.
                        If .Tag IsNot Nothing Then
                            Dim CurTag As XElement = XElement.Parse(CStr(.Tag))
                            CurTag.SetAttributeValue("tag", "")
                            .Tag = CurTag.ToString
                        End If
                    End With
                Case GetType(Windows.Forms.Label)
                    ' A label with an empty defaultvalue keeps its current text as the candidate;
                    ' otherwise the candidate is its caption. The candidate is shown only when
                    ' datatype equals vbtype, the same test InitXmlCtrls uses to print a caption,
                    ' so data labels are emptied.
                    Dim CurTag As XElement = XElement.Parse(CStr(Ctr.Tag))
                    Dim CurCaption As String = CStr(IIf(CurTag.@defaultvalue = "", Ctr.Text, CurTag.@caption))
                    With CType(Ctr, Windows.Forms.Label)
                        .Text = CStr(IIf(CurTag.@datatype = CurTag.@vbtype, CurCaption, ""))
                    End With
                Case GetType(Windows.Forms.CheckBox)
                    Dim CurTag As XElement = XElement.Parse(CStr(Ctr.Tag))
                    ' Any nonzero numeric defaultvalue checks the box: '1' or '-1' gives True.
                    ' '0', or text Val cannot read as a number, gives False.
                    Dim CurCaption As Boolean = CBool(IIf(CurTag.@defaultvalue = "", False, Not (Val(CurTag.@defaultvalue) = 0)))
                    With CType(Ctr, Windows.Forms.CheckBox)
                        .Checked = CurCaption
                    End With
                Case GetType(Galdenix.Check)
                    ' This check control reads defaultvalue through OForm.XETag.Attribute instead
                    ' of parsing the tag here, and the same nonzero rule applies.
                    CType(Ctr, Galdenix.Check).Checked = Not (Val(OForm.XETag.Attribute(Ctr, "defaultvalue")) = 0)
                Case GetType(CheckedListBox)
                    With CType(Ctr, CheckedListBox)
                        ' Every item is unticked and the selection is cleared; the items
                        ' themselves stay.
                        For i As Integer = 0 To .Items.Count - 1
                            .SetItemChecked(i, False)
                        Next
                        .ClearSelected()
                    End With
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Restores each control's visible and enabled state from the two-character mcve attribute that
    ''' InitXmlCtrls recorded at build time: 'V' for visible and 'E' for enabled, a blank when off.
    ''' A control of zero width stays hidden even when 'V' is present. Every control in the sequence
    ''' needs an XML tag with mcve.
    ''' </summary>
    Public Sub MCControls(Container As IEnumerable(Of Control))
        For Each Ctr In Container
            Dim Ele As XElement = XElement.Parse(CStr(Ctr.Tag))
            Ctr.Visible = Ele.@mcve.Contains("V") And Ctr.Width > 0
            Ctr.Enabled = Ele.@mcve.Contains("E")
        Next
    End Sub
    ''' <summary>
    ''' Shows or hides every control, except that a zero-width control stays hidden. Each control is
    ''' also raised to the front of its container, so the shown controls are not covered by
    ''' overlapping ones.
    ''' </summary>
    Public Sub VisibleControls(Container As IEnumerable(Of Control), TF As Boolean)
        For Each Ctr In Container
            Ctr.Visible = TF And Ctr.Width > 0
            Ctr.BringToFront()
        Next
    End Sub
    ''' <summary>
    ''' Enables or disables every control in the sequence; visibility is not touched.
    ''' </summary>
    Public Sub EnabledControls(Container As IEnumerable(Of Control), TF As Boolean)
        For Each Ctr In Container
            Ctr.Enabled = TF
        Next
    End Sub
    ''' <summary>
    ''' Does what EnabledControls and VisibleControls do, in one pass, with the same zero-width rule
    ''' and the same bring-to-front.
    ''' </summary>
    Public Sub VisEnaControls(Container As IEnumerable(Of Control), TF As Boolean)
        For Each Ctr In Container
            Ctr.Enabled = TF
            Ctr.Visible = TF And Ctr.Width > 0
            Ctr.BringToFront()
        Next
    End Sub

    ''' <summary>
    ''' Checks required fields in order and returns the first control that stays empty. First, an
    ''' empty control is given its defaultvalue: 'null' or 'empty' leave it blank, 'now' gives
    ''' today's short date, and anything else is copied literally. One message names the failing
    ''' field (caption, else datafield), and the loop stops there. Nothing means every control has
    ''' text.
    ''' </summary>
    Public Function TextNullValue(Ctrls As IEnumerable(Of Control)) As Control
        TextNullValue = Nothing
        For Each Ctrl In Ctrls
            Dim Ele As XElement = XElement.Parse(CStr(Ctrl.Tag))
            ' The default is applied only while the text is empty, so a value the user typed is
            ' never overwritten. 'NULL' and 'Now' match too, because the value is lower-cased
            ' before the comparison.
            If Not String.IsNullOrEmpty(Ele.@defaultvalue) And Ctrl.Text = "" Then
                Select Case Ele.@defaultvalue.ToLower
                    Case "null", "empty" : Ctrl.Text = ""
                    Case "now" : Ctrl.Text = Now.ToShortDateString
                    Case Else : Ctrl.Text = Ele.@defaultvalue
                End Select
            End If
            If Ctrl.Text = "" Then
                Dim msg As String = CStr(IIf(Ele.@caption = "", Ele.@datafield, Ele.@caption))
                MessageBox.Show("Necessário informar.: " & msg, "Validação de Dados", MessageBoxButtons.OK)
                ' A hidden or disabled control cannot take the focus. In that case the control
                ' named by focusfound on the same parent is returned when it is visible and
                ' enabled; otherwise the empty control itself is returned.
                If Not Ctrl.Enabled Or Not Ctrl.Visible Then
                    Dim CurFocusFound As String = Ele.@focusfound
                    If CurFocusFound <> "" Then
                        If Ctrl.Parent.Controls(CurFocusFound).Visible And Ctrl.Parent.Controls(CurFocusFound).Enabled Then
                            TextNullValue = Ctrl.Parent.Controls(CurFocusFound)
                        Else
                            TextNullValue = Ctrl
                        End If
                    Else
                        TextNullValue = Ctrl
                    End If
                Else
                    TextNullValue = Ctrl
                End If
                Exit For
            End If
        Next

    End Function
    ''' <summary>
    ''' Puts a text box back to an earlier value. ClearUndo drops the edit history first, so Undo
    ''' cannot bring the rejected text back. The selection length is then set to the full text
    ''' length. DGVNavKeyDown uses this on Escape to reset a grid cell's editor.
    ''' </summary>
    Public Sub ResetTextValue(Ctrl As TextBox, OriginalValue As String)
        Ctrl.ClearUndo()
        Ctrl.Text = OriginalValue
        Ctrl.SelectionLength = Ctrl.TextLength
    End Sub

    ''' <summary>
    ''' Moves the grid's current cell to column ColFoco of row RowFoco and opens it for editing with
    ''' all its text selected. When the target column lies left of the current cell, the next row is
    ''' used instead and the grid scrolls to its left edge, so moving from a later column wraps onto
    ''' the following line. A read-only cell is not edited; its row is selected instead.
    ''' </summary>
    Public Sub DGVActiveCell(ObGrade As DataGridView, RowFoco As Integer, ColFoco As String)
        With ObGrade
            'Acerta linha em edição
            If .IsCurrentCellDirty Then .EndEdit()
            ' Example: with the current cell in column 5 of row 3 and ColFoco naming column 1, the
            ' focus goes to column 1 of row 4; the RowFoco passed in is ignored in this case. On
            ' the last of ten rows (index 9), the computed 10 is brought back to 9.
            Try
                ' The row's Cells find a column whatever the case of its name; Mono's Columns(name) does not.
                If .CurrentCell IsNot Nothing AndAlso .CurrentRow.Cells(ColFoco).ColumnIndex < .CurrentCell.ColumnIndex Then
                    'Pega linha corrente e passa um para baixo
                    RowFoco = .CurrentRow.Index + 1
                    'Se maior que o total -1 , passa -1
                    If RowFoco > .Rows.Count - 1 Then RowFoco -= 1
                    .HorizontalScrollingOffset = 0
                End If

                'Aponta para célula informada
                .CurrentCell = .Rows(RowFoco).Cells(ColFoco)
            Catch ex As Exception
                ' An unknown column name or an out-of-range row ends the method silently, and the
                ' focus stays where it was.
                ex = Nothing
                Exit Sub
            End Try
            .Focus()
            ' The editing control may already exist when the cell was being edited; otherwise
            ' BeginEdit(True) opens it with its text selected. Any cell that is not a check box
            ' must edit through a TextBox, because the editing control is cast to one.
            If Not .CurrentCell.ReadOnly Then
                If .EditingControl Is Nothing Then .BeginEdit(True)
                If Not TypeOf .CurrentCell Is DataGridViewCheckBoxCell Then
                    DirectCast(.EditingControl, TextBox).SelectionStart = 0
                    DirectCast(.EditingControl, TextBox).SelectionLength = DirectCast(.EditingControl, TextBox).TextLength
                    .EditingControl.Focus()
                End If
            Else
                ' For a read-only cell the whole row is highlighted, and no editor is opened.
                .Rows(RowFoco).Selected = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' Enter handler for grids, check boxes, buttons and other generic controls. It moves the
    ''' parent's 'LineFocus' label to a one-pixel line just under the control, as wide as the
    ''' control, and shows it only for text boxes, buttons and check boxes. The parent must hold a
    ''' control named 'LineFocus'.
    ''' </summary>
    Public Sub CtrlFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim LineFocus As Label = DirectCast(CType(sender, Control).Parent.Controls("LineFocus"), Label)
        LineFocus.Visible = False
        LineFocus.BringToFront()
        ' sender is typed Object, so Location and Size are resolved by late binding at run time;
        ' the sender needs both members.
        LineFocus.Location = New Point(sender.Location.X,
                                       sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width, 1)
        Dim TF As Boolean = TypeOf sender Is TextBox Or TypeOf sender Is Button Or
                            TypeOf sender Is CButtonLib.CButton Or TypeOf sender Is System.Windows.Forms.CheckBox Or
                            TypeOf sender Is AGEButton
        LineFocus.Visible = TF

    End Sub

    ''' <summary>
    ''' GotFocus handler of every data text box, also called directly by ControlNext and
    ''' TextDblClick. It draws the focus underline, shows the field's sigaction companion, strips
    ''' display formatting so the raw value is edited, and records that value as the accepted value
    ''' in the tag's 'tag' attribute. It then runs the form's prevalidated method and publishes the
    ''' field's type, length, decimals and browse flag through Keyb.Num.
    ''' </summary>
    Public Sub TxtFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        'Limpar teclado
        AGEDeclares.Mula.key = 0
        ' DX starts from the shared offset AGEClass.LNFocus.dx and shifts the underline right by
        ' that many pixels. W is the multiplier applied to DX when the underline width is computed
        ' below.
        Dim DX As Integer = AGEClass.LNFocus.dx
        Dim W As Integer = 2
        Dim Textos As TextBox = CType(sender, TextBox)
        Dim LineFocus As Label = DirectCast(Textos.Parent.Controls("LineFocus"), Label)
        LineFocus.Visible = False
        Dim Ele As XElement = XElement.Parse(Textos.Tag.ToString)
        LineFocus.BringToFront()
        LineFocus.Location = New Point(Textos.Location.X + DX,
                                       Textos.Location.Y + Textos.Size.Height + 1)
        ' Underline width is Width - DX*W. When there is no browse but brwleft is set, DX becomes
        ' -1 and W becomes brwleft, so width 100 with brwleft 20 gives 120. Otherwise W stays 2
        ' and a multiline box adds 1 to DX: with dx 1 the width is 98, or 96 when multiline. The X
        ' position already used the original DX.
        If Ele.@browse = "" And Ele.@brwleft <> "" Then
            W = CInt(Val(Ele.@brwleft))
            DX = -1
        Else
            If Textos.Multiline Then DX += 1
        End If
        LineFocus.Size = New Point(Textos.Size.Width - DX * W, 1)
        ' sigaction names a companion control on the same parent. The name without its first two
        ' characters is another control, and the companion is shown only while that control has
        ' text; for example, sigaction 'xyTotal' tests the control 'Total'. A missing control is
        ' ignored.
        If Not Ele.Attribute("sigaction") Is Nothing Then
            If Ele.@sigaction <> "" Then
                Dim OBName As String = Ele.@sigaction.Substring(2, Ele.@sigaction.Length - 2)
                Try
                    Textos.Parent.Controls(Ele.@sigaction).Visible = (Textos.Parent.Controls(OBName).Text <> "")
                    Textos.Parent.Controls(Ele.@sigaction).BringToFront()
                Catch ex As Exception
                    ex = Nothing
                End Try
            End If
        End If
        ' With a browse, the underline also runs under the 'bw' + name search label that
        ' InitXmlCtrls placed to the right of the box, less two pixels.
        If Ele.@browse <> "" Then LineFocus.Width += Textos.Parent.Controls("bw" & Textos.Name).Width - 2
        ' The underline stands in for a border, so it is shown only on borderless boxes.
        ' InitXmlCtrls gives a Fixed3D border only when nborder is set.
        LineFocus.Visible = (Textos.BorderStyle = BorderStyle.None)
        ' Only the 'now' default is applied on entry; other defaults are left to TextNullValue.
        If Textos.Text = "" Then
            Dim OperX As String = Ele.@defaultvalue
            Select Case OperX
                Case "now" : Textos.Text = Now.ToShortDateString
            End Select
        End If
        ' The characters listed in unformat are removed, so the user edits the raw value. Numeric
        ' fields get '.' from InitXmlCtrls, so '1.234' shown by TxtLost becomes '1234'. The
        ' stripped text is stored as the accepted value that TextValidating compares against.
        Textos.Text = ClearValue(Textos.Text, Ele.@unformat)
        Ele.SetAttributeValue("tag", Textos.Text)
        Textos.Select(0, Textos.TextLength)
        ' prevalidated names a method called by reflection with (text box, tag element) before
        ' editing starts. It is called on the box's parent, or on that form's owner when the
        ' parent is named 'fapoio'. It is matched case-insensitively among non-public instance
        ' methods only, so a Public method is not found. An exception is shown in a message box
        ' and otherwise ignored.
        If Not Ele.Attribute("prevalidated") Is Nothing Then
            If Ele.@prevalidated <> "" Then
                Try
                    If Textos.Parent.Name.ToLower <> "fapoio" Then
                        Textos.Parent.GetType().InvokeMember(Ele.@prevalidated,
                            System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                            System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                            Nothing, sender.Parent,
                            New Object() {sender, Ele})
                    Else
                        With CType(Textos.Parent, Form)
                            .Owner.GetType().InvokeMember(Ele.@prevalidated,
                            System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                            System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                            Nothing, .Owner, New Object() {sender, Ele})
                        End With
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Chamadas de Funções",
                                    MessageBoxButtons.OK)
                End Try
            End If
        End If
        ' The tag is written back only here, so the accepted value set above and any change the
        ' prevalidated method made to Ele reach the control together.
        Textos.Tag = Ele.ToString
        ' Keyb.Num receives the field's lower-cased vbtype, its MaxLength, its decimal count read
        ' with Val, and whether the field has a browse query.
        Keyb.Num.Tipo = Ele.@vbtype.ToLower
        Keyb.Num.Tam = Textos.MaxLength
        Keyb.Num.Dec = CInt(Val(Ele.@<decimal>))
        Keyb.Num.Brw = (Ele.@browse <> "")
        ' When prgActive is 1, the control's name is placed in Mula.var only while DDE.Text is set
        ' to 'findcontrol', and is emptied right after. Any failure is ignored.
        If AGEDeclares.Mula.prgActive = 1 Then
            Try
                AGEDeclares.Mula.var = sender.Name
                Programador.DDE.Text = "findcontrol"
                AGEDeclares.Mula.var = ""
            Catch ex As Exception
                ex = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Validating handler of the data text boxes, driven by the trimmed text and the accepted value
    ''' kept in the tag's 'tag' attribute. Unchanged text only moves the focus on Enter. A field
    ''' with a get query is looked up through TextGetCodigo. Otherwise a lone ',' in a numeric field
    ''' is blanked and held, a callfunction decides acceptance, and plain fields move on with Enter.
    ''' An empty field may run callfunctionx. Accepted text becomes the new accepted value.
    ''' </summary>
    Public Sub TextValidating(ByVal sender As Object, ByVal e As CancelEventArgs)

        Dim TxtBox As TextBox = DirectCast(sender, TextBox)
        Dim Ele As XElement = XElement.Parse(TxtBox.Tag.ToString)
        With TxtBox
            Dim CurFocusFound As String = Ele.@focusfound
            Dim CurFocusNFound As String = Ele.@focusnfound
            ' Leading and trailing spaces and single quotes are removed together; for example, "
            ' 'ABC' " becomes 'ABC', and a text made only of quotes and spaces becomes empty.
            .Text = .Text.TrimStart(CChar(" "), CChar("'")).TrimEnd(CChar(" "), CChar("'"))
            'Situações para validação
            'Se não está vazio!!!
            Select Case .Text <> ""
                'Sim
                Case True
                    'Situação 2 Se não foi modificado entao Foco Next
                    Select Case ClearValue(.Text, Ele.@unformat) = ClearValue(Ele.@tag, Ele.@unformat)
                        ' Unchanged value: both sides are stripped of the unformat characters
                        ' first, so a typed '1.234' matches an accepted '1234'. The method returns
                        ' inside this branch before the tag is written back, so the control's
                        ' stored tag keeps its previous content.
                        Case True
                            Ele.SetAttributeValue("tag", "")
                            ' A validation Mono postponed runs when the field no longer has the focus; it
                            ' must not take the focus back from where the user went.
                            Select Case AGEDeclares.Mula.key <> Keys.Enter OrElse Not .Focused
                                Case True
                                Case Else
                                    ' After Enter in a box that still has the focus, the focus
                                    ' goes to the control named by focusfound, or to the next tab
                                    ' stop on the parent when none is set.
                                    Select Case CurFocusFound <> ""
                                        Case True
                                            .Parent.Controls(CurFocusFound).Focus()
                                        Case False
                                            TxtBox.Parent.SelectNextControl(TxtBox, True, True, False, True)
                                    End Select
                            End Select
                            Exit Sub
                    End Select
                    'Situação 3 - Se é Código
                    Select Case Ele.@<get> <> ""
                        ' Lookup field: TextGetCodigo runs the get query and fills the form. On
                        ' success the tag is parsed again, so a focusfound written to the control
                        ' during the lookup wins over the one captured on entry; the focus moves
                        ' only after Enter.
                        Case True
                            If TextGetCodigo(TxtBox, Ele) Then
                                'Pegar novamente o Focus
                                Dim Ele2 As XElement = XElement.Parse(TxtBox.Tag.ToString)
                                Dim ss As String = CStr(IIf(Ele2.@focusfound = "",
                                                            CurFocusFound, Ele2.@focusfound))
                                If ss <> "" And AGEDeclares.Mula.key = Keys.Enter Then
                                    ' A target containing a dot, 'grid.column', enters that column
                                    ' on row 0 of the grid through DGVActiveCell. A plain name
                                    ' focuses that control.
                                    Dim ss2() As String = ss.Split(CChar("."))
                                    Select Case ss2.Length
                                        Case 1 : .Parent.Controls(ss).Focus()
                                        Case Else
                                            DGVActiveCell(.Parent.Controls(ss2(0)), 0, ss2(1))
                                    End Select
                                End If
                            Else
                                ' Not found: the box keeps the focus (Cancel) when focusnfound
                                ' names this box, compared case-insensitively. Otherwise the focus
                                ' goes to focusnfound when set. If the focus is kept, or
                                ' focusnfound is empty, the text is replaced by Ele's 'tag' value,
                                ' which TextGetCodigo empties when the query returned no row.
                                e.Cancel = (Ele.@focusnfound.ToLower = .Name.ToLower)
                                If Not e.Cancel And CurFocusNFound <> "" Then
                                    .Parent.Controls(CurFocusNFound).Focus()
                                Else
                                    TxtBox.Text = Ele.@tag
                                End If
                            End If
                        ' Field without a get query.
                        Case Else
                            Select Case .Text = New String(CChar("'"), .Text.Length)
                                Case True : .Text = ""
                                    Ele.SetAttributeValue("tag", "") : e.Cancel = True
                                Case Else
                                    ' The type test is a substring check against
                                    ' 'decimal,double,integer', so 'int' matches too. A lone ','
                                    ' in such a field is blanked and the focus is held.
                                    Select Case ("decimal,double,integer".Contains(Ele.@vbtype.ToLower) And .Text = ",")
                                        Case True : TxtBox.Text = ""
                                            Ele.SetAttributeValue("tag", "") : e.Cancel = True
                                        Case Else
                                            ' callfunction decides. False keeps the focus here,
                                            ' and TextFunction has already put the accepted value
                                            ' back. True moves to focusfound as read from Ele
                                            ' after the call, so the called method can redirect
                                            ' the focus by changing it; with none set, the focus
                                            ' goes to the next tab stop and ControlNext runs
                                            ' TxtFocus on the new active text box.
                                            Select Case Ele.@callfunction <> ""
                                                Case True
                                                    e.Cancel = Not TextFunction(TxtBox, Ele)
                                                    If Not e.Cancel And Ele.@focusfound <> "" Then
                                                        .Parent.Controls(Ele.@focusfound).Focus()
                                                    Else
                                                        If Not e.Cancel Then
                                                            TxtBox.Parent.SelectNextControl(TxtBox, True, True, False, True)
                                                            ControlNext(TxtBox.FindForm.ActiveControl)
                                                        End If
                                                    End If
                                                Case Else
                                                    Select Case True
                                                        ' No function: only Enter moves the focus, to
                                                        ' focusfound or the next tab stop. Tab or a mouse
                                                        ' move is left to the normal focus change.
                                                        Case AGEDeclares.Mula.key = Keys.Enter And CurFocusFound <> ""
                                                            .Parent.Controls(CurFocusFound).Focus()
                                                        Case AGEDeclares.Mula.key = Keys.Enter And CurFocusFound = ""
                                                            TxtBox.Parent.SelectNextControl(TxtBox, True, True, False, True)
                                                            ControlNext(TxtBox.FindForm.ActiveControl)
                                                        Case Else
                                                    End Select
                                            End Select
                                    End Select
                            End Select
                    End Select
                ' Empty field. callfunctionx runs when there was an accepted value before, meaning
                ' the user erased it. It also runs when callfunctionx is the same method as
                ' callfunction and nullvalue is '0'. Its False result holds the focus. Otherwise
                ' Enter moves on, and any other leave is accepted as it is.
                Case False
                    Select Case True
                        Case (Ele.@callfunctionx <> "" And Ele.@tag <> "")
                            e.Cancel = Not TextXFunction(TxtBox, Ele)
                        Case (Ele.@callfunctionx <> "" And (Ele.@callfunctionx = Ele.@callfunction) And Ele.@nullvalue = "0")
                            e.Cancel = Not TextXFunction(TxtBox, Ele)
                        Case (AGEDeclares.Mula.key = Keys.Enter) ' Valor nulo
                            TxtBox.Parent.SelectNextControl(TxtBox, True, True, False, True)
                            ControlNext(TxtBox.FindForm.ActiveControl)
                        Case Else
                    End Select
            End Select
            ' focusfound and focusnfound go back to the values captured on entry, so a redirection
            ' made by a called method lasts for this validation only.
            Ele.SetAttributeValue("focusfound", CurFocusFound)
            Ele.SetAttributeValue("focusnfound", CurFocusNFound)
        End With
        ' The accepted value is the one a later validation compares with: Mono validates a field again
        ' when a validation it postponed (focus moved on to a grid) comes due.
        If Not e.Cancel Then Ele.SetAttributeValue("tag", TxtBox.Text)
        TxtBox.Tag = Ele.ToString
        ' The shared key is reset, so the next validation is treated as an Enter only if a new
        ' Enter arrives.
        AGEDeclares.Mula.key = 0
    End Sub
    ''' <summary>
    ''' Runs TxtFocus's preparation on the control the focus was just moved to, when it is a text
    ''' box. The type is matched exactly, so derived controls and every other type are left alone.
    ''' </summary>
    Private Sub ControlNext(ByVal sender As Control)
        Select Case sender.GetType()
            Case GetType(TextBox) : TxtFocus(sender, New EventArgs)
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Leave handler of data text boxes. Unless the last key was Down, it hides the underline,
    ''' formats a non-empty value for display with Aplicacao.FormataDados (formato, vbtype,
    ''' MaxLength), and hides the sigaction companion. ClickXBrowse sets Down before opening its
    ''' list, so in that case formatting is skipped and only the shared key is reset.
    ''' </summary>
    Public Sub TxtLost(ByVal sender As Object, ByVal e As System.EventArgs)

        If AGEDeclares.Mula.key <> Keys.Down Then
            Dim Textos As TextBox = CType(sender, TextBox)
            Dim Ele As XElement = XElement.Parse(Textos.Tag.ToString)
            Textos.Parent.Controls("LineFocus").Visible = False
            If Textos.Text <> "" Then
                Textos.Text = Aplicacao.FormataDados(Textos.Text,
                                Ele.@formato,
                                            Ele.@vbtype,
                                                 Textos.MaxLength)

                'Situação ENTER sem dados no Form XML
                If Textos.Text = "" And AGEDeclares.Mula.key = Keys.Enter Then
                    sender.focus()
                    Exit Sub
                End If
            End If

            If Not Ele.Attribute("sigaction") Is Nothing Then
                If Ele.@sigaction <> "" Then
                    Textos.Parent.Controls(Ele.@sigaction).Visible = False
                End If
            End If
        Else
            AGEDeclares.Mula.key = 0
        End If
    End Sub
    ''' <summary>
    ''' Checks that the active control has no unfinished edit. A single-line text box whose text
    ''' differs from its accepted value gets a message, is given the focus, has its text put back to
    ''' that value, and returns False. Any other control type, and multiline boxes, return True. The
    ''' type is compared exactly.
    ''' </summary>
    Public Function VDActiveCtrl(ByVal sender As Control) As Boolean
        VDActiveCtrl = True
        If sender.GetType Is GetType(TextBox) Then
            Dim ele As XElement = XElement.Parse(CStr(sender.Tag))
            If ele.@tag <> sender.Text And Not DirectCast(sender, TextBox).Multiline Then
                VDActiveCtrl = False
                Dim msgCaption As String = CType(IIf(ele.@caption = "", sender.Name, ele.@caption), String)
                Dim msg As String = "Edição não concluída('Enter' ou 'Tab')." & Chr(13) & "Valor = anterior."
                ' Validating and Leave are detached while the message box is up, so taking the
                ' focus away for the message does not validate or format the box, and they are
                ' reattached before the focus returns.
                RemoveHandler DirectCast(sender, TextBox).Validating, AddressOf Me.TextValidating
                RemoveHandler DirectCast(sender, TextBox).Leave, AddressOf Me.TxtLost
                MessageBox.Show(msg, msgCaption & " - Edição Ativa", MessageBoxButtons.OK)
                AddHandler DirectCast(sender, TextBox).Validating, AddressOf Me.TextValidating
                AddHandler DirectCast(sender, TextBox).Leave, AddressOf Me.TxtLost
                sender.Focus()
                sender.Text = ele.@tag
                sender.Tag = ele.ToString
            End If
        End If

    End Function

    ''' <summary>
    ''' Looks up the code typed in TxtBox. It takes the parent form's query named by get and
    ''' getcodigo, fills its placeholders from the parent's controls, and runs it. On a row it
    ''' copies the first row into the controls and returns the callfunction result, or True when
    ''' there is none. On no row it runs callfunctionx, empties Ele's accepted value and clears the
    ''' later controls. Without a connection or a query it returns False and changes nothing.
    ''' </summary>
    Public Function TextGetCodigo(TxtBox As TextBox, Ele As XElement) As Boolean

        TextGetCodigo = False
        Dim msg() As String
        Dim comand As String
        If Not AUTIOSQL.CheckBDConect() Then Exit Function
        msg = clsTable.GetFormQuery(TxtBox.Parent.Name, Ele.@<get>, Ele.@getcodigo)
        If msg(0) = "" Then Exit Function
        comand = clsValue.ReplaceCtrlString(TxtBox.Parent.Controls, msg(0), msg(1), 1, ":")
        ' A command written with '@name' parameters is rewritten to the ':name:' form and filled a
        ' second time; with item 1 'cod,loja', '@cod' becomes ':cod:' before the fill. The IndexOf
        ' > 0 test skips a command whose first character is '@'.
        If msg(0).IndexOf("@") > 0 Then
            Dim headers As String() = msg(1).Split(CChar(","))
            For Each header As String In headers
                comand = comand.Replace(String.Format("@{0}", header), String.Format(":{0}:", header))
            Next
            comand = clsValue.ReplaceCtrlString(TxtBox.Parent.Controls, comand, msg(1), 1, ":")
        End If
        'Verifica
        AGEDeclares.dtTeclado = New DataTable
        ' The result is kept in the shared AGEDeclares.dtTeclado and replaces the empty table
        ' created just before. A Nothing result counts as no row.
        AGEDeclares.dtTeclado = AUTIOSQL.RetDataTable(comand, Nothing, Nothing, 1, True, True)
        'Se achar
        Select Case (AGEDeclares.dtTeclado IsNot Nothing AndAlso AGEDeclares.dtTeclado.Rows.Count > 0)
            Case True
                ' Only the first row is copied when the query returns several.
                clsForm.DRCtrls(TxtBox.Parent.Controls, AGEDeclares.dtTeclado.Rows(0))

                ' A callfunction on the parent form decides the result; it is called by reflection
                ' with (text box, Ele). An exception shows a message, restores the accepted value
                ' and leaves the result False.
                If Ele.@callfunction <> "" Then
                    Try
                        TextGetCodigo = CBool(TxtBox.Parent.GetType().InvokeMember(Ele.@callfunction,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, TxtBox.Parent, New Object() {TxtBox, Ele}))
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções",
                                        MessageBoxButtons.OK)
                        TxtBox.Text = Ele.@tag
                    End Try
                Else
                    TextGetCodigo = True
                End If

            Case False
                'Situação CallFunctionX
                If Ele.@callfunctionx <> "" Then
                    Try
                        TxtBox.Parent.GetType().InvokeMember(Ele.@callfunctionx,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, TxtBox.Parent, New Object() {TxtBox, Ele})
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções",
                                        MessageBoxButtons.OK)
                        TxtBox.Text = Ele.@tag
                        TextGetCodigo = False
                        Exit Function
                    End Try
                    'Erro na chamada da Função - Força Exit - sempre
                End If
                Ele.SetAttributeValue("tag", "")
                Dim Proxy As Integer = TxtBox.TabIndex
                ' Clearing starts at this box's tab index when focusnfound names the box, so the
                ' typed code is cleared too. Otherwise it starts at the next index and the code
                ' stays. Grids are excluded. The query runs when DCClearCtrls enumerates it,
                ' together with the result's columns.
                If Ele.@focusnfound.ToLower <> TxtBox.Name.ToLower Then Proxy += 1
                Dim CtrParent =
                    From Ctr As Control In TxtBox.Parent.Controls.OfType(Of Control).ToList
                    Where Ctr.TabIndex >= Proxy And Not TypeOf Ctr Is DataGridView
                    Order By Ctr.TabIndex

                If AGEDeclares.dtTeclado IsNot Nothing Then clsForm.DCClearCtrls(CtrParent, AGEDeclares.dtTeclado.Columns)

        End Select
    End Function
    ''' <summary>
    ''' Calls the form's callfunctionx method by reflection with (text box, Ele) and returns its
    ''' result as Boolean. When the parent form is named 'fapoio', ignoring case, its owner form is
    ''' called instead. Any exception, including a parent that is not a Form, shows a message and
    ''' returns False.
    ''' </summary>
    Private Function TextXFunction(TxtBox As TextBox, Ele As XElement) As Boolean
        TextXFunction = True
        Try
            Dim FormSelf As Form = CType(TxtBox.Parent, Form)
            If FormSelf.Name.ToLower <> "fapoio" Then
                TextXFunction = CBool(FormSelf.GetType().InvokeMember(Ele.@callfunctionx,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, FormSelf, New Object() {TxtBox, Ele}))
            Else
                TextXFunction = CBool(FormSelf.Owner.GetType().InvokeMember(Ele.@callfunctionx,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, FormSelf.Owner, New Object() {TxtBox, Ele}))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Chamadas de Funções",
                            MessageBoxButtons.OK)
            TextXFunction = False
        End Try
    End Function
    ''' <summary>
    ''' Dispatches callfunction the same way TextXFunction dispatches callfunctionx. A False result
    ''' also puts the accepted value back into the box and selects it all, so the next keystroke
    ''' replaces the rejected value.
    ''' </summary>
    Private Function TextFunction(TxtBox As TextBox, Ele As XElement) As Boolean
        TextFunction = True
        Try
            Dim FormSelf As Form = CType(TxtBox.Parent, Form)
            If FormSelf.Name.ToLower <> "fapoio" Then
                TextFunction = CBool(FormSelf.GetType().InvokeMember(Ele.@callfunction,
                                        System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                        System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                        Nothing, FormSelf, New Object() {TxtBox, Ele}))
            Else
                TextFunction = CBool(FormSelf.Owner.GetType().InvokeMember(Ele.@callfunction,
                                        System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                        System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                        Nothing, FormSelf.Owner, New Object() {TxtBox, Ele}))
            End If
            If Not TextFunction Then
                TxtBox.Text = Ele.@tag
                TxtBox.Select(0, TxtBox.TextLength)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK)
            TextFunction = False
        End Try
    End Function
    ''' <summary>
    ''' A double-click clears a field and starts its edit again, unless lock contains '1'. When
    ''' relation is set and has no '?', every non-grid control with a tab index above 0 whose own
    ''' relation contains that text is cleared through ClearCtrls. Each such control's tag must be
    ''' XML with a relation attribute. Otherwise only this box is blanked. callfunctionx then runs,
    ''' the tag is saved and TxtFocus prepares the box again.
    ''' </summary>
    Public Sub TextDblClick(sender As TextBox, e As System.EventArgs)
        Dim Ele As XElement = XElement.Parse(sender.Tag.ToString)
        'Se texto inativo nada acontece
        If Ele.@lock.Contains("1") Then Exit Sub
        If Ele.@relation <> "" And Not Ele.@relation.Contains("?") Then
            Dim CtrParent =
                From Ctr As Control In sender.Parent.Controls.OfType(Of Control).ToList
                Where Ctr.TabIndex > 0 And Not TypeOf Ctr Is DataGridView AndAlso
                    XElement.Parse(CStr(Ctr.Tag)).Attribute("relation").Value.Contains(Ele.@relation)
                Order By Ctr.TabIndex
            ClearCtrls(CtrParent)
        Else
            sender.Text = ""
            Ele.SetAttributeValue("tag", "")
        End If
        If Ele.@callfunctionx <> "" Then TextXFunction(sender, Ele)
        sender.Tag = Ele.ToString
        TxtFocus(sender, e)
    End Sub
    Public Sub TextEnabledChanged(sender As Object, e As System.EventArgs)
        ' Keeps the 'bw' + name search label enabled together with its text box. It is attached
        ' only to boxes that got such a label in InitXmlCtrls, and the label must exist.
        CType(sender, Control).Parent.Controls("bw" & sender.name).Enabled = DirectCast(sender, TextBox).Enabled
    End Sub
    Public Sub TextVisibleChanged(sender As Object, e As System.EventArgs)
        ' Shows or hides the 'bw' + name search label with its text box and raises it to the
        ' front, so the box does not cover the label.
        CType(sender, Control).Parent.Controls("bw" & sender.name).visible = DirectCast(sender, TextBox).Visible
        CType(sender, Control).Parent.Controls("bw" & sender.name).BringToFront()
    End Sub
    ''' <summary>
    ''' Opens the in-form browse list for a field; it is attached when Mov is below 10. With
    ''' brwcodigo set, the parent's 'fgbrowse' grid is filled from the stored query, laid out from
    ''' the caller's xmlbrowse pairs, placed beside the caller and focused. Without brwcodigo, the
    ''' parent's method named by browse is called with (caller, tag element).
    ''' </summary>
    Public Sub ClickBrowse(sender As Object, e As System.EventArgs)
        Dim ChamadorEle As XElement
        'Pegar o chamador
        Dim Chamador As Control
        Dim Invert As Boolean = False
        Dim ChamadorHeight As Integer = 0

        Select Case TypeOf sender Is Label
            Case True
                ' Labels are told apart by the first two letters of their name. 'bw' + field name
                ' is the search label InitXmlCtrls creates, so it stands for its text box, and the
                ' text box's tag is read.
                Select Case sender.name.ToString.Substring(0, 2).ToLower
                    Case "bw"
                        Dim ChamadorName As String = sender.Name.ToString.Substring(2, sender.Name.ToString.Length - 2)
                        Chamador = DirectCast(sender.Parent.Controls(ChamadorName), TextBox)
                    Case Else
                        Chamador = DirectCast(sender, Label)
                End Select
                ChamadorEle = XElement.Parse(CStr(Chamador.Tag))
            Case Else
                Select Case TypeOf sender Is AGEButton
                    Case True
                        Chamador = DirectCast(sender, Control)
                        ChamadorEle = XElement.Parse(CStr(Chamador.Tag))
                        ' Buttons add their height to the vertical offset, so a positive brwtop
                        ' opens the list below the button instead of over it.
                        ChamadorHeight = Chamador.Height
                    Case Else

                        Select Case TypeOf sender Is CButtonLib.CButton
                            Case True
                                Chamador = DirectCast(sender, Windows.Forms.Control)
                                ChamadorEle = XElement.Parse(CStr(Chamador.Tag))
                                ChamadorHeight = Chamador.Height
                            Case Else
                                Chamador = DirectCast(sender, TextBox)
                                ChamadorEle = XElement.Parse(CStr(Chamador.Tag))
                        End Select
                End Select
        End Select

        Select Case (ChamadorEle.@brwcodigo <> "")
            Case True
                ' The parent's 'fgbrowse' grid serves every browse that goes through this method
                ' on that form. Its own tag holds the list height in xmlbrowse and receives the
                ' caller's details below.
                Dim fGrade As DataGridView = DirectCast(Chamador.Parent.Controls("fgbrowse"), DataGridView)
                With fGrade
                    Dim fgEle As XElement = XElement.Parse(CStr(fGrade.Tag))
                    'Pegar query ref ao browse 
                    Dim msg() As String = clsTable.GetFormQuery(Chamador.Parent.Name,
                                                                ChamadorEle.@browse,
                                                                ChamadorEle.@brwcodigo)
                    If msg(0) = "" Then Exit Sub
                    'Havendo o comando montar Query com Values
                    Dim cmdo As String = clsValue.ReplaceCtrlString(Chamador.Parent.Controls, msg(0), msg(1), 1, ":")
                    ' Two clean-ups run on the filled command: a quote followed by '_%' becomes
                    ' '%' followed by a quote, and a doubled '%%' becomes one '%'. For example,
                    ' LIKE 'AB%%' becomes LIKE 'AB%'.
                    cmdo = Regex.Replace(cmdo, "'_%", "%'", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    cmdo = Regex.Replace(cmdo, "%%", "%", System.Text.RegularExpressions.RegexOptions.IgnoreCase)


                    Dim dt As DataTable = AUTIOSQL.RetDataTable(cmdo, Nothing, Nothing, 0, False, False)
                    If dt Is Nothing Then Exit Sub
                    ' Invert stays False, so a text-box caller always has its TxtLost handler
                    ' removed before the list takes the focus, and leaving for the list does not
                    ' format the box.
                    If Not Invert Then
                        If TypeOf Chamador Is TextBox Then RemoveHandler CType(Chamador, TextBox).Leave, AddressOf Me.TxtLost
                    End If
                    ' The grid is unbound and its rows and columns cleared before binding, so
                    ' columns from an earlier browse do not remain.
                    .DataSource = Nothing
                    .Rows.Clear()
                    .Columns.Clear()
                    .DataSource = dt
                    Dim Cols As Integer = dt.Columns.Count
                    ' xmlbrowse holds header/width pairs. For example, 'Code,60,Name,200,Ref,0'
                    ' gives three columns, 60 and 200 pixels wide, with the third hidden. The
                    ' array is enlarged to twice the column count so a shorter list can still be
                    ' indexed for every column.
                    Dim GridColWidth() As String = ChamadorEle.@xmlbrowse.Split(CChar(","))
                    If GridColWidth.Length < Cols * 2 Then ReDim Preserve GridColWidth(Cols * 2)
                    ' ColFoco holds the list height in pixels, read from fgbrowse's own xmlbrowse.
                    Dim ColFoco As Integer = CInt(fgEle.@xmlbrowse)
                    ' brwtop is text and is joined to the caller height by a late-bound '+', which
                    ' adds numerically: brwtop '20' with a button 23 high gives 43.
                    Dim GridTop As Integer = CInt(ChamadorEle.@brwtop + ChamadorHeight)
                    Dim LinhaSize As Integer = dt.Rows.Count + 1
                    Dim ColFill As Integer, ColIndex As Integer, ColFocoSize As Integer
                    Dim W As Integer = 0
                    Dim vsB As VScrollBar = Nothing
                    vsB = .Controls.OfType(Of VScrollBar).SingleOrDefault()
                    ' Alignment follows the DataTable column type: dates are centred, Integer,
                    ' Double and Decimal columns are right-aligned, and everything else is
                    ' left-aligned.
                    For Each cCol As DataGridViewColumn In .Columns
                        Select Case dt.Columns(cCol.Name).DataType
                            Case GetType(Date)
                                cCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                cCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                            Case GetType(Integer), GetType(Double), GetType(Decimal)
                                cCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                cCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Case Else
                                cCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                cCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        End Select
                        'ColFill
                        ColFill += GridColWidth(W + 1)
                        cCol.HeaderText = GridColWidth(W)
                        ' Width 0 means hidden; a column cannot be narrower than its MinimumWidth.
                        If CInt(GridColWidth(W + 1)) > 0 Then cCol.Width = CInt(GridColWidth(W + 1))
                        cCol.Visible = (GridColWidth(W + 1) > 0)
                        If GridColWidth(W + 1) > 0 Then
                            ColIndex = cCol.Index
                            ColFocoSize = CInt(GridColWidth(W + 1))
                        End If
                        W += 2
                    Next
                    ' The height is capped at what the header and rows need, so a short result
                    ' gives a short list. A header of 23, five rows of 22 and 1 give 134, so a
                    ' configured 200 shrinks to 134.
                    Dim GridHeight As Integer = .ColumnHeadersHeight + .Rows.Count * .RowTemplate.Height + 1
                    If CInt(ColFoco) > GridHeight Then ColFoco = GridHeight
                    ' A top offset of zero or less opens the list upward: GridTop becomes -height
                    ' + offset + caller height. With offset -2, height 134 and a text box, the top
                    ' is 136 above the caller and the bottom 2 above it.
                    If GridTop <= 0 Then GridTop = -ColFoco + GridTop + ChamadorHeight
                    ' brwleft is added to the caller's Left with the same late-bound addition.
                    .Location = New System.Drawing.Point(CInt(Chamador.Left + ChamadorEle.@brwleft), Chamador.Top + GridTop)
                    .Size = New System.Drawing.Size(ColFill, ColFoco)
                    ' The list is read-only: Mono begins an edit on a click on the current cell whatever its EditMode.
                    .Enabled = True : .Visible = True : .ReadOnly = True
                    ' CInt(True) is -1 in VB, so a visible vertical scroll bar narrows the
                    ' remembered column by the bar's width plus 3. With a 17-pixel bar, a
                    ' 200-pixel column becomes 180; without the bar it becomes 197. The grid must
                    ' hold exactly one VScrollBar.
                    .Columns(ColIndex).Width = ColFocoSize + vsB.Width * CInt(vsB.Visible) - 3

                    ' fgbrowse's tag records the caller for the key and focus handlers. browse
                    ' gets the caller's vbtype, datafield gets its name (used by DGVNavKeyDown and
                    ' DGVNavLost to find it), and the bw focus targets are copied over.
                    fgEle.@browse = ChamadorEle.@vbtype
                    fgEle.@datafield = Chamador.Name
                    fgEle.@focusfoundbw = ChamadorEle.@focusfoundbw
                    fgEle.@focusnfoundbw = ChamadorEle.@focusnfoundbw
                    .Tag = fgEle.ToString
                    ' A tab index one below the caller's places the list just before the caller in
                    ' tab order.
                    .TabIndex = Chamador.TabIndex - 1
                    .BringToFront()
                    ' The last visible column fills whatever width is left over.
                    Dim LastCol As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(fGrade).Last
                    LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .Focus()
                End With
            Case Else
                Try
                    Chamador.Parent.GetType().InvokeMember(ChamadorEle.@browse,
                Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod,
                Nothing, Chamador.Parent, New Object() {Chamador, ChamadorEle})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Chamadas de Funções",
                                    MessageBoxButtons.OK)
                End Try
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Browse in the FBrowse window; it is attached when Mov is 10 or more, and grid cells call it
    ''' too. A grid's text editor becomes the caller, with a tag built from the column header
    ''' holding the cell's unformatted value and the column name as relation. brwcodigo runs the
    ''' query browse. An xmlbrowse naming a '.xml' document loads it into the tag first. xmlbrowse
    ''' over 250 characters is taken as inline XML. The focus then moves by focusfoundbw.
    ''' </summary>
    Public Sub ClickXBrowse(sender As Object, e As System.EventArgs)
        Dim ChamadorEle As XElement
        'Pegar o chamador
        Dim Chamador As Control
        Dim Invert As Boolean = False
        Dim ChamadorHandle As IntPtr

        Select Case TypeOf sender Is Label
            Case True
                Select Case sender.name.ToString.Substring(0, 2).ToLower
                    Case "bw"
                        Dim ChamadorName As String = sender.Name.ToString.Substring(2, sender.Name.ToString.Length - 2)
                        Chamador = DirectCast(sender.Parent.Controls(ChamadorName), TextBox)
                    Case Else
                        Chamador = DirectCast(sender, Label)
                End Select
                ChamadorHandle = Chamador.Parent.Handle
            Case Else
                Select Case TypeOf sender Is AGEButton
                    Case True
                        Chamador = DirectCast(sender, Control)
                        ChamadorHandle = Chamador.Parent.Handle
                    Case Else
                        'Retorno em caso de grade
                        If TypeOf sender Is DataGridViewTextBoxEditingControl Then
                            Dim DgView As DataGridViewCell = (CType(sender, DataGridViewTextBoxEditingControl)).EditingControlDataGridView.CurrentCell
                            ChamadorHandle = DgView.DataGridView.Parent.Handle
                            Dim ColEle As XElement = XElement.Parse(CStr(DgView.DataGridView.Columns.Item(DgView.ColumnIndex).HeaderCell.Tag))
                            ColEle.SetAttributeValue("tag", Aplicacao.ClearString(CStr(DgView.FormattedValue), ColEle.@unformat))
                            ColEle.SetAttributeValue("relation", CStr(DgView.OwningColumn.Name))
                            Chamador = DirectCast(sender, DataGridViewTextBoxEditingControl)
                            With Chamador
                                .Tag = ColEle.ToString
                            End With
                        Else
                            Chamador = DirectCast(sender, TextBox)
                            ChamadorHandle = Chamador.Parent.Handle
                        End If
                End Select
        End Select
        ChamadorEle = XElement.Parse(CStr(Chamador.Tag))
        'Situação F4 - Se Chamador Texto
        If Not Invert And TypeOf Chamador Is TextBox Then AGEDeclares.Mula.key = Keys.Down
        Select Case True
            Case ChamadorEle.@brwcodigo <> ""
                FBrowse.BackDoor(Chamador, ChamadorHandle)
            ' The document name is the text before the first dot; 'items.xml' opens 'items'
            ' through DGCodes.OpenXMLDoc. A missing document ends the method before FBrowse is
            ' used.
            Case ChamadorEle.@xmlbrowse.Contains(".xml")
                Dim objDoc As XmlDocument = DGCodes.OpenXMLDoc(CStr(ChamadorEle.@xmlbrowse.Substring(0,
                                            ChamadorEle.@xmlbrowse.IndexOf("."c))))
                If objDoc Is Nothing Then Exit Sub
                ChamadorEle.@xmlbrowse = objDoc.OuterXml
                Chamador.Tag = ChamadorEle.ToString
                FBrowse.BackDoorXml(Chamador, ChamadorHandle)
            Case ChamadorEle.@xmlbrowse.Length > 250
                FBrowse.BackDoorXml(Chamador, ChamadorHandle)
        End Select
        ' FBrowse is disposed after whichever branch ran, including when none matched.
        FBrowse.Dispose()
        'GetEle
        Dim FinalEle As XElement = XElement.Parse(CStr(Chamador.Tag))
        Select Case (TypeOf sender Is DataGridViewTextBoxEditingControl)
            Case True
                ' Grid cell: 'exit' or an empty value leaves the focus in the cell. Any other
                ' value names the column to enter on the same row.
                Select Case FinalEle.@focusfoundbw
                    Case "", "exit"
                    Case Else
                        Dim EditGrid As DataGridView = CType(sender, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        EditGrid.ClearSelection()
                        DGVActiveCell(EditGrid, EditGrid.CurrentRow.Index, FinalEle.@focusfoundbw)
                End Select
            Case False
                ' Other callers: 'exit' leaves the focus where it is, and an empty value moves to
                ' the next tab stop. A plain name focuses that control when it is enabled,
                ' otherwise the next tab stop. 'grid.column' enters that column on the grid's row
                ' 0.
                Select Case FinalEle.@focusfoundbw
                    Case "exit"
                    Case ""
                        Chamador.Parent.SelectNextControl(Chamador, True, True, False, True)
                    Case Else
                        Dim FocusFoundBw() As String = FinalEle.@focusfoundbw.Split(CChar("."))
                        'Situação em teste!!! - Não funciona em Grade
                        Select Case FocusFoundBw.Length
                            Case 1
                                Select Case CType(sender.Parent.Controls(FinalEle.@focusfoundbw),
                                                  Control).Enabled
                                    Case True : sender.Parent.Controls(FinalEle.@focusfoundbw).Focus()
                                    Case Else
                                        sender.Parent.SelectNextControl(Chamador, True, True, False, True)
                                End Select
                            Case Else
                                CType(sender.Parent.Controls(FocusFoundBw(0)), DataGridView).ClearSelection()
                                DGVActiveCell(CType(sender.Parent.Controls(FocusFoundBw(0)), DataGridView), 0,
                                                  FocusFoundBw(1))
                        End Select
                End Select
        End Select
        AGEDeclares.Mula.key = 0
        ' The caller's current text becomes its accepted value, so TextValidating then finds the
        ' field unchanged and does not repeat the lookup. The element written is the one parsed
        ' before the browse.
        ChamadorEle.SetAttributeValue("tag", Chamador.Text)
        Chamador.Tag = ChamadorEle.ToString
    End Sub

    ''' <summary>
    ''' Shows an already-filled grid as a browse list for Chamador. It hides all columns, lays out
    ''' headers and widths from Elem's xmlbrowse pairs as ClickBrowse does, and places and sizes the
    ''' list from brwleft, brwtop and the grid's own xmlbrowse height. It then puts the current cell
    ''' on the first row matching the caller's text. An empty grid returns at once; any failure is
    ''' shown in a message titled with the caller's name.
    ''' </summary>
    Public Sub BrowseList(ByVal Chamador As Control, ByVal Elem As XElement, ByVal obgrade As DataGridView)
        With obgrade
            If .Rows.Count = 0 Then Exit Sub
            Dim ChamadorName As String = Chamador.Name
            Dim fgEle As XElement = XElement.Parse(CStr(.Tag))
            Dim ColFoco As Integer = CInt(fgEle.@xmlbrowse)
            Dim ColTopEle As Integer = CInt(Elem.@brwtop)
            Dim LinhaSize As Integer = .Rows.Count + 1
            Try
                For y As Integer = 0 To .Columns.Count - 1
                    .Columns(y).Visible = False
                Next
                Dim Cola As Integer = 0
                Dim ColFill As Integer = 0
                Dim ColFocoIndex As Integer
                Dim ColFocoSize As Integer
                Select Case TypeOf Chamador Is TextBox
                    Case True : RemoveHandler CType(Chamador, TextBox).Leave, AddressOf Me.TxtLost
                End Select
                Dim vsB As VScrollBar = .Controls.OfType(Of VScrollBar).SingleOrDefault()
                ' This array is not enlarged as in ClickBrowse, so xmlbrowse must hold a pair for
                ' every column of the grid; a short list fails into the outer message.
                Dim GridColWidth() As String = Elem.@xmlbrowse.Split(CChar(","))
                For Each cCol As DataGridViewColumn In .Columns
                    ColFill += GridColWidth(Cola + 1)
                    cCol.HeaderText = GridColWidth(Cola)
                    If CInt(GridColWidth(Cola + 1)) > 0 Then cCol.Width = CInt(GridColWidth(Cola + 1))
                    cCol.Visible = (GridColWidth(Cola + 1) > 0)
                    If GridColWidth(Cola + 1) > 0 Then
                        ColFocoIndex = cCol.Index
                        ColFocoSize = CInt(GridColWidth(Cola + 1))
                    End If
                    Cola += 2
                Next
                ' The height is the row height times rows + 1. When that is below the configured
                ' height, the list shrinks to it plus the header: three rows of 22 give 88, which
                ' is below 200, so 88 + 23 = 111.
                Dim GridHeight As Integer = .RowTemplate.Height * LinhaSize
                If GridHeight < ColFoco Then ColFoco = (.RowTemplate.Height * LinhaSize) + .ColumnHeadersHeight
                ' A negative brwtop opens the list upward, with its bottom that many pixels above
                ' the caller's top. Unlike ClickBrowse, zero keeps the list below.
                If ColTopEle < 0 Then ColTopEle = -ColFoco + ColTopEle
                .Location = New Point(CInt(Chamador.Left + Elem.@brwleft), Chamador.Top + ColTopEle)
                .Size = New Size(ColFill, ColFoco)
                ' The list is read-only: Mono begins an edit on a click on the current cell whatever its EditMode.
                .Enabled = True : .Visible = True : .ReadOnly = True
                ' Same scroll-bar rule as in ClickBrowse: CInt(True) is -1, so a visible bar
                ' narrows the last visible column by its width plus 3.
                .Columns(ColFocoIndex).Width = ColFocoSize + vsB.Width * CInt(vsB.Visible) - 3
                fgEle.@browse = Elem.@vbtype
                fgEle.@datafield = Chamador.Name
                fgEle.@focusfoundbw = Elem.@focusfoundbw
                fgEle.@focusnfoundbw = Elem.@focusnfoundbw
                .Tag = fgEle.ToString
                ' The list takes the caller's own tab index here, not one below it.
                .TabIndex = Chamador.TabIndex
                .BringToFront()
                Dim LastCol As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(obgrade).Last
                LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                .Focus()
                Dim MCod As Integer = 0
                Dim S As String = Chamador.Text
                If S <> "" Then
                    Try
                        ' Trailing '*' characters are trimmed and one is added, and VB's Like
                        ' compares lower-cased text. So 'ab' finds the first row whose
                        ' caller-named column starts with 'ab', such as 'Abacus'. Like's other
                        ' wildcards typed by the user keep their meaning. No match, or a failed
                        ' comparison, leaves row 0.
                        S = S.TrimEnd("*"c) + "*"
                        Dim rowsW As List(Of DataGridViewRow) =
                            (From r As DataGridViewRow In .Rows.Cast(Of Object)()
                             Where r.Cells.Item(ChamadorName).FormattedValue.ToString.ToLower Like S.ToLower).ToList
                        If rowsW.Count > 0 Then
                            Dim Cel As DataGridViewCell = rowsW.First().Cells(ChamadorName)
                            MCod = CInt(Cel.RowIndex)
                        End If
                        rowsW.Clear()
                        rowsW = Nothing
                    Catch ex As Exception
                        ex = Nothing
                    End Try
                End If
                ' The grid must have a column with the caller's name; otherwise the error is
                ' reported by the outer message.
                .CurrentCell = obgrade.Item(.Columns(ChamadorName).Index, MCod)
            Catch ex As Exception
                MessageBox.Show(ex.Message, String.Concat("Browse ", ChamadorName), MessageBoxButtons.OK)
                ex = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Click handler for labels, check boxes and buttons with a callfunction. The parent's method
    ''' is found case-insensitively among non-public instance methods and called with (control, tag
    ''' element). Its Boolean result picks focusfound (True) or focusnfound (False), and a plain
    ''' control name there gets the focus; dotted 'grid.column' targets are not followed here. A
    ''' method that is not found fails inside the Try and is reported under the control's caption.
    ''' </summary>
    Public Sub ClickControl(sender As Object, e As System.EventArgs)
        Dim Chamador As Control = DirectCast(sender, Control)
        Dim ChamadorEle As XElement = XElement.Parse(CStr(Chamador.Tag))
        Dim MInfo As Reflection.MethodInfo = Chamador.Parent.GetType().GetMethod(ChamadorEle.@callfunction,
                                                                                 Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or
                                                                                 Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)

        Try
            Dim CurFnd As Boolean = CBool(MInfo.Invoke(Chamador.Parent, New Object() {Chamador, ChamadorEle}))
            Dim FocusFound As String = CStr(IIf(CurFnd, ChamadorEle.@focusfound,
                                                ChamadorEle.@focusnfound))
            If FocusFound <> "" Then
                Dim FocusFoundBw() As String = FocusFound.Split(CChar("."))
                If FocusFoundBw.Length = 1 Then
                    CType(Chamador.Parent.Controls(FocusFound), Control).Focus()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChamadorEle.@caption,
                            MessageBoxButtons.OK)
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' KeyDown of browse-list grids (notifybw 0 or 9). Enter takes the current row and hands it
    ''' over according to the type of the control named by the grid's datafield. Escape returns
    ''' without taking anything. Up and Down keep normal row movement. Any other key goes to
    ''' DGCodes.DGFindKey.
    ''' </summary>
    Public Sub DGVNavKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ' SuppressKeyPress keeps the grid from also handling Enter itself by moving down a
                ' row.
                e.SuppressKeyPress = True
                ' Enter in the shared key tells DGVNavLost, raised when the list loses the focus,
                ' that the choice was taken and must not be undone.
                AGEDeclares.Mula.key = Keys.Enter
                Dim Chamador As Control = DirectCast(sender, Control)
                Dim ChamadorEle As XElement = XElement.Parse(CStr(Chamador.Tag))
                Select Case True
                    ' Text-box caller: the row's cells are copied into the same-named controls.
                    ' The caller's Validating is detached while the focus moves, so leaving it
                    ' does not start a lookup of the copied value, and it is attached again at the
                    ' end.
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is TextBox
                        DGRowControls(DirectCast(Chamador, DataGridView).Parent.Controls,
                                  DirectCast(Chamador, DataGridView).CurrentRow)
                        Dim TxtParent As TextBox = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), TextBox)
                        RemoveHandler TxtParent.Validating, AddressOf Me.TextValidating
                        ' focusnfoundbw 'get' runs the code lookup after the copy: on the caller
                        ' when it has a get query, otherwise on the control its getcodigo names. A
                        ' failed lookup replaces the focus target with that control's focusnfound.
                        Select Case ChamadorEle.@focusnfoundbw = "get"
                            Case True
                                Dim fllEle As XElement = XElement.Parse(CStr(TxtParent.Tag))
                                Dim CodCtr As TextBox
                                Select Case fllEle.@<get> = ""
                                    Case True
                                        CodCtr = DirectCast(Chamador.Parent.Controls(fllEle.@getcodigo), TextBox)
                                    Case False
                                        CodCtr = TxtParent
                                End Select
                                If Not TextGetCodigo(CodCtr, XElement.Parse(CStr(CodCtr.Tag))) Then ChamadorEle.@focusfoundbw = OForm.XETag.Attribute(CodCtr, "focusnfound")
                            Case Else
                                ' Any other non-empty focusnfoundbw names a parent method called
                                ' with (caller, caller's tag element). The focusfoundbw it leaves
                                ' on that element replaces the list's own target.
                                Select Case ChamadorEle.@focusnfoundbw <> ""
                                    Case True
                                        Try
                                            Dim ctrlEle As XElement = XElement.Parse(CStr(TxtParent.Tag))
                                            Chamador.Parent.GetType().InvokeMember(ChamadorEle.@focusnfoundbw,
                                            System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                            System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                            Nothing, Chamador.Parent, New Object() {TxtParent, ctrlEle})
                                            ChamadorEle.@focusfoundbw = ctrlEle.@focusfoundbw
                                        Catch ex As Exception
                                            MessageBox.Show(ex.Message, "Chamadas de Funções",
                                            MessageBoxButtons.OK)
                                        End Try
                                End Select
                        End Select

                        'Verificar FocusFoundBw Else Control.Next
                        Select Case ChamadorEle.@focusfoundbw <> ""
                            ' A plain name focuses that control when it is enabled, otherwise the
                            ' control after the caller in tab order. 'grid.column' clears the
                            ' grid's selection and enters that column on row 0. With no target,
                            ' the focus goes to the next tab stop after the caller.
                            Case True
                                Dim FocusFoundBw() As String = ChamadorEle.@focusfoundbw.Split(CChar("."))
                                Select Case FocusFoundBw.Length
                                    Case 1
                                        Select Case CType(Chamador.Parent.Controls(ChamadorEle.@focusfoundbw), Control).Enabled
                                            Case True : Chamador.Parent.Controls(ChamadorEle.@focusfoundbw).Focus()
                                            Case False
                                                Chamador.Parent.SelectNextControl(TxtParent, True, True, False, True)
                                        End Select
                                    Case Else
                                        CType(Chamador.Parent.Controls(FocusFoundBw(0)), DataGridView).ClearSelection()
                                        DGVActiveCell(CType(Chamador.Parent.Controls(FocusFoundBw(0)), DataGridView), 0,
                                                          FocusFoundBw(1))
                                End Select
                            Case False
                                TxtParent.Parent.SelectNextControl(TxtParent, True, True, False, True)
                        End Select
                        AddHandler TxtParent.Validating, AddressOf Me.TextValidating
                    ' Grid caller. With focusnfoundbw, that parent method receives (current cell,
                    ' column header's tag element), and its Boolean result says whether the value
                    ' was found; Found stays True if the call throws. Without it,
                    ' DGCodes.DGRowToDGRow copies the list row into the caller's current row.
                    ' RefreshEdit shows the new value in the open editor.
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is DataGridView
                        Dim ctrlDGV As DataGridView = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), DataGridView)
                        With ctrlDGV
                            Dim DGCell As Integer = .CurrentCell.ColumnIndex
                            Dim ColEle As XElement = XElement.Parse(CStr(.Columns(DGCell).HeaderCell.Tag))
                            Dim Found As Boolean = True
                            Select Case ChamadorEle.@focusnfoundbw <> ""
                                Case True
                                    Try
                                        Found = CBool(Chamador.Parent.GetType().InvokeMember(ChamadorEle.@focusnfoundbw,
                                        System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                        System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                        Nothing, Chamador.Parent, New Object() {.CurrentCell, ColEle}))
                                        ctrlDGV.RefreshEdit()
                                    Catch ex As Exception
                                        MessageBox.Show(ex.Message, "Chamadas de Funções",
                                        MessageBoxButtons.OK)
                                    End Try
                                Case Else
                                    DGCodes.DGRowToDGRow(ctrlDGV.CurrentRow, CType(Chamador, DataGridView).CurrentRow)
                                    ctrlDGV.RefreshEdit()
                            End Select
                            ' Not found returns to the column named by the header's focusnfound.
                            ' Found goes to its focusfoundbw column on the same row, or leaves the
                            ' focus when none is set.
                            If Not Found Then
                                DGVActiveCell(ctrlDGV, ctrlDGV.CurrentRow.Index, ColEle.@focusnfound)
                            Else
                                'Verificar FocusFoundBw Else Control.Next
                                Select Case ColEle.@focusfoundbw <> ""
                                    Case True
                                        DGVActiveCell(ctrlDGV, ctrlDGV.CurrentRow.Index, ColEle.@focusfoundbw)
                                    Case False
                                End Select
                            End If
                        End With
                    ' Button caller: no row is copied. focusnfoundbw names a parameterless parent
                    ' method; without one, the control named by focusfoundbw is focused if set.
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is AGEButton
                        Select Case ChamadorEle.@focusnfoundbw <> ""
                            Case True
                                Try
                                    Chamador.Parent.GetType().InvokeMember(ChamadorEle.@focusnfoundbw,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, Chamador.Parent, New Object() {})
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, "Chamadas de Funções",
                                    MessageBoxButtons.OK)
                                End Try
                            Case False
                                Select Case ChamadorEle.@focusfoundbw <> ""
                                    Case True : Chamador.Parent.Controls(ChamadorEle.@focusfoundbw).Focus()
                                End Select
                        End Select
                    ' Label caller: handled like a text box, but Validating is not detached, and a
                    ' grid target's selection is not cleared before DGVActiveCell.
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is Label
                        DGRowControls(DirectCast(Chamador, DataGridView).Parent.Controls,
                                      DirectCast(Chamador, DataGridView).CurrentRow)
                        Dim LabCtrl As Label = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), Label)
                        Select Case ChamadorEle.@focusnfoundbw <> ""
                            Case True
                                Try
                                    Dim ctrlEle As XElement = XElement.Parse(CStr(LabCtrl.Tag))
                                    Chamador.Parent.GetType().InvokeMember(ChamadorEle.@focusnfoundbw,
                                    System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or
                                    System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod,
                                    Nothing, Chamador.Parent, New Object() {LabCtrl, ctrlEle})
                                    ChamadorEle.@focusfoundbw = ctrlEle.@focusfoundbw
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, "Chamadas de Funções",
                                    MessageBoxButtons.OK)
                                End Try
                        End Select

                        'Verificar FocusFoundBw Else Control.Next
                        Select Case ChamadorEle.@focusfoundbw <> ""
                            Case True
                                Dim FocusFoundBw() As String = ChamadorEle.@focusfoundbw.Split(CChar("."))
                                Select Case FocusFoundBw.Length
                                    Case 1
                                        Select Case CType(Chamador.Parent.Controls(ChamadorEle.@focusfoundbw), Control).Enabled
                                            Case True : Chamador.Parent.Controls(ChamadorEle.@focusfoundbw).Focus()
                                            Case False
                                                Chamador.Parent.SelectNextControl(LabCtrl, True, True, False, True)
                                        End Select
                                    Case Else
                                        DGVActiveCell(CType(Chamador.Parent.Controls(FocusFoundBw(0)), DataGridView), 0,
                                                          FocusFoundBw(1))
                                End Select
                            Case False
                                LabCtrl.Parent.SelectNextControl(LabCtrl, True, True, False, True)
                        End Select
                    Case Else
                End Select
            ' Escape restores the caller instead of taking a row. A text box gets its accepted
            ' value back and the focus. A grid has its cell editor reopened and reset to the
            ' cell's formatted value. Anything else passes the focus on. Escape in the shared key
            ' tells DGVNavLost to leave the caller alone.
            Case Keys.Escape
                Dim Chamador As Control = DirectCast(sender, Control)
                Dim ChamadorEle As XElement = XElement.Parse(CStr(Chamador.Tag))
                AGEDeclares.Mula.key = Keys.Escape
                Select Case True
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is TextBox
                        Dim ctrlTextBox As TextBox = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), TextBox)
                        Dim ctrlEle As XElement = XElement.Parse(CStr(ctrlTextBox.Tag))
                        ctrlTextBox.Text = ctrlEle.@tag
                        ctrlTextBox.Focus()
                    Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is DataGridView
                        Dim ctrlDGV As DataGridView = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), DataGridView)
                        ' Mono ends the cell's edit when the list takes the focus: the cell is edited again.
                        If ctrlDGV.EditingControl Is Nothing Then ctrlDGV.BeginEdit(True)
                        If ctrlDGV.EditingControl IsNot Nothing Then
                            ResetTextValue(DirectCast(ctrlDGV.EditingControl, TextBox), CStr(ctrlDGV.CurrentCell.FormattedValue))
                            ctrlDGV.EditingControl.Focus()
                        Else
                            ctrlDGV.Focus()
                        End If
                    Case Else
                        Chamador.Parent.SelectNextControl(Chamador, True, True, False, True)
                End Select
            ' Up and Down are left to the grid, so they move through the rows.
            Case Keys.Up, Keys.Down
            ' Any other key is passed to DGCodes.DGFindKey to search in the list.
            Case Else : DGCodes.DGFindKey(DirectCast(sender, DataGridView), e)
        End Select
    End Sub

    ''' <summary>
    ''' LostFocus of browse-list grids. When the list loses the focus without Enter or Escape, for
    ''' instance by a mouse click elsewhere, the caller is put back: a text box gets its accepted
    ''' value, an open grid editor shows the cell's formatted value, an unedited cell with a value
    ''' is emptied, and an unknown caller passes the focus on. After Enter or Escape only the key is
    ''' reset. In every case the list is unbound and hidden.
    ''' </summary>
    Public Sub DGVNavLost(ByVal sender As Object, ByVal e As System.EventArgs)
        If AGEDeclares.Mula.key <> Keys.Escape And AGEDeclares.Mula.key <> Keys.Enter Then
            Dim Chamador As Control = DirectCast(sender, Control)
            Dim ChamadorEle As XElement = XElement.Parse(CStr(Chamador.Tag))
            Select Case True
                Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is TextBox
                    Dim TxtFill As TextBox = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), TextBox)
                    Dim ele As XElement = XElement.Parse(CStr(TxtFill.Tag))
                    TxtFill.Text = ele.@tag
                Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is DataGridView
                    Dim ctrlDGV As DataGridView = DirectCast(Chamador.Parent.Controls(ChamadorEle.@datafield), DataGridView)
                    With ctrlDGV
                        Select Case .EditingControl IsNot Nothing
                            Case True : .EditingControl.Text = CStr(.CurrentCell.FormattedValue)
                            Case False
                                Select Case .CurrentCell.Value IsNot Nothing
                                    Case True
                                        .CurrentCell.Value = ""
                                    Case Else
                                        'ok limpo
                                End Select
                        End Select
                    End With
                ' A button caller needs nothing restored.
                Case TypeOf Chamador.Parent.Controls(ChamadorEle.@datafield) Is AGEButton
                Case Else
                    Chamador.Parent.SelectNextControl(Chamador, True, True, False, True)
            End Select
        Else
            AGEDeclares.Mula.key = 0
        End If
        With DirectCast(sender, DataGridView)
            ' The result is unbound here; the next browse binds a new one.
            .DataSource = Nothing
            .Visible = False
        End With
    End Sub

    ''' <summary>
    ''' Copies a grid row into the controls whose names equal the row's column names. Text boxes and
    ''' labels get the cell's formatted text, stripped of unformat characters and formatted again by
    ''' FormataDados with formato and vbtype. Check boxes get the cell value as a Boolean. Columns
    ''' without a matching control are skipped. Every matching control needs an XML tag.
    ''' </summary>
    Public Sub DGRowControls(ByVal Ctrls As Control.ControlCollection, ByVal dgRow As DataGridViewRow)
        Dim ColName As String = ""
        For Each Cell As DataGridViewCell In dgRow.Cells
            ColName = Cell.DataGridView.Columns(Cell.ColumnIndex).Name
            Select Case (Ctrls.Item(ColName) IsNot Nothing)
                Case True
                    Dim ele As XElement = XElement.Parse(CStr(Ctrls.Item(ColName).Tag))
                    Select Case True
                        Case TypeOf Ctrls.Item(ColName) Is TextBox
                            Dim TxtFill As TextBox = DirectCast(Ctrls.Item(ColName), TextBox)
                            TxtFill.Text = Aplicacao.FormataDados(ClearValue(CStr(Cell.FormattedValue),
                            ele.@unformat),
                            ele.@formato,
                            ele.@vbtype,
                            TxtFill.MaxLength)
                        Case TypeOf Ctrls.Item(ColName) Is Label
                            Dim LabFill As Label = DirectCast(Ctrls.Item(ColName), Label)
                            LabFill.Text = Aplicacao.FormataDados(ClearValue(CStr(Cell.FormattedValue),
                                                                  ele.@unformat),
                                                                  ele.@formato,
                                                                  ele.@vbtype,
                                                                  CInt(ele.@tamanho))
                        Case TypeOf Ctrls.Item(ColName) Is CheckBox
                            Dim CheckFill As CheckBox = DirectCast(Ctrls.Item(ColName), CheckBox)
                            CheckFill.Checked = CBool(Cell.Value)
                        Case Else
                    End Select
                Case False
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds or updates controls from an XML description. SElem under 250 characters is a document
    ''' name opened by DGCodes.OpenXElement; longer text is the XML itself. Each child element
    ''' describes one control by vbtype, and an existing control named by datafield is reused,
    ''' otherwise one is created and added. The element, stripped of applied layout attributes and
    ''' given mcve, becomes the control's Tag that every handler here parses. Tab indexes run 1, 2,
    ''' 3... in document order.
    ''' </summary>
    Public Function InitXmlCtrls(Frm As Control.ControlCollection, SElem As String, sizeVisual As Size,
                                 Mov As Integer) As Boolean
        InitXmlCtrls = False
        Dim RIdx As Integer = 0
        Dim Res As Boolean = False
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim Exists As Boolean
        Dim cNode As New Nodes
        Dim XmlEle As XElement
        Select Case SElem.Length < 250
            Case True : XmlEle = DGCodes.OpenXElement(SElem)
            Case Else : XmlEle = XElement.Parse(SElem)
        End Select
        If XmlEle Is Nothing Then Exit Function
        For Each Ele As XElement In XmlEle.Elements()
            Res = True
            'Checar se o Control já existe
            Exists = (Frm(Ele.@datafield) IsNot Nothing)
            ' mcve starts as two spaces and is set per control to 'V' and/or 'E' for its initial
            ' visible and enabled state, which MCControls restores later: 'VE' means visible and
            ' enabled, 'V ' visible but disabled.
            Dim MCVE As New XAttribute("mcve", "  ")
            Dim LeftA As Integer = CInt(Ele.@left)
            Dim TopA As Integer = CInt(Ele.@top)
            ' Width is read as Decimal because a fractional width hides the control. 120 shows it;
            ' 120.5 keeps it hidden with its width rounded to 120; 0 or less hides it.
            Dim WidthA As Decimal = CDec(Ele.@width)
            Dim HeightA As Integer = CInt(Ele.@height)
            Select Case Ele.@vbtype.ToLower
                ' These vbtypes become text boxes.
                Case "string", "char", "double", "decimal", "number", "integer", "date", "datetime", "keyconta"
                    Dim Txt As TextBox = CType(IIf(Exists, Frm(Ele.@datafield),
                                                   New TextBox With {.Name = Ele.@datafield}),
                                                TextBox)
                    With Txt
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA

                        ' A non-empty nborder gives a 3D border. Otherwise the box is borderless,
                        ' and TxtFocus draws the focus underline in place of a border.
                        If Ele.Attributes("nborder") IsNot Nothing AndAlso Ele.@nborder <> "" Then
                            .BorderStyle = BorderStyle.Fixed3D
                        Else
                            .BorderStyle = BorderStyle.None
                        End If
                        ' multline is read with Val, so any nonzero number makes the box multiline
                        ' with a vertical scroll bar; an absent attribute leaves the setting as it
                        ' is.
                        If Ele.@multline IsNot Nothing Then
                            .Multiline = CBool(Val(Ele.@multline) <> 0)
                            If .Multiline Then .ScrollBars = ScrollBars.Vertical
                        End If
                        ' Non-text types lose their Cut, Copy and Paste shortcuts. The test is a
                        ' substring check against 'string,char'.
                        If Not ("string,char".Contains(Ele.@vbtype.ToLower)) Then
                            .ShortcutsEnabled = False
                        End If

                    End With
                    ElemFontColors(Txt, Ele)
                    ' A Mov of 10 or more is divided by 10 before the decimal lookup: 23 gives
                    ' 2.3, which CInt turns into 2. A Mov below 10 is used as it is.
                    Dim Decimals As Decimal = cNode.GetNodeDecimal(CInt(IIf(Mov < 10, Mov, Mov / 10)),
                                                                   Ele.@<decimal>)
                    Ele.@<decimal> = CStr(Decimals)
                    Txt.MaxLength = CInt(Val(Ele.@tamanho))
                    ' Numeric types get display format 'N' plus the decimals (2 gives 'N2') and
                    ' '.' as the character TxtFocus strips for editing. Integers keep a configured
                    ' formato but default to 'N0', and get '.' whenever unformat is empty.
                    Select Case Ele.@vbtype.ToLower
                        Case "double", "decimal", "float", "number"
                            Ele.@formato = "N" & CStr(Decimals)
                            Ele.@unformat = "."
                        Case "integer"
                            Select Case Ele.@formato
                                Case ""
                                    Ele.@formato = "N0"
                                    Ele.@unformat = "."
                                Case Else
                                    Select Case Ele.@unformat
                                        Case "" : Ele.@unformat = "."
                                        Case Else
                                    End Select
                            End Select
                        Case Else
                    End Select
                    ' lock is matched by position in strings whose leading 'X' can never be the
                    ' match for a digit. '1', '2' or '4' make the box read-only; '0', '2' or '4'
                    ' keep it a tab stop; '4' alone disables it. So lock '2' is read-only but
                    ' reachable by Tab, while '0' is editable and tabbable.
                    Txt.ReadOnly = "X124".IndexOf(Ele.@lock) > 0
                    Txt.TabStop = "X024".IndexOf(Ele.@lock) > 0
                    Txt.Enabled = (Ele.@lock <> "4")

                    'Tags
                    If (Ele.@browse <> "") Then
                        'Inserir label de busca na frente
                        Dim HBrw As Integer = CInt((HeightA - sizeVisual.Height) / 2)
                        Dim LabA As New Label With {
                        .Name = "bw" & Txt.Name,
                        .BorderStyle = BorderStyle.None,
                        .Cursor = Cursors.Hand,
                        .Size = sizeVisual,
                        .Location = New Point((LeftA + WidthA + 1), TopA + HBrw),
                        .Parent = Frm.Owner}
                        ' A notifybw containing '>' or '?' gives the label the box's background
                        ' and the image of the 'VisualFind' label; otherwise the label is
                        ' transparent.
                        If Ele.@notifybw.Contains(">") Or
                            Ele.@notifybw.Contains("?") Then
                            LabA.BackColor = Txt.BackColor
                            LabA.Image = DirectCast(Frm.Owner.Controls("VisualFind"), Label).Image
                        Else
                            LabA.BackColor = Color.Transparent
                        End If
                        ' Mov below 10 opens the list inside the form through ClickBrowse; 10 or
                        ' more opens it through ClickXBrowse.
                        If Mov < 10 Then
                            AddHandler LabA.Click, AddressOf Me.ClickBrowse
                        Else 'MOVIMENTADOR EM GRADE :> MOV >= 10 
                            AddHandler LabA.Click, AddressOf Me.ClickXBrowse
                        End If
                        LabA.TabIndex = 0
                        LabA.BringToFront()
                        Frm.Add(LabA)
                        Txt.Tag = ""
                        ' These handlers are attached only after the 'bw' label has been added,
                        ' because they look the label up by name on every change.
                        AddHandler Txt.EnabledChanged, AddressOf Me.TextEnabledChanged
                        AddHandler Txt.VisibleChanged, AddressOf Me.TextVisibleChanged
                        LabA.Visible = Txt.Visible
                        LabA.Enabled = Txt.Enabled
                    End If
                    ' alinha '0' or empty aligns left, '1' right and '2' centre; other values
                    ' leave the alignment unchanged.
                    Select Case Ele.@alinha
                        Case "0", ""
                            Txt.TextAlign = HorizontalAlignment.Left
                        Case "1"
                            Txt.TextAlign = HorizontalAlignment.Right
                        Case "2"
                            Txt.TextAlign = HorizontalAlignment.Center
                    End Select
                    Select Case Ele.@ucase.ToLower
                        Case "normal"
                            Txt.CharacterCasing = CharacterCasing.Normal
                        Case "upper"
                            Txt.CharacterCasing = CharacterCasing.Upper
                        Case "lower"
                            Txt.CharacterCasing = CharacterCasing.Lower
                        Case Else
                            Txt.CharacterCasing = CharacterCasing.Normal
                    End Select
                    MCVE.Value = CStr(IIf(Txt.Visible, "V", " ") & IIf(Txt.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    ' The accepted value starts empty; TxtFocus fills it when the box is entered.
                    Ele.SetAttributeValue("tag", "")
                    ElemRemoveAtrib(Ele)
                    Txt.Tag = Ele.ToString
                    RIdx += 1
                    Txt.TabIndex = RIdx
                    ' Every text box gets the handlers that drive editing: TxtFocus on entry,
                    ' TxtLost to format on leaving, TextDblClick to clear, TextValidating to
                    ' check. AddHandler does not look for an earlier attachment, so a box reused
                    ' from an earlier call gets each handler once more.
                    AddHandler Txt.GotFocus, AddressOf Me.TxtFocus
                    AddHandler Txt.Leave, AddressOf Me.TxtLost
                    AddHandler Txt.DoubleClick, AddressOf Me.TextDblClick
                    AddHandler Txt.Validating, AddressOf Me.TextValidating
                    If Not Exists Then Frm.Add(Txt)
                Case "label"
                    Dim Lab As Label = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                New Label With {.Name = Ele.@datafield, .CausesValidation = False}), Label)
                    With Lab
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA
                    End With
                    ' nborder is read with Val: 0 gives no border, 1 a single line, and any other
                    ' number a 3D border.
                    Select Case Val(Ele.@nborder)
                        Case 0 : Lab.BorderStyle = BorderStyle.None
                        Case 1 : Lab.BorderStyle = BorderStyle.FixedSingle
                        Case Else
                            Lab.BorderStyle = BorderStyle.Fixed3D
                    End Select
                    ' A label whose datatype equals its vbtype is a caption and shows its caption
                    ' text; other labels display data and are filled later.
                    If Ele.@datatype.ToLower = Ele.@vbtype.ToLower Then
                        Lab.Text = Ele.@caption
                    End If
                    ' A label with a browse query opens a list when clicked; otherwise a
                    ' callfunction makes it clickable through ClickControl.
                    If Ele.@browse <> "" Then
                        Lab.Cursor = Cursors.Hand
                        If Mov < 10 Then
                            AddHandler Lab.Click, AddressOf Me.ClickBrowse
                        Else
                            AddHandler Lab.Click, AddressOf Me.ClickXBrowse
                        End If
                    ElseIf Ele.@callfunction <> "" Then
                        Lab.Cursor = Cursors.Hand
                        AddHandler Lab.Click, AddressOf Me.ClickControl
                    End If
                    If (Ele.@notifybw.Contains(">") Or Ele.@notifybw.Contains("?")) Then _
                        Lab.Image = DirectCast(Frm.Owner.Controls("VisualFind"), Label).Image
                    ' For labels, tamanho holds up to four paddings 'left,top,right,bottom'.
                    ' ',0,0,0,0' is appended so missing values become 0: '5,2' gives 5, 2, 0, 0.
                    ' The padding is applied only with the top-aligned alinha values '0.', '1.'
                    ' and '2.'.
                    Dim MultiPads() As String = (Ele.@tamanho.ToString + ",0,0,0,0").Split(CChar(","))
                    Dim pns As New Padding(CType(MultiPads(0), Integer), CType(MultiPads(1), Integer),
                                       CType(MultiPads(2), Integer), CType(MultiPads(3), Integer))
                    ElemFontColors(Lab, Ele)
                    Select Case Ele.@alinha
                        Case "0", ""
                            Lab.TextAlign = ContentAlignment.MiddleLeft
                        Case "1"
                            Lab.TextAlign = ContentAlignment.MiddleRight
                        Case "2"
                            Lab.TextAlign = ContentAlignment.MiddleCenter
                        Case "0."
                            Lab.TextAlign = ContentAlignment.TopLeft : Lab.Padding = pns
                        Case "1."
                            Lab.TextAlign = ContentAlignment.TopRight : Lab.Padding = pns
                        Case "2."
                            Lab.TextAlign = ContentAlignment.TopCenter : Lab.Padding = pns
                    End Select
                    ' Only lock '0' enables a label.
                    Lab.Enabled = (Ele.@lock = "0")
                    MCVE.Value = CStr(IIf(Lab.Visible, "V", " ") & IIf(Lab.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    ElemRemoveAtrib(Ele)
                    ' A label named 'usuarionr' shows the user number from AGEDeclares.EPC.
                    Select Case Lab.Name.ToLower
                        Case "usuarionr" : Lab.Text = CStr(AGEDeclares.EPC.UserNr)
                        Case Else
                    End Select
                    Lab.Tag = Ele.ToString
                    RIdx += 1
                    Lab.TabIndex = RIdx
                    If Not Exists Then Frm.Add(Lab)
                    Lab.BringToFront()
                Case "datagridview"
                    Dim dgv As DataGridView = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                        New DataGridView With {.Name = Ele.@datafield}), DataGridView)
                    With dgv
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA
                    End With
                    MCVE.Value = CStr(IIf(dgv.Visible, "V", " ") & IIf(dgv.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    AddHandler dgv.Enter, AddressOf Me.CtrlFocus
                    'LOCK 
                    Dim dgMod As Double = Val(Ele.@notifybw)
                    Select Case dgMod
                        Case 0, 9
                            AddHandler dgv.CellEnter, AddressOf clsDGV.CellEnter
                            AddHandler dgv.CellLeave, AddressOf clsDGV.CellLeave
                            AddHandler dgv.KeyDown, AddressOf Me.DGVNavKeyDown
                            AddHandler dgv.LostFocus, AddressOf Me.DGVNavLost
                        Case 1
                            AddHandler dgv.EditingControlShowing, AddressOf clsDGV.EditControl
                            AddHandler dgv.CellValidating, AddressOf clsDGV.CellValidating
                        Case 3
                            AddHandler dgv.EditingControlShowing, AddressOf clsDGV.EditControl
                            Ele.@notifybw = 1
                        Case 2
                            AddHandler dgv.CellEnter, AddressOf clsDGV.CellEnter
                            AddHandler dgv.CellLeave, AddressOf clsDGV.CellLeave
                        Case Else
                            'Quiet
                    End Select
                    AddHandler dgv.CellPainting, AddressOf clsDGV.CellPainting

                    ' Grids and generic controls keep top, left, width and height in their tag
                    ' (ElemRemoveXAtrib), unlike text boxes, labels, check boxes and buttons.
                    ElemRemoveXAtrib(Ele)
                    dgv.Tag = Ele.ToString
                    RIdx += 1
                    dgv.TabIndex = RIdx
                    If Not Exists Then Frm.Add(dgv)
                Case "checkbox"
                    Dim Checks As CheckBox = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                                    New CheckBox With {.Name = Ele.@datafield}), CheckBox)
                    With Checks
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA
                    End With
                    ElemFontColors(Checks, Ele)
                    ' For a check box, lock '1' or '4' disables it, and '0', '2' or '4' keep it a
                    ' tab stop, matched as for text boxes.
                    Checks.Enabled = ("X14".IndexOf(Ele.@lock) <= 0)
                    Checks.TabStop = ("X024".IndexOf(Ele.@lock) > 0)
                    If Ele.@callfunction <> "" Then _
                        AddHandler Checks.Click, AddressOf Me.ClickControl
                    MCVE.Value = CStr(IIf(Checks.Visible, "V", " ") & IIf(Checks.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    Select Case Ele.@alinha
                        Case "0", "" : Checks.CheckAlign = ContentAlignment.MiddleLeft
                        Case "1" : Checks.CheckAlign = ContentAlignment.MiddleRight
                        Case "2" : Checks.CheckAlign = ContentAlignment.MiddleCenter
                    End Select
                    ElemRemoveAtrib(Ele)
                    Checks.Tag = Ele.ToString
                    RIdx += 1
                    Checks.TabIndex = RIdx
                    AddHandler Checks.Enter, AddressOf Me.CtrlFocus
                    If Not Exists Then Frm.Add(Checks)
                Case "fragcheck"
                    Dim FragChk As Galdenix.Check = DirectCast(IIf(Exists, Frm(Ele.@datafield), New Galdenix.Check With {.Name = Ele.@datafield}), Galdenix.Check)
                    ' mcve is taken before OForm.Funcs.XEControlsProp applies the element, so it
                    ' records the control's state as created or reused, not as configured.
                    MCVE.Value = CStr(IIf(FragChk.Visible, "V", " ") & IIf(FragChk.Enabled, "E", " "))
                    Call OForm.Funcs.XEControlsProp(FragChk, Ele, True)
                    Ele.Add(MCVE)
                    FragChk.Tag = Ele.ToString
                    RIdx += 1
                    FragChk.TabIndex = RIdx
                    If Not Exists Then Frm.Add(FragChk)
                Case "agebutton"
                    Dim AgeBut As AGEButton = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                        New AGEButton With {.Name = Ele.@datafield,
                        .FlatStyle = FlatStyle.Flat}), AGEButton)
                    With AgeBut
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA
                        ' An agebutton is enabled when lock contains '0'. A notifybw of '?' or '>'
                        ' gives it a flat look with no border, the parent's back colour, its
                        ' caption as text and a hand cursor.
                        .Enabled = (Ele.@lock.Contains("0"))
                        If "X?>".IndexOf(Ele.@notifybw) > 0 Then
                            .FlatAppearance.BorderSize = 0
                            .FlatAppearance.BorderColor = Frm.Item(0).Parent.BackColor
                            .FlatAppearance.MouseDownBackColor = Color.Transparent
                            .FlatAppearance.MouseOverBackColor = Color.Transparent
                            .Text = Ele.@caption
                            .Cursor = Cursors.Hand
                        End If
                    End With
                    ElemFontColors(AgeBut, Ele)
                    MCVE.Value = CStr(IIf(AgeBut.Visible, "V", " ") & IIf(AgeBut.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    ElemRemoveAtrib(Ele)
                    AgeBut.Tag = Ele.ToString
                    RIdx += 1
                    AgeBut.TabIndex = RIdx
                    AddHandler AgeBut.Enter, AddressOf Me.CtrlFocus
                    ' callfunction takes priority over browse for the button's click; a button
                    ' with neither gets no click handler.
                    Select Case (Ele.@callfunction <> "")
                        Case True
                            AgeBut.Cursor = Cursors.Hand
                            AddHandler AgeBut.Click, AddressOf Me.ClickControl
                        Case Else
                            Select Case (Ele.@browse <> "")
                                Case True
                                    AgeBut.Cursor = Cursors.Hand
                                    If Mov < 10 Then
                                        AddHandler AgeBut.Click, AddressOf Me.ClickBrowse
                                    Else
                                        AddHandler AgeBut.Click, AddressOf Me.ClickXBrowse
                                    End If
                                Case Else
                            End Select
                    End Select
                    If Not Exists Then Frm.Add(AgeBut)
                Case "fragbutton"
                    Dim AgeBut As Galdenix.Button = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                    New Galdenix.Button With {.Name = Ele.@datafield}), Galdenix.Button)
                    With AgeBut
                        .BringToFront()
                        Call OForm.Funcs.XEControlsProp(AgeBut, Ele, True)
                        ' A nested 'Box' element configures the button's inner 'BoxLabel' control
                        ' and is then removed, so it is not stored in the tag.
                        If Ele.Element("Box") IsNot Nothing Then
                            Call OForm.Funcs.XEControlsProp(AgeBut.Controls("BoxLabel"), Ele.Element("Box"), True)
                            Ele.Element("Box").Remove()
                        End If
                    End With
                    MCVE.Value = CStr(IIf(AgeBut.Visible, "V", " ") & IIf(AgeBut.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    ElemRemoveAtrib(Ele)
                    AgeBut.Tag = Ele.ToString
                    RIdx += 1
                    AgeBut.TabIndex = RIdx
                    If Not Exists Then Frm.Add(AgeBut)
                Case "seletor"
                    ' Nested elements with the seletor's own element name are handed to
                    ' OForm.Funcs.XESetCtrls. The seletor itself gets no control, tab index or
                    ' mcve.
                    Dim Childs As List(Of XElement) = Ele.Descendants(Ele.Name).ToList
                    OForm.Funcs.XESetCtrls(Frm, Childs)
                Case Else
                    ' Other vbtypes reuse the named control, or create a plain Control. lock '1'
                    ' disables it.
                    Dim controls As Control = DirectCast(IIf(Exists, Frm(Ele.@datafield),
                        New Control With {.Name = Ele.@datafield}), Windows.Forms.Control)
                    With controls
                        .Visible = ((WidthA - Convert.ToInt32(WidthA) = 0) And (WidthA > 0))
                        .Left = LeftA : .Top = TopA
                        .Width = Convert.ToInt32(WidthA) : .Height = HeightA
                        .Enabled = "X1".IndexOf(Ele.@lock) <= 0
                    End With
                    ElemFontColors(controls, Ele)
                    MCVE.Value = CStr(IIf(controls.Visible, "V", " ") & IIf(controls.Enabled, "E", " "))
                    Ele.Add(MCVE)
                    ElemRemoveXAtrib(Ele)
                    controls.Tag = Ele.ToString
                    RIdx += 1
                    controls.TabIndex = RIdx
                    ' Panels get no Enter handler, so the focus underline is not drawn for them.
                    Select Case (TypeOf controls Is Panel)
                        Case True
                        Case False : AddHandler controls.Enter, AddressOf Me.CtrlFocus
                    End Select
                    ' A button-type element reaching this case gets the same click wiring as an
                    ' agebutton: callfunction first, then browse.
                    Select Case Ele.@vbtype.ToLower
                        Case "agebutton", "cbutton"
                            Select Case (Ele.@callfunction <> "")
                                Case True
                                    controls.Cursor = Cursors.Hand
                                    AddHandler controls.Click, AddressOf Me.ClickControl
                                Case Else
                                    Select Case (Ele.@browse <> "")
                                        Case True
                                            controls.Cursor = Cursors.Hand
                                            If Mov < 10 Then
                                                AddHandler controls.Click, AddressOf Me.ClickBrowse
                                            Else
                                                AddHandler controls.Click, AddressOf Me.ClickXBrowse
                                            End If
                                        Case Else
                                    End Select
                            End Select
                        Case Else
                    End Select
                    If Not Exists Then Frm.Add(controls)
            End Select
        Next
        Windows.Forms.Cursor.Current = Cursors.Default
        ' Res stays False only when the description has no child elements.
        InitXmlCtrls = Res
    End Function

    ''' <summary>
    ''' Applies font, background and text colours from the element, falling back by control type to
    ''' the Keyb.BoxText and Keyb.BoxLabel defaults. font is a FontConverter string of family and
    ''' size. Colours are 'r,g,b', for example '255,255,224'. Caption labels (datatype equal to
    ''' vbtype) get a transparent background, data labels BoxLabel's colour; check boxes and
    ''' agebuttons are transparent.
    ''' </summary>
    Private Sub ElemFontColors(ctr As Control, Ele As XElement)

        'Configuração VisualFont
        If Ele.Attributes("font") IsNot Nothing AndAlso Ele.@font <> "" Then
            Dim ctrfcn As New FontConverter()
            ctr.Font = DirectCast(ctrfcn.ConvertFromString(Ele.@font), Font)
        ElseIf TypeOf ctr Is TextBox Then
            ctr.Font = Keyb.BoxText.Font
        ElseIf TypeOf ctr Is Label Then
            ctr.Font = Keyb.BoxLabel.Font
        ElseIf TypeOf ctr Is AGEButton Then
            ctr.Font = Keyb.BoxLabel.Font
        End If

        If Ele.Attributes("backcolor") IsNot Nothing AndAlso Ele.@backcolor <> "" Then
            Dim sTmp() As String = Ele.@backcolor.Split(CChar(","))
            ' Only the first three comma-separated values are read as red, green and blue; alpha
            ' is always opaque.
            ctr.BackColor = Color.FromArgb(CInt(sTmp(0)), CInt(sTmp(1)), CInt(sTmp(2)))
        ElseIf TypeOf ctr Is TextBox Then
            ctr.BackColor = Keyb.BoxText.ColorBack
        ElseIf TypeOf ctr Is Label Then
            ctr.BackColor = CType(IIf(Ele.@vbtype.ToLower <> Ele.@datatype.ToLower, Keyb.BoxLabel.ColorBack, Color.Transparent), Color)
        ElseIf TypeOf ctr Is CheckBox Then
            ctr.BackColor = Color.Transparent
        ElseIf TypeOf ctr Is AGEButton Then
            ctr.BackColor = Color.Transparent
        End If

        If Ele.Attributes("forecolor") IsNot Nothing AndAlso Ele.@forecolor <> "" Then
            Dim sTmp() As String = Ele.@forecolor.Split(CChar(","))
            ctr.ForeColor = Color.FromArgb(CInt(sTmp(0)), CInt(sTmp(1)), CInt(sTmp(2)))
        ElseIf TypeOf ctr Is TextBox Then
            ctr.ForeColor = Keyb.BoxText.ColorFore
        ElseIf TypeOf ctr Is Label Then
            ctr.ForeColor = Keyb.BoxLabel.ColorFore
        ElseIf TypeOf ctr Is CheckBox Then
            ctr.ForeColor = Keyb.BoxLabel.ColorFore
        End If

    End Sub

    ''' <summary>
    ''' Strips layout and appearance attributes that have already been applied, so the stored tag
    ''' keeps the behaviour attributes the handlers read. An absent attribute gives an empty
    ''' sequence, and removing it does nothing.
    ''' </summary>
    Private Sub ElemRemoveAtrib(Ele As XElement)
        Dim AtribArray() As String = {"top", "left", "width", "height", "datafield", "tamanho", "alinha",
        "ucase", "nborder", "multline", "font", "backcolor", "forecolor"}
        For Each x As String In AtribArray
            Ele.Attributes(CStr(x)).Remove()
        Next
    End Sub

    ''' <summary>
    ''' Does the same as ElemRemoveAtrib but keeps top, left, width and height in the tag.
    ''' </summary>
    Private Sub ElemRemoveXAtrib(Ele As XElement)
        Dim AtribArray() As String = {"datafield", "tamanho", "alinha",
        "ucase", "nborder", "multline", "font", "backcolor", "forecolor"}
        For Each x As String In AtribArray
            Ele.Attributes(CStr(x)).Remove()
        Next
    End Sub

End Class
End Namespace
